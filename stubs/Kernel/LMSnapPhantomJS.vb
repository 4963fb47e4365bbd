' Stand-in for the editor's snapping browser (an embedded Chromium with no Linux build): it hands the
' page to Debian's headless chromium and raises SnapshotReady once the PNG is written.
Namespace LMSnapPhantomJS
    Public Class LMSnapPhantomJS
        Public Enum BrowserControlType
            ChromiumBrowser_forsnapping
        End Enum

        Private Shared m_instance As LMSnapPhantomJS

        Public Event SnapshotReady(ByVal imgDest As String)

        Public Shared Function GetInstance(ByVal type As BrowserControlType) As LMSnapPhantomJS
            If m_instance Is Nothing Then
                m_instance = New LMSnapPhantomJS
            End If
            Return m_instance
        End Function

        ' Returns at once: the snapshot is taken on another thread
        Public Sub TakeSnapshot(ByVal url As String, ByVal pngPath As String, ByVal w As Integer, ByVal h As Integer, ByVal autoHeight As Boolean)
            Task.Run(Sub() Snap(url, pngPath, w, h, autoHeight))
        End Sub

        Private Sub Snap(ByVal url As String, ByVal pngPath As String, ByVal w As Integer, ByVal h As Integer, ByVal autoHeight As Boolean)
            Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
            Dim shot As String = Path.Combine(dir, "shot.png")
            ' With autoHeight the page is rendered tall, then its transparent rows are cut off the bottom
            Dim hi As Integer = If(autoHeight, Math.Max(h, 2000), h)
            Dim args As String = "--headless --no-sandbox --disable-gpu --no-first-run --disable-background-networking --disable-component-update --disable-sync" &
                " --user-data-dir=""" & dir & """ --default-background-color=00000000 --hide-scrollbars --window-size=" & w & "," & hi &
                " --screenshot=""" & shot & """ """ & url & """"
            Using p As Process = Process.Start(New ProcessStartInfo("chromium", args) With {.UseShellExecute = False, .RedirectStandardError = True})
                p.StandardError.ReadToEnd()
                p.WaitForExit()
            End Using
            If Not File.Exists(shot) Then
                Return
            End If
            Using bmp As New Bitmap(shot)
                Dim height As Integer = hi
                If autoHeight Then
                    height = h
                    For y As Integer = hi - 1 To h Step -1
                        For x As Integer = 0 To w - 1
                            If bmp.GetPixel(x, y).A > 0 Then
                                height = y + 1
                                Exit For
                            End If
                        Next
                        If height > h Then
                            Exit For
                        End If
                    Next
                End If
                ' Written through .NET's file API, so the path is mapped as the caller's is
                Using cut As Bitmap = bmp.Clone(New Rectangle(0, 0, w, height), bmp.PixelFormat), fs As FileStream = File.Create(pngPath)
                    cut.Save(fs, Imaging.ImageFormat.Png)
                End Using
            End Using
            Directory.Delete(dir, True)
            RaiseEvent SnapshotReady(pngPath)
        End Sub
    End Class
End Namespace
