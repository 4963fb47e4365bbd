''' <summary>
''' Register dialog: creates the account, linked to the licence when its serial number and activation
''' key are given.
''' </summary>
Public Class WebServiceRegisterForm
    Inherits WebServiceForm

    Private m_serialNumber As String
    Private m_activationKey As String

    Public Sub New(ByVal manager As WebServicesManager, ByVal serialNumber As String, ByVal activationKey As String)
        MyBase.New(manager, "Register")
        m_serialNumber = serialNumber
        m_activationKey = activationKey
    End Sub

    Protected Overrides Sub Send()
        Dim values As NameValueCollection = GetValues()
        values.Add("serialNumber", m_serialNumber)
        values.Add("activationKey", m_activationKey)
        WebRequestHelper.GetRequest(WebServicesManager.m_webCreatorRegisterUrl, values)
    End Sub
End Class
