''' <summary>
''' Builds the page around an object's HTML, for the mobile (jQuery Mobile) and the desktop edition.
''' </summary>
Public Class CManagejQuery
    Protected m_kernel As LMHypKernelWrp11.CLMKernel

    Public Sub New(ByVal kernel As LMHypKernelWrp11.CLMKernel)
        m_kernel = kernel
    End Sub

    ' Doctype to opened body; the viewport meta makes the page as wide as the window
    Private Function BuildTopString() As String
        Return "<!DOCTYPE html>" & vbCrLf & "<html><head><meta charset=""utf-8"">" & vbCrLf &
            "<meta name=""viewport"" content=""width=device-width, initial-scale=1"">" & vbCrLf &
            "</head><body style=""margin: 0;"">" & vbCrLf
    End Function

    Public Function BuildTopHTMLPageString() As String
        Return BuildTopString() & "<div data-role=""page"">" & vbCrLf
    End Function

    Public Function BuildTopHTMLPageStringWC() As String
        Return BuildTopString()
    End Function

    Public Function BuildBottomHTMLPageString() As String
        Return "</div>" & vbCrLf & BuildBottomHTMLPageStringWC()
    End Function

    Public Function BuildBottomHTMLPageStringWC() As String
        Return "</body></html>" & vbCrLf
    End Function
End Class
