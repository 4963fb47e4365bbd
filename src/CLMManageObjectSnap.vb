Imports System.Windows.Forms
Imports LMUtilRes11
Imports System.ComponentModel
Imports System.IO
Imports LMObjectsFactoryCommon.LMObjectsFactoryCommon
Imports LMWebCreatorCommon
Imports System.Web
Imports KernelManageObject
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports CefSharp
Imports System.Drawing
Imports System.Drawing.Imaging

Public Class CLMManageObjectSnap
    Inherits CLMManageObject

#Region " Data variables "
    Protected m_kernel As LMHypKernelWrp11.CLMKernel
    Protected m_CManagejQuery As CManagejQuery
    Protected m_doDraw As Boolean = True
    Protected m_bitmap As Bitmap = Nothing
    Protected m_bitmapThumbnail As Bitmap = Nothing
    Protected m_draw_htmlfilename As String = ""
    Protected m_bitmapBeingCreated As Boolean = False
    Private m_canDestroyLock As New Object
    Protected m_isDestroyed As Boolean = False

    Public WithEvents m_LMSnapPhantomJS As LMSnapPhantomJS.LMSnapPhantomJS

#End Region

    Public ReadOnly Property m_objectwrp() As LMHypKernelWrp11.CLMObject
        Get
            Return m_privateobjectwrp
        End Get
    End Property

    Public Overrides Sub Init(ByVal objet As Object)
        MyBase.Init(objet)
        m_objectwrp.GetKernel(m_kernel)
        m_CManagejQuery = New CManagejQuery(m_kernel)

        ' The default of 1 means the snapper is used unless the switch is set below 1.
        If m_kernel.GetAppSwitch("features", "usephantomjs", 1) >= 1 Then
            m_LMSnapPhantomJS = LMSnapPhantomJS.LMSnapPhantomJS.GetInstance(LMSnapPhantomJS.LMSnapPhantomJS.BrowserControlType.ChromiumBrowser_forsnapping)
        End If
    End Sub

    Public Overrides ReadOnly Property ObjectName As String
        Get
            If m_objectwrp Is Nothing = True Then
                Return ""
            End If

            Return m_objectwrp.objectname
        End Get
    End Property

    Public Sub ZapBitmap()
        If Not m_bitmap Is Nothing Then
            m_bitmap.Dispose()
            m_bitmap = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Shares the lock with SnapshotReady, so a destroy waits for a snapshot being loaded, and a
    ''' later snapshot sees m_isDestroyed.
    ''' </summary>
    Public Overrides Sub Destroy()
        'Make it so if we are in the middle of drawing something we don't go in (and we will wait for the draw to
        ' finish because it uses m_canDestroyLock as well
        SyncLock m_canDestroyLock
            MyBase.Destroy()
            m_isDestroyed = True
            m_doDraw = False
            m_kernel = Nothing
        End SyncLock
    End Sub

#Region " Ask JS to render HTML page, then call kernel to display it "
    'SnapshotReady event, only called when valid image was rendered
    Protected Overridable Sub SnapshotReady(ByVal imgDest As String)
        ' The snapper instance is shared, so this event also fires for other objects' snapshots;
        ' only the file this object requested is handled, and the handler stays attached until it
        ' arrives.
        If imgDest <> m_draw_htmlfilename & ".png" Then
            Exit Sub
        End If

        'Display m_draw_htmlfilename in Bitmap
        RemoveHandler m_LMSnapPhantomJS.SnapshotReady, AddressOf SnapshotReady

        'Make it so if we are in the middle of destroying then we cannot draw
        ' This handles the issue where an object is destroyed while the image is still being generated
        ' it is also important to see the m_isDestroy flag also when the destroy call was made before
        ' we were informed of the image completion by the main form
        SyncLock m_canDestroyLock
            'Cannot Draw?
            If m_doDraw = False Or m_isDestroyed = True Then
                Exit Sub
            End If

            'Load rendered png as an image
            Using vStream As Stream = File.OpenRead(m_draw_htmlfilename & ".png")
                'Draw the snapshot, copied so that it does not need the stream once closed
                Using vImage As Image = Image.FromStream(vStream)
                    m_bitmap = New Bitmap(vImage)
                End Using

                vStream.Close()
            End Using

            'Calculate size if needed
            If AutoHeightCSS() Then
                CalculateSize()
            End If
            m_bitmapBeingCreated = False

            ' Drawing is switched off while the kernel reflects the change, so any Draw or
            ' ReGenerate it triggers returns at once instead of starting a new snapshot. The
            ' previous value is restored afterwards.
            Dim doDrawCP As Boolean = m_doDraw
            m_doDraw = False

            'Rerender object
            m_kernel.ReflectPropertyChange(ObjectName)
            m_kernel.ReflectSizeChange(ObjectName)
            m_doDraw = doDrawCP
        End SyncLock
    End Sub
#End Region

#Region " Overridables "
    Protected Overridable Function AutoHeightCSS() As Boolean
        Return False
    End Function
    Protected Overridable Function BuildCSSString(Optional ByVal strCSSObj As String = "") As String
        Return ""
    End Function

    Protected Overridable Function BuildHTMLString(Optional ByVal rgbString As String = "") As String
        Return ""
    End Function
#End Region

#Region " Generate Image "
    Protected Overridable Sub GenerateImage()
        'Cleanup memory
        ZapBitmap()

        'Get background
        Dim bgHTML As String = " "
        ' With the snapper, the flag stops ReGenerate from starting a second snapshot before
        ' SnapshotReady clears it. Without it, a background image is put into the body markup
        ' instead.
        If Not m_LMSnapPhantomJS Is Nothing Then
            m_bitmapBeingCreated = True
        Else
            bgHTML = "background: url(""lmbodybg.png"") no-repeat;"
        End If

        '************ Build CSS string to be used ************
        ' Top part of file (including meta that permits to tell the width we want)
        Dim strHTML As String = ""
        If m_kernel.isjQueryMobileVersion Then
            strHTML &= m_CManagejQuery.BuildTopHTMLPageString
        Else
            strHTML &= m_CManagejQuery.BuildTopHTMLPageStringWC
        End If

        'Style part, containning the class with all the object CSS, the body CSS and ID location
        strHTML &= "<style type=""text/css""> " & vbCrLf
        ' Overrides any theme background, so only the element itself appears in the snapshot.
        strHTML &= "body { background-color: transparent !important; background-image: none !important; }"
        Dim strCSS As String = BuildCSSString()
        strHTML &= strCSS & vbCrLf
        strHTML &= "#" & ObjectName & "{width: " & m_objectwrp.w.ToString & "px; "
        ' Height is left out so that the content sets it. The snapshot then reports the real
        ' height.
        If Not AutoHeightCSS() Then
            strHTML &= "height: " & m_objectwrp.h.ToString & "px;"
        End If
        strHTML &= "}" & vbCrLf
        strHTML &= "</style>"

        'Generate and put htmlbody for this object
        strHTML &= BuildHTMLString(bgHTML) & vbCrLf

        '******** Get teh name of the temporary html file to be used to draw the htmlbody**********
        'Derive the html file to be create from the current html file name
        Dim sScnPath As String = m_kernel.ScnPath & "temp\"
        If Not Directory.Exists(sScnPath) Then
            Directory.CreateDirectory(sScnPath)
        End If
        Dim CurHTMLName As String = ""
        m_kernel.GetCurrentHTMLName(CurHTMLName)
        Dim fi As New FileInfo(CurHTMLName) 'to be sure to handle the path!
        ' Combining the page name and the object name gives each object on each page its own file.
        ' The snapshot is written to this path plus ".png".
        m_draw_htmlfilename = sScnPath & Path.GetFileNameWithoutExtension(fi.Name) & "_" & ObjectName & "_draw.html"

        ' Close main table and body and put at body of the file
        If m_kernel.isjQueryMobileVersion Then
            strHTML &= m_CManagejQuery.BuildBottomHTMLPageString
        Else
            strHTML &= m_CManagejQuery.BuildBottomHTMLPageStringWC
        End If

        'Write full file
        'We do not delete it ....(error if we delete!!!) but overwrite it
        File.WriteAllText(m_draw_htmlfilename, strHTML)

        ' Backslashes become slashes and the path is URL-encoded, so paths with spaces still form
        ' a valid file URL.
        Dim htmlfilename As String = "file:///" & HttpUtility.UrlPathEncode(m_draw_htmlfilename.Replace("\", "/"))

        'Ask webbrowser to draw the rendering
        If Not m_LMSnapPhantomJS Is Nothing Then
            Dim hi = m_objectwrp.h
            If AutoHeightCSS() Then
                ' With content-driven height, the requested height is a minimum of 1 pixel. The
                ' snapshot's own height then becomes the object height in CalculateSize.
                hi = 1
            End If
            m_LMSnapPhantomJS.TakeSnapshot(htmlfilename, m_draw_htmlfilename & ".png", m_objectwrp.w, hi, AutoHeightCSS())
            AddHandler m_LMSnapPhantomJS.SnapshotReady, AddressOf SnapshotReady
        End If
    End Sub
#End Region

#Region " Draw image "
    Public Overrides Sub DrawThumbnail(ByVal graf As Graphics, ByVal wi As Integer, ByVal hi As Integer)
        If Not m_bitmap Is Nothing Then
            'Simply draw it on the main graphic
            Dim xfit As Integer, yfit As Integer, wfit As Integer, hfit As Integer
            ' Fits the bitmap into the thumbnail area using the object's width and height as the
            ' aspect ratio.
            VBHelpers.GetBestFitRect(m_objectwrp.w, m_objectwrp.h, wi, hi, xfit, yfit, wfit, hfit)
            graf.DrawImage(m_bitmap, xfit, yfit, wfit, hfit)

        ElseIf Not m_bitmapThumbnail Is Nothing Then
            'Display current thumbnail
            graf.DrawImage(m_bitmapThumbnail, 0, 0, wi, hi)
        End If
    End Sub

    Public Overrides Sub Draw(ByVal graf As Graphics, ByVal xi As Integer, ByVal yi As Integer, ByVal wi As Integer, ByVal hi As Integer)
        If m_doDraw = False Then
            Exit Sub
        End If

        ' A missing bitmap starts generation and nothing is drawn on this pass. The image appears
        ' after SnapshotReady asks the kernel to redisplay the object.
        If m_bitmap Is Nothing Then
            'Regenerate the image
            ReGenerate()
        Else
            'Draw this bitmap to the specifed graphic
            graf.DrawImage(m_bitmap, xi, yi, wi, hi)
        End If
    End Sub

    Public Overrides Sub ReGenerate()
        'Cannot regen if destroy is active
        If m_doDraw = False Then
            Exit Sub
        End If

        'Regenerate image
        If m_LMSnapPhantomJS Is Nothing = True Or m_bitmapBeingCreated = False Then
            GenerateImage()
        End If
    End Sub

    ''' <summary>
    ''' Returns False whenever the snapper exists.
    ''' </summary>
    Public Overrides Function IsUsingWebBrowser() As Boolean
        If m_LMSnapPhantomJS Is Nothing = False Then
            Return False
        End If

        Return True
    End Function

    Public Overrides Function GetLinkToWebPage() As String
        Return m_draw_htmlfilename
    End Function

    Private Sub CalculateSize()
        If m_bitmap Is Nothing = False Then
            ' An unchanged height skips the size reflection and the floating box placement.
            If m_bitmap.Height = m_objectwrp.h Then
                Exit Sub
            End If

            m_objectwrp.h = m_bitmap.Height

            ' Same reason as in SnapshotReady: resizing and placing floating boxes must not
            ' trigger Draw or ReGenerate while the new height is being applied.
            m_doDraw = False

            m_kernel.ReflectSizeChange(ObjectName)
            m_kernel.PlaceFloatingBoxs()

            m_doDraw = True
        End If
    End Sub
#End Region
End Class

#Region " Helper class "
Public Class CjQueryDrawParameter
    Public Sub New()
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' NOTE:  ANY CHANGE HERE SHOULD BE CHECKED IN GetjQueryParameters
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    End Sub

    Public m_type As String = ""
    Public m_label As String
    Public m_data_theme As String = "None"
    Public m_data_icon As String = "None"
    Public m_data_iconpos As String = "left"
    Public m_data_mini As Boolean = False
    Public m_data_iconshadow As Boolean = True        ' If icon shadow used ?
    Public m_data_shadow As Boolean = True            ' If shadow used ?
    Public m_data_roundedcorners As Boolean = True    ' If rounded corners used
    Public m_border_radius As Integer = 12            ' What is the border radius ?
    Public m_shadow_hozizontal As Integer = 0         ' Where is the shadow horizontally ?
    Public m_shadow_vertical As Integer = 2           ' Where is the shadow vertically 
    Public m_shadow_blur As Integer = 5
    ''' <summary>
    ''' Alpha 128 gives a half-transparent grey shadow.
    ''' </summary>
    Public m_shadowcolor As Color = Color.FromArgb(128, 150, 150, 150)
    Public m_margin_top As Integer
    Public m_margin_bottom As Integer
    Public m_margin_left As Integer
    Public m_margin_right As Integer
    Public m_Icon As Bitmap
End Class
#End Region
