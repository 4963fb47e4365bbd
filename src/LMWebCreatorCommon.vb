Namespace Global.LMWebCreatorCommon
    Public Class VBHelpers
        ''' <summary>
        ''' The largest rectangle of w:h aspect ratio inside wi x hi, centred.
        ''' </summary>
        Public Shared Sub GetBestFitRect(ByVal w As Integer, ByVal h As Integer, ByVal wi As Integer, ByVal hi As Integer,
                                         ByRef x As Integer, ByRef y As Integer, ByRef wf As Integer, ByRef hf As Integer)
            ' Comparing cross products avoids dividing: w*hi > h*wi means the source is wider in
            ' proportion than the box, so its width fills the box and the height is scaled.
            ' Example: 120x40 into 100x100 gives 12000 > 4000, so wf = 100, hf = 40*100\120 = 33,
            ' x = 0, y = (100-33)\2 = 33.
            If w * hi > h * wi Then
                wf = wi
                hf = h * wi \ w
            Else
                hf = hi
                wf = w * hi \ h
            End If
            ' Integer division truncates, so an odd leftover puts the extra pixel on the right or
            ' bottom. With a leftover of 67, y is 33 and the bottom gap is 34.
            x = (wi - wf) \ 2
            y = (hi - hf) \ 2
        End Sub

        Public Shared Function GetLicence(ByVal kernel As LMHypKernelWrp11.CLMKernel) As LMHypAppWRP11.CLMLicence
            Return kernel.GetLicence()
        End Function
    End Class

    Public Class ErrorManager
        Public Shared Sub ShowError(ByVal ex As Exception)
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub
    End Class

    Public Class WebRequestHelper
        ''' <summary>
        ''' GET, or POST of the values given; a failing status throws. LM_WEBSERVICES_URL, when set, takes the
        ''' place of the web services' scheme and host.
        ''' </summary>
        Public Shared Function GetRequest(ByVal url As String, Optional ByVal postValues As NameValueCollection = Nothing) As String
            ' Only URLs that begin with the scheme and host of m_webServicesApiUrl are redirected.
            ' Any other URL is requested unchanged.
            Dim host As String = New Uri(LMWebCreatorKernelRes11.WebServicesManager.m_webServicesApiUrl).GetLeftPart(UriPartial.Authority)
            Dim setting As String = Environment.GetEnvironmentVariable("LM_WEBSERVICES_URL")
            If Not String.IsNullOrEmpty(setting) AndAlso url.StartsWith(host) Then
                ' The setting's trailing slash is trimmed because the kept remainder of the URL
                ' begins with its own slash. The path and query are kept as they were.
                url = setting.TrimEnd("/"c) & url.Substring(host.Length)
            End If

            Using client As New WebClient With {.Encoding = Encoding.UTF8}
                ' With no post values the request is a GET. Otherwise UploadValues posts the
                ' values form-encoded and the reply bytes are decoded as UTF-8. WebClient throws
                ' WebException on an error status, and its message carries the status code that
                ' the dialogs display.
                If postValues Is Nothing Then
                    Return client.DownloadString(url)
                End If
                Return Encoding.UTF8.GetString(client.UploadValues(url, postValues))
            End Using
        End Function
    End Class

    ''' <summary>
    ''' Encrypts short texts as Base64; a missing or foreign value throws on Decrypt.
    ''' </summary>
    Public Class Crypto
        Public Enum Providers
            DES
        End Enum

        Private m_provider As Providers

        Public Sub New(ByVal provider As Providers)
            m_provider = provider
        End Sub

        ''' <summary>
        ''' The text becomes UTF-8 bytes, is encrypted in one final block and is returned as Base64.
        ''' Decrypt runs the same steps in reverse.
        ''' </summary>
        Public Function Encrypt(ByVal text As String, ByVal key As String) As String
            Dim data As Byte() = Encoding.UTF8.GetBytes(text)
            Using algorithm As SymmetricAlgorithm = CreateAlgorithm(key), transform As ICryptoTransform = algorithm.CreateEncryptor()
                Return Convert.ToBase64String(transform.TransformFinalBlock(data, 0, data.Length))
            End Using
        End Function

        ''' <summary>
        ''' A value that is not Base64 throws a FormatException here. With a wrong key, the tests
        ''' rely on the final-block padding check throwing.
        ''' </summary>
        Public Function Decrypt(ByVal text As String, ByVal key As String) As String
            Dim data As Byte() = Convert.FromBase64String(text)
            Using algorithm As SymmetricAlgorithm = CreateAlgorithm(key), transform As ICryptoTransform = algorithm.CreateDecryptor()
                Return Encoding.UTF8.GetString(transform.TransformFinalBlock(data, 0, data.Length))
            End Using
        End Function

        ' Key and IV are the two halves of the key string's MD5 hash
        Private Function CreateAlgorithm(ByVal key As String) As SymmetricAlgorithm
            ' The algorithm is created from the enum member's name, so each Providers member must
            ' match a name that SymmetricAlgorithm.Create knows.
            Dim algorithm As SymmetricAlgorithm = SymmetricAlgorithm.Create(m_provider.ToString())
            Using md5Hash As MD5 = MD5.Create()
                Dim hash As Byte() = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(key))
                ' MD5 gives 16 bytes, so each half is 8 bytes. This matches the 8-byte key and
                ' 8-byte block of DES.
                algorithm.Key = hash.Take(8).ToArray()
                algorithm.IV = hash.Skip(8).ToArray()
            End Using
            Return algorithm
        End Function
    End Class
End Namespace
