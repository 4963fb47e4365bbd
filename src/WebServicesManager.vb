Imports System.Text.Json
Imports Microsoft.Win32
Imports System.Net.Http
Imports LMHypKernelWrp11
Imports Newtonsoft.Json
Imports LMWebCreatorCommon

''' <summary>
''' Ties the kernel, the per-user registry and the web service API together. The access token and
''' linked email are stored encrypted under a configuration key chosen by edition. Service
''' descriptions are fetched once and shared by every instance.
''' </summary>
Public Class WebServicesManager

    Public Const m_webCreatorRegisterUrl As String = "https://webservices.webcreator.example/register/webcreator"
    Public Const m_webServicesApiUrl As String = "https://webservices.webcreator.example/api"
    ''' <summary>
    ''' Built from the API base constant, so changing the base also moves the authentication, reg
    ''' and transfer endpoints.
    ''' </summary>
    Public Const m_authenticationUrl As String = m_webServicesApiUrl + "/account/authenticate"

    Public Const m_registeredAccessTokenUrl As String = m_webServicesApiUrl + "/account/reg"
    Public Const m_transferDemoAccountUrl As String = m_webServicesApiUrl + "/account/transfer"
    Public Const m_resetPasswordURL As String = "https://webservices.webcreator.example/resetting/request"
    ''' <summary>
    ''' Value names under the key returned by GetRegisteryPath; SetAccessToken and
    ''' SetWebserviceEmail write ciphertext from m_crypto into them, and the readers decrypt it with
    ''' the same key.
    ''' </summary>
    Protected Const m_accessTokenRegistryKey As String = "WebServicesAccessToken"
    Protected Const m_webserviceEmailRegistryKey As String = "WebServicesEmail"
    Protected Const m_encryptionKey As String = "YOUR_ENCRYPTION_KEY"
    ''' <summary>
    ''' Shared by all instances and filled lazily by GetService; a thrown fetch error leaves it
    ''' Nothing, so the next GetService call tries again.
    ''' </summary>
    Private Shared m_servicesCache As List(Of ServiceJson)
    Private m_kernel As CLMKernel = Nothing
    Private m_crypto As New Crypto(Crypto.Providers.DES)
    ''' <summary>
    ''' Shared lock that guards the first fill of m_servicesCache.
    ''' </summary>
    Protected Shared ReadOnly m_syncLock As New Object

    <CLSCompliantAttribute(False)>
    Public Sub New(ByRef kernel As CLMKernel)
        ' Registry paths and language lookups go through this kernel; getAccessToken and getEmail
        ' return empty when it is Nothing.
        m_kernel = kernel
    End Sub

    Public Function GetApplicationLanguage() As String
        Dim lang As String = Nothing
        ' lang starts as Nothing and is filled through the kernel call's ByRef argument.
        m_kernel.GetAppliactionLanguage(lang)
        Return lang
    End Function

    Public Function GetIsMobile() As Boolean
        Return m_kernel.isjQueryMobileVersion()
    End Function

    Public Function GetPageLanguage() As String
        Dim pageObject As LMHypPageWRP11.CLMPage = Nothing
        ' Finds the current page object by the name the kernel reports, then reads its resource
        ' language.
        m_kernel.GetObjectFromName(m_kernel.GetPageObjectName(), pageObject)
        Return pageObject.WebResLang
    End Function

    Private Sub UpdateServiceJson()
        Try
            ' Services are requested for the application language, so the cached names and routes
            ' stay in that language. A thrown error is reported through ErrorManager and leaves
            ' the cache as it was.
            m_servicesCache = JsonConvert.DeserializeObject(Of List(Of ServiceJson))(WebRequestHelper.GetRequest(m_webServicesApiUrl + "/services/" + GetApplicationLanguage()))
        Catch ex As Exception
            ErrorManager.ShowError(ex)
        End Try
    End Sub

    Public Function GetService(serviceName As String) As ServiceJson
        Dim service As ServiceJson = Nothing
        ' Double-checked locking: the outer test skips the lock once the cache is filled, and the
        ' inner test stops a thread that waited on the lock from fetching a second time.
        If IsNothing(m_servicesCache) Then
            SyncLock (m_syncLock)
                If IsNothing(m_servicesCache) Then
                    UpdateServiceJson()
                End If
            End SyncLock
        End If
        ' Re-tested because the fetch can fail. Returns the first entry whose name matches
        ' exactly, or Nothing when none match or no list was loaded.
        If Not IsNothing(m_servicesCache) Then
            service = m_servicesCache.Where(Function(x) x.name = serviceName).FirstOrDefault()
        End If
        Return service
    End Function

    Public Function InjectAccessToken(url As String) As String
        ' Reads the token from the registry on each call. When none is stored, the parameter gets
        ' an empty value, e.g. page.html becomes page.html?accessToken=.
        Return AddParameterToUrl(url, "accessToken", getAccessToken())
    End Function

    Public Function InjectLocale(url As String) As String
        Return AddParameterToUrl(url, "_locale", GetApplicationLanguage())
    End Function

    Public Function InjectPageLanguage(url As String) As String
        Return AddParameterToUrl(url, "pageLang", GetPageLanguage())
    End Function

    Public Function AddParameterToUrl(url As String, name As String, value As String) As String
        ' The separator depends on whether a query already exists: ("a?x=1","b","2") gives
        ' a?x=1&b=2, while ("a","b","2") gives a?b=2. Name and value are appended as given.
        Dim delimiter As String = If(url.Contains("?"), "&", "?")
        Return url & delimiter & name & "=" & value
    End Function

    Protected Function GetRegisteryPath() As String
        Dim registeryPath As String
        ' Mobile and desktop editions keep separate configuration keys, so a token saved by one
        ' edition is not read by the other.
        If m_kernel.isjQueryMobileVersion() Then
            registeryPath = "Software\DALSATIX\Mobile Creator 3\Configuration"
        Else
            registeryPath = "Software\DALSATIX\Web Creator Pro 8\Configuration"
        End If
        Return registeryPath
    End Function

    Public Function IsConnected() As Boolean
        ' A token that is missing or cannot be decrypted reads back as empty, so both cases count
        ' as not connected.
        Return getAccessToken() <> ""
    End Function

    Public Sub RemoveAccessToken()
        Using registryKey As RegistryKey = Registry.CurrentUser.OpenSubKey(GetRegisteryPath(), True)
            If registryKey Is Nothing Then
                Return
            End If
            ' A missing value reads as Nothing, which compares equal to "", so DeleteValue is only
            ' called on a value that exists.
            If registryKey.GetValue(m_accessTokenRegistryKey) <> "" Then
                registryKey.DeleteValue(m_accessTokenRegistryKey)
            End If
        End Using
    End Sub

    Public Sub SetAccessToken(accessToken As String)
        ' Opens for writing and creates the key when it is absent; returns silently if the key
        ' still cannot be obtained.
        Dim registryKey As RegistryKey = Registry.CurrentUser.OpenSubKey(GetRegisteryPath(), True)
        If registryKey Is Nothing Then
            registryKey = Registry.CurrentUser.CreateSubKey(GetRegisteryPath())
            If registryKey Is Nothing Then
                Return
            End If
        End If
        registryKey.SetValue(m_accessTokenRegistryKey, m_crypto.Encrypt(accessToken, m_encryptionKey))
        registryKey.Close()
    End Sub

    Public Sub SetWebserviceEmail(email As String)
        ' CreateSubKey also opens an existing key, so this writes whether or not the key was there
        ' before.
        Dim registryKey As RegistryKey = Registry.CurrentUser.CreateSubKey(GetRegisteryPath())
        registryKey.SetValue(m_webserviceEmailRegistryKey, m_crypto.Encrypt(email, m_encryptionKey))
        registryKey.Close()
    End Sub

    ''' <summary>
    ''' Reads the stored token, deletes it from the registry and, if the licence is valid, asks the
    ''' transfer endpoint for a replacement. Returns the token from the response, or else the old
    ''' one. The result is not written back here.
    ''' </summary>
    Public Function TransferDemoAccount() As String
        Dim accessToken = ""
        Try
            If Not m_kernel Is Nothing Then

                Dim registryKey As RegistryKey = Registry.CurrentUser.OpenSubKey(GetRegisteryPath(), True)
                Try
                    If Not registryKey Is Nothing Then
                        ' Decryption errors are swallowed and leave the token empty, which makes
                        ' the whole method return empty.
                        accessToken = m_crypto.Decrypt(registryKey.GetValue(m_accessTokenRegistryKey), m_encryptionKey)
                    End If
                Catch
                End Try
                If Not registryKey Is Nothing Then registryKey.Close()
                If accessToken <> "" Then
                    ' Removed before the request, so the token is gone from the registry even if
                    ' the licence is invalid or the request fails.
                    RemoveAccessToken()
                    Dim licence As LMHypAppWRP11.CLMLicence = VBHelpers.GetLicence(m_kernel)
                    If licence.IsValid(0) Then
                        Dim serialNumber As String = licence.GetSerialNumber()
                        Dim activationKey As String = licence.GetActivationKey()
                        ' Serial number, activation key and old token are sent as path segments,
                        ' in that order.
                        Dim transferAccessTokenResponseJson As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(WebRequestHelper.GetRequest(m_transferDemoAccountUrl + "/" + serialNumber + "/" + activationKey + "/" + accessToken))
                        If Not transferAccessTokenResponseJson Is Nothing AndAlso transferAccessTokenResponseJson.ContainsKey("accessToken") Then
                            accessToken = transferAccessTokenResponseJson.Item("accessToken")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorManager.ShowError(ex)
        End Try
        Return accessToken
    End Function

    ''' <summary>
    ''' Returns the stored token if one decrypts. Otherwise it walks the user through login or
    ''' registration dialogs, depending on whether the licence already has a linked email. Returns
    ''' empty if no dialog yields a token.
    ''' </summary>
    Public Function CheckAccessToken() As String
        Dim accessToken = ""
        Dim hasError = False
        Try
            If Not m_kernel Is Nothing Then
                Dim registryKey As RegistryKey = Registry.CurrentUser.OpenSubKey(GetRegisteryPath(), True)
                Try
                    If Not registryKey Is Nothing Then
                        accessToken = m_crypto.Decrypt(registryKey.GetValue(m_accessTokenRegistryKey), m_encryptionKey)
                    End If
                Catch
                End Try
                If Not registryKey Is Nothing Then registryKey.Close()
                ' Only a missing or undecryptable token starts the account flow; a stored token is
                ' returned without contacting the service.
                If accessToken = "" Then
                    Dim accountLoginUrl As String = ""
                    Dim licence As LMHypAppWRP11.CLMLicence = VBHelpers.GetLicence(m_kernel)
                    ' A valid licence leads to the licence-based flow; otherwise the generic
                    ' login-or-register form is shown.
                    If licence.IsValid(0) Then
                        Dim serialNumber As String = licence.GetSerialNumber()
                        Dim activationKey As String = licence.GetActivationKey()
                        accountLoginUrl = m_registeredAccessTokenUrl + "/" + serialNumber + "/" + activationKey

                        ' The reg endpoint answers with an email field when the licence already
                        ' has an account.
                        Dim getLinkedEmailResponseJson As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(WebRequestHelper.GetRequest(accountLoginUrl))


                        If Not getLinkedEmailResponseJson Is Nothing AndAlso getLinkedEmailResponseJson.ContainsKey("email") Then
                            Dim linkedEmail As String = getLinkedEmailResponseJson.Item("email")

                            ' Saved before the login form opens, so the email is already in the
                            ' registry while the form is shown.
                            SetWebserviceEmail(linkedEmail)

                            Dim loginWindow As New WebServiceLoginForm(Me)
                            If loginWindow.ShowDialog() = DialogResult.OK Then
                                accessToken = loginWindow.GetAccessToken()
                            End If
                            loginWindow.Dispose()
                        Else
                            ' No linked account yet: after the register form closes, the same
                            ' endpoint is queried again, and login is offered only if an email is
                            ' now linked.
                            Dim registerWindow As New WebServiceRegisterForm(Me, serialNumber, activationKey)
                            registerWindow.ShowDialog()
                            registerWindow.Dispose()

                            Dim getLinkedEmailResponseJsonAfterLogin As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(WebRequestHelper.GetRequest(accountLoginUrl))
                            Dim linkedEmail As String
                            If Not getLinkedEmailResponseJsonAfterLogin Is Nothing AndAlso getLinkedEmailResponseJsonAfterLogin.ContainsKey("email") Then
                                linkedEmail = getLinkedEmailResponseJsonAfterLogin.Item("email")
                            Else
                                linkedEmail = ""
                            End If

                            If linkedEmail <> "" Then
                                SetWebserviceEmail(linkedEmail)

                                Dim loginWindow As New WebServiceLoginForm(Me)
                                If loginWindow.ShowDialog() = DialogResult.OK Then
                                    accessToken = loginWindow.GetAccessToken()
                                End If
                                loginWindow.Dispose()
                            End If
                        End If
                    Else
                        ' This form's result is not read, so on this path the method returns an
                        ' empty token.
                        Dim loginOrSignupForm As New WebServiceLoginOrRegisterForm(Me)
                        loginOrSignupForm.ShowDialog()
                        loginOrSignupForm.Dispose()
                    End If
                Else
                    hasError = True
                End If

            End If

        Catch ex As Exception
            ' Any thrown error, including a failed request or a Nothing licence, is shown, and the
            ' token found so far is returned.
            ErrorManager.ShowError(ex)
            hasError = True
        End Try
        Return accessToken
    End Function

    ''' <summary>
    ''' Mirrors getAccessToken for the email value. Returns empty when the kernel is Nothing, the
    ''' key or value is missing, or decryption fails.
    ''' </summary>
    Public Function getEmail() As String
        Dim registryEmail = ""
        Try
            If Not m_kernel Is Nothing Then
                Dim registryKey As RegistryKey = Registry.CurrentUser.OpenSubKey(GetRegisteryPath(), True)
                Try
                    If Not registryKey Is Nothing Then
                        registryEmail = m_crypto.Decrypt(registryKey.GetValue(m_webserviceEmailRegistryKey), m_encryptionKey)
                    End If
                Catch
                End Try
                If Not registryKey Is Nothing Then registryKey.Close()
            End If
        Catch ex As Exception
            ErrorManager.ShowError(ex)
        End Try
        Return registryEmail
    End Function

    ''' <summary>
    ''' Decrypts the stored token on every call rather than caching it, so SetAccessToken and
    ''' RemoveAccessToken take effect at once for IsConnected and InjectAccessToken.
    ''' </summary>
    Public Function getAccessToken() As String
        Dim registryAccessToken = ""
        Try
            If Not m_kernel Is Nothing Then
                ' Closed below whether or not decryption succeeded, since the inner Try swallows
                ' its errors.
                Dim registryKey As RegistryKey = Registry.CurrentUser.OpenSubKey(GetRegisteryPath(), True)
                Try
                    If Not registryKey Is Nothing Then
                        registryAccessToken = m_crypto.Decrypt(registryKey.GetValue(m_accessTokenRegistryKey), m_encryptionKey)
                    End If
                Catch
                End Try
                If Not registryKey Is Nothing Then registryKey.Close()
            End If
        Catch ex As Exception
            ErrorManager.ShowError(ex)
        End Try
        Return registryAccessToken
    End Function

End Class

''' <summary>
''' Route strings for one service, as read from the services JSON; a field absent from the response
''' stays Nothing.
''' </summary>
Public Class ServiceRouteJson
    Public main As String
    Public list As String
    Public edit As String
End Class

''' <summary>
''' Entry of the shared services list, matched by name in GetService. route starts as an empty
''' ServiceRouteJson, so a response without a route field does not leave it Nothing.
''' </summary>
Public Class ServiceJson
    Public name As String = ""
    Public route As New ServiceRouteJson
End Class
