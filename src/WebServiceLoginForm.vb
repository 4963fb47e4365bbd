''' <summary>
''' Log-in dialog: the token it gets for the e-mail and password is stored in the account.
''' </summary>
Public Class WebServiceLoginForm
    Inherits WebServiceForm

    Private m_accessToken As String = ""

    Public Sub New(ByVal manager As WebServicesManager)
        MyBase.New(manager, "Log in")
        m_emailTextBox.Text = manager.getEmail()
    End Sub

    Public Function GetAccessToken() As String
        Return m_accessToken
    End Function

    Protected Overrides Sub Send()
        Dim response As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(WebRequestHelper.GetRequest(WebServicesManager.m_authenticationUrl, GetValues()))
        m_accessToken = response.Item("accessToken")
        m_manager.SetAccessToken(m_accessToken)
        m_manager.SetWebserviceEmail(m_emailTextBox.Text)
    End Sub
End Class
