' Stand-in for the kernel's base of the design object managers (the host program, not rebuilt here).
Namespace KernelManageObject
    Public MustInherit Class CLMManageObject
        Protected m_privateobjectwrp As LMHypKernelWrp11.CLMObject

        Public Overridable Sub Init(ByVal objet As Object)
            m_privateobjectwrp = objet
        End Sub

        Public Overridable Sub Destroy()
        End Sub

        Public MustOverride ReadOnly Property ObjectName As String
        Public MustOverride Sub Draw(ByVal graf As Drawing.Graphics, ByVal xi As Integer, ByVal yi As Integer, ByVal wi As Integer, ByVal hi As Integer)
        Public MustOverride Sub DrawThumbnail(ByVal graf As Drawing.Graphics, ByVal wi As Integer, ByVal hi As Integer)
        Public MustOverride Sub ReGenerate()
        Public MustOverride Function IsUsingWebBrowser() As Boolean
        Public MustOverride Function GetLinkToWebPage() As String
    End Class
End Namespace
