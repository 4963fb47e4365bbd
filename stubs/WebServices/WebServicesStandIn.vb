' Stand-in for the editor's web services (a sign-in service, not rebuilt here): accounts kept in
' memory, served on 127.0.0.1 at the port given as the argument.
Public Module WebServicesStandIn
    Private Class Account
        Public Password As String
        Public Licence As String
    End Class

    Private m_accounts As New Dictionary(Of String, Account)
    Private m_tokens As New Dictionary(Of String, String)

    Public Sub Main(ByVal args() As String)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Web services stand-in on http://127.0.0.1:" & args(0))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim status As Integer = 200
            Dim body As String
            Try
                body = Answer(context.Request, status)
            Catch ex As Exception
                status = 500
                body = ex.Message
            End Try
            Dim data As Byte() = Encoding.UTF8.GetBytes(body)
            context.Response.StatusCode = status
            context.Response.OutputStream.Write(data, 0, data.Length)
            context.Response.Close()
        Loop
    End Sub

    ' A licence is the pair of serial number and activation key; Nothing when either is missing
    Private Function GetLicence(ByVal serialNumber As String, ByVal activationKey As String) As String
        If String.IsNullOrEmpty(serialNumber) Or String.IsNullOrEmpty(activationKey) Then
            Return Nothing
        End If
        Return serialNumber & "/" & activationKey
    End Function

    Private Function NewToken(ByVal email As String) As String
        Dim token As String = Guid.NewGuid().ToString("N")
        m_tokens(token) = email
        Return JsonConvert.SerializeObject(New Dictionary(Of String, String) From {{"accessToken", token}})
    End Function

    Private Function Answer(ByVal request As HttpListenerRequest, ByRef status As Integer) As String
        Dim form As Specialized.NameValueCollection
        Using reader As New StreamReader(request.InputStream)
            form = Web.HttpUtility.ParseQueryString(reader.ReadToEnd())
        End Using
        Dim parts As String() = request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Dim route As String = request.HttpMethod & " " & request.Url.AbsolutePath
        Dim account As Account = Nothing

        If route = "POST /register/webcreator" Then
            If String.IsNullOrEmpty(form("email")) OrElse m_accounts.ContainsKey(form("email")) Then
                status = 409
                Return "{""error"": ""The e-mail is empty or taken.""}"
            End If
            m_accounts(form("email")) = New Account With {.Password = form("password"), .Licence = GetLicence(form("serialNumber"), form("activationKey"))}
            Return "{}"
        ElseIf route = "POST /api/account/authenticate" Then
            If Not m_accounts.TryGetValue(If(form("email"), ""), account) OrElse account.Password <> form("password") Then
                status = 401
                Return "{""error"": ""Wrong e-mail or password.""}"
            End If
            Return NewToken(form("email"))
        ElseIf route.StartsWith("GET /api/account/reg/") Then
            Dim licence As String = GetLicence(parts(3), parts(4))
            Dim email As String = m_accounts.Where(Function(a) a.Value.Licence = licence).Select(Function(a) a.Key).FirstOrDefault()
            Return If(email Is Nothing, "{}", JsonConvert.SerializeObject(New Dictionary(Of String, String) From {{"email", email}}))
        ElseIf route.StartsWith("GET /api/account/transfer/") AndAlso m_tokens.ContainsKey(parts(5)) Then
            m_accounts(m_tokens(parts(5))).Licence = GetLicence(parts(3), parts(4))
            Return NewToken(m_tokens(parts(5)))
        ElseIf route.StartsWith("GET /api/services/") Then
            Return File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "services.json")).Replace("{lang}", parts(2))
        End If
        status = 404
        Return "{}"
    End Function
End Module
