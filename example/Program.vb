' Plays the host's part: example.exe HTML SERVICENAME
Module Program
    ' A design object as the editor's object types make them: the HTML given, as tall as it is
    Private Class HtmlObject
        Inherits CLMManageObjectSnap

        Public Html As String

        Protected Overrides Function AutoHeightCSS() As Boolean
            Return True
        End Function

        Protected Overrides Function BuildHTMLString(Optional ByVal rgbString As String = "") As String
            Return "<div id=""" & ObjectName & """>" & Html & "</div>"
        End Function
    End Class

    Sub Main(ByVal args() As String)
        Dim kernel As New CLMKernel With {.ScnPath = Path.Combine(Path.GetTempPath(), "example") & "/", .HTMLName = "index.html", .PageObjectName = "index"}
        kernel.Objects("index") = New LMHypPageWRP11.CLMPage With {.WebResLang = "en"}
        Dim obj As New CLMObject With {.objectname = "text1", .w = 300, .h = 20, .Kernel = kernel}
        Dim design As New HtmlObject With {.Html = args(0)}

        ' The host redraws once the object's snapshot is in and the kernel has reflected it
        Dim reflected As New Threading.ManualResetEventSlim
        design.Init(obj)
        design.Draw(Nothing, 0, 0, obj.w, obj.h)
        AddHandler design.m_LMSnapPhantomJS.SnapshotReady, Sub(imgDest) reflected.Set()
        reflected.Wait()
        Dim png As String = Path.Combine(kernel.ScnPath, "text1.png")
        Using bmp As New Bitmap(obj.w, obj.h), graf As Graphics = Graphics.FromImage(bmp)
            design.Draw(graf, 0, 0, obj.w, obj.h)
            bmp.Save(png, Imaging.ImageFormat.Png)
        End Using
        Console.WriteLine(png & " " & obj.w & "x" & obj.h)

        Dim manager As New WebServicesManager(kernel)
        manager.CheckAccessToken()
        Console.WriteLine("Connected: " & manager.IsConnected() & ", e-mail: " & manager.getEmail())
        Dim service As ServiceJson = manager.GetService(args(1))
        If Not service Is Nothing Then
            Console.WriteLine(manager.InjectLocale(manager.InjectAccessToken(service.route.main)))
        End If
    End Sub
End Module
