Public Class WebServicesTests
    ''' <summary>
    ''' A shared read-only initializer runs once, so one server serves every test.
    ''' </summary>
    Private Shared ReadOnly m_port As Integer = StartWebServices()
    Private m_kernel As New CLMKernel With {.Language = "fr", .PageObjectName = "index"}
    Private m_manager As New TestManager(m_kernel)

    Private Class TestManager
        Inherits WebServicesManager

        Public Sub New(ByVal kernel As CLMKernel)
            MyBase.New(kernel)
        End Sub

        Public Function OpenKey() As RegistryKey
            Return Registry.CurrentUser.OpenSubKey(GetRegisteryPath(), True)
        End Function
    End Class

    ' The web services stand-in, on a free loopback port that the setting points at
    Private Shared Function StartWebServices() As Integer
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, Net.IPEndPoint).Port
        free.Stop()
        Dim server As New Thread(Sub() WebServices.WebServicesStandIn.Main({port.ToString()})) With {.IsBackground = True}
        server.Start()
        ' The pause gives the server thread time to start listening before the first request.
        Thread.Sleep(500)
        Environment.SetEnvironmentVariable("LM_WEBSERVICES_URL", "http://127.0.0.1:" & port)
        Return port
    End Function

    Public Sub New()
        m_kernel.Objects("index") = New LMHypPageWRP11.CLMPage With {.WebResLang = "de"}
        m_manager.RemoveAccessToken()
    End Sub

    Private Function Submit(ByVal form As WebServiceForm, ByVal email As String, ByVal password As String) As DialogResult
        ' The form is shown modeless, so setting DialogResult does not close it. This lets the
        ' same dialog be submitted several times, as the login test does.
        form.Show()
        form.m_emailTextBox.Text = email
        form.m_passwordTextBox.Text = password
        form.m_okButton.PerformClick()
        Return form.DialogResult
    End Function

    ' Closes each dialog the action opens, and gives their types
    Private Function CloseDialogs(ByVal action As Action) As List(Of String)
        Dim shown As New List(Of String)
        ' A Windows Forms timer ticks through the message loop that a modal ShowDialog pumps. It
        ' can therefore record and close the dialog while the action is blocked inside it.
        Using timer As New Windows.Forms.Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       ' The list is copied first because closing a form removes
                                       ' it from OpenForms while the loop runs.
                                       For Each form As Form In Application.OpenForms.Cast(Of Form).ToList()
                                           shown.Add(form.GetType().Name)
                                           form.Close()
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return shown
    End Function

    <Fact>
    Public Sub KernelFactsComeFromTheKernel()
        m_kernel.IsMobile = True
        Assert.Equal("fr", m_manager.GetApplicationLanguage())
        Assert.True(m_manager.GetIsMobile())
        Assert.Equal("de", m_manager.GetPageLanguage())
    End Sub

    <Fact>
    Public Sub LinksTakeTheirParameters()
        Assert.Equal("http://x/a?n=v", m_manager.AddParameterToUrl("http://x/a", "n", "v"))
        ' A URL that already has a query gets "&" instead of "?".
        Assert.Equal("http://x/a?n=v&m=w", m_manager.AddParameterToUrl("http://x/a?n=v", "m", "w"))
        m_manager.SetAccessToken("tok")
        ' The parameters appear in the order the calls are nested, innermost first.
        Assert.Equal("u?accessToken=tok&_locale=fr&pageLang=de", m_manager.InjectPageLanguage(m_manager.InjectLocale(m_manager.InjectAccessToken("u"))))
    End Sub

    <Fact>
    Public Sub TheAccountIsStoredEncryptedPerEdition()
        ' The e-mail alone is stored on a first run, when the key is not there yet
        Registry.CurrentUser.DeleteSubKeyTree("Software\DALSATIX\Web Creator Pro 8\Configuration", False)
        m_manager.SetWebserviceEmail("me@example.com")
        m_manager.SetAccessToken("tok")
        Assert.Equal("tok", m_manager.getAccessToken())
        Assert.Equal("me@example.com", m_manager.getEmail())
        Assert.True(m_manager.IsConnected())
        Using key As RegistryKey = m_manager.OpenKey()
            ' The stored value is not the plain token, so it is stored encrypted.
            Assert.NotEqual("tok", key.GetValue("WebServicesAccessToken"))
        End Using
        ' A manager on a mobile kernel reads a different stored account, so it is not connected
        ' even though the desktop one is.
        Assert.False(New WebServicesManager(New CLMKernel With {.IsMobile = True}).IsConnected())

        m_manager.RemoveAccessToken()
        Assert.False(m_manager.IsConnected())
    End Sub

    <Fact>
    Public Sub AForeignValueOrAWrongKeyDoesNotDecrypt()
        Dim crypto As New Crypto(Crypto.Providers.DES)
        Dim secret As String = crypto.Encrypt("tok", "key")
        Assert.Equal("tok", crypto.Decrypt(secret, "key"))
        Assert.ThrowsAny(Of Exception)(Function() crypto.Decrypt(secret, "other key"))
        Using key As RegistryKey = m_manager.OpenKey()
            ' A plain value is planted where an encrypted one is expected. getAccessToken then
            ' gives an empty string instead of throwing.
            key.SetValue("WebServicesAccessToken", "tok")
        End Using
        Assert.Equal("", m_manager.getAccessToken())
    End Sub

    <Fact>
    Public Sub GetServiceFindsAServiceByName()
        Assert.Equal("/fr/blog", m_manager.GetService("blog").route.main)
        Assert.Null(m_manager.GetService("none"))
    End Sub

    <Fact>
    Public Sub CheckAccessTokenGivesTheStoredTokenElseAsksToLogInOrRegister()
        m_manager.SetAccessToken("tok")
        ' A stored token is returned at once, and no dialog opens.
        Assert.Empty(CloseDialogs(Sub() Assert.Equal("tok", m_manager.CheckAccessToken())))
        m_manager.RemoveAccessToken()
        ' With no token, the login-or-register dialog opens. Closing it without logging in gives
        ' an empty token.
        Assert.Equal({"WebServiceLoginOrRegisterForm"}, CloseDialogs(Sub() Assert.Equal("", m_manager.CheckAccessToken())))
    End Sub

    <Fact>
    Public Sub TheLogInDialogStoresTheTokenOrStaysOpenWithTheReason()
        Using register As New WebServiceRegisterForm(m_manager, "", "")
            Assert.Equal(DialogResult.OK, Submit(register, "login@example.com", "secret"))
        End Using
        Using login As New WebServiceLoginForm(m_manager)
            ' The empty password is rejected before any request, and the dialog stays open with
            ' the result None.
            Assert.Equal(DialogResult.None, Submit(login, "login@example.com", ""))
            Assert.Equal("Enter your e-mail and password.", login.m_messageLabel.Text)
            Assert.Equal(DialogResult.None, Submit(login, "login@example.com", "wrong"))
            ' A wrong password brings a 401 from the server, and the WebException message shown in
            ' the label contains that status.
            Assert.Contains("401", login.m_messageLabel.Text)
            Assert.Equal(DialogResult.OK, Submit(login, "login@example.com", "secret"))
            Assert.NotEqual("", login.GetAccessToken())
            Assert.Equal(login.GetAccessToken(), m_manager.getAccessToken())
            Assert.Equal("login@example.com", m_manager.getEmail())
        End Using
    End Sub

    <Fact>
    Public Sub TheRegisterDialogLinksTheAccountToTheLicence()
        Using register As New WebServiceRegisterForm(m_manager, "S1", "K1")
            Assert.Equal(DialogResult.OK, Submit(register, "licensed@example.com", "secret"))
        End Using
        ' The registration lookup by serial number and activation key finds the account linked to
        ' that licence.
        Assert.Contains("licensed@example.com", WebRequestHelper.GetRequest(WebServicesManager.m_registeredAccessTokenUrl & "/S1/K1"))
        Using register As New WebServiceRegisterForm(m_manager, "S2", "K2")
            ' Registering the same e-mail again is refused with 409, even with another licence.
            Assert.Equal(DialogResult.None, Submit(register, "licensed@example.com", "secret"))
            Assert.Contains("409", register.m_messageLabel.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TransferDemoAccountTakesTheStoredTokenOff()
        m_manager.SetAccessToken("tok")
        ' The stored token is returned and removed, so the manager is no longer connected.
        Assert.Equal("tok", m_manager.TransferDemoAccount())
        Assert.False(m_manager.IsConnected())
    End Sub

    <Fact>
    Public Sub AsTaskEndsCancelledWithTheToken()
        Dim source As New CancellationTokenSource
        Dim task As Task = CancellationSourceExtensions.AsTask(source.Token)
        Assert.False(task.IsCompleted)
        source.Cancel()
        Assert.True(task.IsCanceled)
        Assert.True(CancellationSourceExtensions.AsTask(source.Token).IsCanceled)
        ' CancellationToken.None is never cancelled, so its task never completes and the wait
        ' times out.
        Assert.False(CancellationSourceExtensions.AsTask(CancellationToken.None).Wait(100))
    End Sub
End Class
