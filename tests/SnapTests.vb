<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' A design object as the editor's object types make them: a coloured block, 70 pixels high inside
Public Class TestSnap
    Inherits CLMManageObjectSnap

    Public Colour As String = "red"
    ''' <summary>
    ''' AutoHeightCSS reads this field, so a test sets it before ReGenerate.
    ''' </summary>
    Public AutoHeight As Boolean

    Protected Overrides Function AutoHeightCSS() As Boolean
        Return AutoHeight
    End Function

    ''' <summary>
    ''' The background colour set here is what the painted pixels are later compared against.
    ''' </summary>
    Protected Overrides Function BuildCSSString(Optional ByVal strCSSObj As String = "") As String
        Return "#" & ObjectName & " { background: " & Colour & "; }"
    End Function

    ''' <summary>
    ''' The inner 70-pixel block is taller than the 40-pixel object. With auto height, the content
    ''' height therefore comes out as 70.
    ''' </summary>
    Protected Overrides Function BuildHTMLString(Optional ByVal rgbString As String = "") As String
        Return "<div id=""" & ObjectName & """ style=""" & rgbString & """><div style=""height: 70px;""></div></div>"
    End Function
End Class

Public Class SnapTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own random scene folder and
    ''' an empty change list.
    ''' </summary>
    Private m_kernel As New CLMKernel With {.ScnPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & "/", .HTMLName = "index.html"}
    Private m_changes As New List(Of String)

    Public Sub New()
        ' Each reflection is recorded as "change name", for example "Size box1", so tests can
        ' assert the exact order.
        AddHandler m_kernel.Reflected, Sub(change, name) m_changes.Add(change & " " & name)
    End Sub

    Private Function NewDesign(ByVal name As String, Optional ByVal colour As String = "red") As TestSnap
        Dim design As New TestSnap With {.Colour = colour}
        design.Init(New CLMObject With {.objectname = name, .w = 120, .h = 40, .Kernel = m_kernel})
        Return design
    End Function

    ' Waits for the objects' snapshots, once their own handlers have run
    Private Function WaitForSnapshot(ByVal ParamArray designs() As TestSnap) As Boolean
        ' Every expected PNG path is removed once, so a repeated event or another object's
        ' snapshot does not signal the countdown.
        Dim pngs As List(Of String) = designs.Select(Function(d) d.GetLinkToWebPage() & ".png").ToList()
        Dim arrived As New CountdownEvent(pngs.Count)
        Dim handler As LMSnapPhantomJS.LMSnapPhantomJS.SnapshotReadyEventHandler =
            Sub(imgDest)
                SyncLock pngs
                    If pngs.Remove(imgDest) Then arrived.Signal()
                End SyncLock
            End Sub
        AddHandler designs(0).m_LMSnapPhantomJS.SnapshotReady, handler
        ' This gives False after 60 seconds instead of hanging. The handler is removed either way,
        ' so the next wait starts clean.
        WaitForSnapshot = arrived.Wait(60000)
        RemoveHandler designs(0).m_LMSnapPhantomJS.SnapshotReady, handler
    End Function

    Private Function Paint(ByVal design As TestSnap, ByVal thumbnail As Boolean) As Bitmap
        ' A new bitmap starts fully transparent, so an alpha of 0 at a pixel means nothing was
        ' painted there.
        Dim bmp As New Bitmap(120, 100)
        Using graf As Graphics = Graphics.FromImage(bmp)
            If thumbnail Then
                design.DrawThumbnail(graf, 100, 100)
            Else
                design.Draw(graf, 0, 0, 120, 40)
            End If
        End Using
        Return bmp
    End Function

    <Fact>
    Public Sub DrawWritesThePageSnapsItAndThenPaintsTheBitmap()
        Dim design As TestSnap = NewDesign("box1")
        ' The snapshot has not arrived yet, so Draw paints nothing.
        Assert.Equal(0, Paint(design, False).GetPixel(60, 20).A)
        Assert.True(WaitForSnapshot(design))

        ' The page is written to temp/ under the scene folder, named from the HTML name without
        ' its extension and from the object name.
        Dim html As String = File.ReadAllText(m_kernel.ScnPath & "temp/index_box1_draw.html")
        Assert.StartsWith("<!DOCTYPE html>", html)
        Assert.Contains("#box1{width: 120px; height: 40px;}", html)
        ' The kernel is not in mobile mode, so the page has no jQuery Mobile page wrapper.
        Assert.DoesNotContain("data-role", html)
        Assert.False(design.IsUsingWebBrowser())
        ' The kernel is told of the change only once the snapshot is in: first the property
        ' change, then the size change.
        Assert.Equal({"Property box1", "Size box1"}, m_changes)
        Assert.Equal(Color.Red.ToArgb(), Paint(design, False).GetPixel(60, 20).ToArgb())
    End Sub

    <Fact>
    Public Sub AutoHeightTakesTheContentsHeightOnce()
        Dim design As TestSnap = NewDesign("box2")
        design.AutoHeight = True
        design.ReGenerate()
        Assert.True(WaitForSnapshot(design))
        Assert.DoesNotContain("height: 40px", File.ReadAllText(design.GetLinkToWebPage()))
        ' The first auto-height snapshot resizes the object from 40 to 70. It also places the
        ' floating boxes before the usual property and size reflection.
        Assert.Equal(70, design.m_objectwrp.h)
        Assert.Equal({"Size box2", "FloatingBoxes ", "Property box2", "Size box2"}, m_changes)

        m_changes.Clear()
        design.ReGenerate()
        Assert.True(WaitForSnapshot(design))
        ' The object is already 70 high, so the second run reflects only the property and size
        ' changes.
        Assert.Equal({"Property box2", "Size box2"}, m_changes)
    End Sub

    <Fact>
    Public Sub DrawThumbnailFitsTheBitmapOrDrawsNothing()
        Dim design As TestSnap = NewDesign("box3")
        Assert.Equal(0, Paint(design, True).GetPixel(50, 50).A)
        design.ReGenerate()
        Assert.True(WaitForSnapshot(design))

        ' 120x40 fits 100x100 as 100x33 at y 33
        Dim thumbnail As Bitmap = Paint(design, True)
        ' Rows 33 to 65 hold the 100x33 band. Row 32 lies just above it and row 66 (33+33) just
        ' below it.
        Assert.Equal(0, thumbnail.GetPixel(50, 32).A)
        Assert.Equal(Color.Red.ToArgb(), thumbnail.GetPixel(99, 33).ToArgb())
        Assert.Equal(0, thumbnail.GetPixel(50, 66).A)
    End Sub

    <Fact>
    Public Sub ReGenerateWaitsForTheSnapshotBeingMade()
        Dim design As TestSnap = NewDesign("box4")
        design.ReGenerate()
        design.Colour = "blue"
        design.ReGenerate()
        ' A ReGenerate made while a snapshot is pending leaves the page alone, so the blue colour
        ' reaches the page only on the next ReGenerate.
        Assert.DoesNotContain("blue", File.ReadAllText(design.GetLinkToWebPage()))
        Assert.True(WaitForSnapshot(design))

        design.ReGenerate()
        Assert.Contains("blue", File.ReadAllText(design.GetLinkToWebPage()))
        Assert.True(WaitForSnapshot(design))
    End Sub

    <Fact>
    Public Sub DestroyDropsALateSnapshot()
        Dim design As TestSnap = NewDesign("box5")
        design.ReGenerate()
        design.Destroy()
        Assert.True(WaitForSnapshot(design))
        ' Destroy came before the snapshot arrived, so the late snapshot causes no reflection.
        Assert.Empty(m_changes)

        File.Delete(design.GetLinkToWebPage())
        design.ReGenerate()
        ' After Destroy, ReGenerate writes no page, and Draw still paints nothing.
        Assert.False(File.Exists(design.GetLinkToWebPage()))
        Assert.Equal(0, Paint(design, False).GetPixel(60, 20).A)
    End Sub

    <Fact>
    Public Sub EachObjectTakesOnlyItsOwnSnapshot()
        Dim red As TestSnap = NewDesign("red")
        Dim blue As TestSnap = NewDesign("blue", "blue")
        red.ReGenerate()
        blue.ReGenerate()
        ' Both objects share the snapper's event, and each must paint only its own colour.
        Assert.True(WaitForSnapshot(red, blue))
        Assert.Equal(Color.Red.ToArgb(), Paint(red, False).GetPixel(60, 20).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), Paint(blue, False).GetPixel(60, 20).ToArgb())
    End Sub

    <Fact>
    Public Sub WithoutTheSnapperThePageIsForTheEditorsBrowser()
        ' The switch is looked up as section/key, so this turns off the snapping browser for
        ' objects created from here on.
        m_kernel.Switches("features/usephantomjs") = 0
        m_kernel.IsMobile = True
        Dim design As TestSnap = NewDesign("box6")
        design.Draw(Nothing, 0, 0, 120, 40)

        Dim html As String = File.ReadAllText(design.GetLinkToWebPage())
        Assert.Contains("background: url(""lmbodybg.png"") no-repeat;", html)
        Assert.Contains("<div data-role=""page"">", html)
        Assert.True(design.IsUsingWebBrowser())
        ' The link is the page in the scene's temp folder, here joined with a backslash.
        Assert.Equal(m_kernel.ScnPath & "temp\index_box6_draw.html", design.GetLinkToWebPage())
    End Sub
End Class
