' Sends HTTP requests to the service with Basic authentication built from the stored user name and
' password, the proxy chosen in the user settings, and a certificate check that a testing setting
' can relax. Each request method builds an HttpWebRequest the same way. It then either passes the
' response stream to a caller's handler, uploads a file and saves the reply to disk, posts a
' string, or writes one Message and reads the reply into another. GetWebProxy turns the proxy
' settings into an IWebProxy, and every request also installs it as the process-wide default
' proxy. CheckWebProxy only logs which proxy the service URL would go through.
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.IO
Imports QuareTor.IceLink

Public Module Web

    ''' <summary>
    ''' The handler receives the already decompressed body, and its Boolean becomes HttpGet's
    ''' result; the stream is usable only during the call, because the response is disposed as soon
    ''' as the handler returns.
    ''' </summary>
    Public Delegate Function HttpStreamHandler(ByVal response As IO.Stream) As Boolean
    ''' <summary>
    ''' Within this module the cache is only handed out through ProxyCredentialCache; the proxies
    ''' built by GetWebProxy use their own NetworkCredential instead.
    ''' </summary>
    Private _credential_cache As New CredentialCache()

    ''' <summary>
    ''' There is no Try here, so a timeout or a non-success status, which HttpWebRequest raises as a
    ''' WebException, reaches the caller instead of becoming False as in the POST helpers.
    ''' </summary>
    Public Function HttpGet(ByVal URL As String, ByVal handler As HttpStreamHandler) As Boolean
        ' Do an HTTP GET

        Dim R As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(URL), System.Net.HttpWebRequest)
        If R Is Nothing Then
            Log.Error("failed to construct web request")
            Return False
        End If

        ' The credentials are joined as "user:pass", ASCII-encoded and then Base64-encoded; for
        ' example, user "a" with password "b" gives "a:b" and then "YTpi". ASCII encoding turns
        ' any non-ASCII character into '?'.
        Dim AuthHeader As String = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(String.Format("{0}:{1}", UserSettings.Username, UserSettings.Password)))
        R.Method = "GET"
        R.Headers.Add("Authorization", "basic " + AuthHeader)
        R.UserAgent = QUARETOR_APPNAME
        R.Timeout = 180000 ' 3 minute web-service Timeout
        R.ServicePoint.Expect100Continue = False
        R.Headers.Add(Net.HttpRequestHeader.AcceptEncoding, "gzip,deflate")
        ' With automatic decompression the handler sees plain bytes, even though the request
        ' advertises gzip and deflate.
        R.AutomaticDecompression = Net.DecompressionMethods.GZip Or Net.DecompressionMethods.Deflate
        Dim proxy = GetWebProxy()
        R.Proxy = proxy
        R.ServerCertificateValidationCallback = AddressOf CheckCertificate
        ' This changes the default for every WebRequest in the process, not only for this request.
        System.Net.WebRequest.DefaultWebProxy = proxy
        Using response As System.Net.HttpWebResponse = CType(R.GetResponse(), System.Net.HttpWebResponse)
            Return handler.Invoke(response.GetResponseStream())
        End Using
    End Function

    Public Function HttpPostFile(ByVal url As String, ByVal filename As String) As Boolean

        ' The length is read before the upload and sent as ContentLength, so the file must not
        ' change size between this point and the copy.
        Dim fileInfo As New System.IO.FileInfo(filename)
        Dim R As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)
        If R Is Nothing Then
            Log.Error("failed to construct web request")
            Return False
        End If

        Dim AuthHeader As String = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(String.Format("{0}:{1}", UserSettings.Username, UserSettings.Password)))
        R.Method = "POST"
        R.Headers.Add("Authorization", "basic " + AuthHeader)
        R.UserAgent = QUARETOR_APPNAME
        R.Timeout = 30000
        R.ContentLength = fileInfo.Length
        R.ContentType = "text/plain"
        ' With Expect100Continue off, the body follows the headers at once instead of waiting for
        ' a 100 Continue reply.
        R.ServicePoint.Expect100Continue = False
        R.AllowAutoRedirect = True
        R.Headers.Add(Net.HttpRequestHeader.AcceptEncoding, "gzip,deflate")
        R.AutomaticDecompression = Net.DecompressionMethods.GZip Or Net.DecompressionMethods.Deflate
        Dim proxy = GetWebProxy()
        R.Proxy = proxy
        R.ServerCertificateValidationCallback = AddressOf CheckCertificate
        System.Net.WebRequest.DefaultWebProxy = proxy
        Try
            Using fileStream As IO.FileStream = IO.File.OpenRead(filename)
                Common.CopyStream(fileStream, R.GetRequestStream())
                Using Resp As System.Net.HttpWebResponse = CType(R.GetResponse(), System.Net.HttpWebResponse)
                    ' The reply body overwrites ticket-response.dat in the application path, and
                    ' True is returned only after the whole body has been copied there.
                    Using FS As IO.FileStream = IO.File.Create(Common.GetAppPath("ticket-response.dat"))
                        Common.CopyStream(Resp.GetResponseStream(), FS)
                    End Using

                    Return True
                End Using
            End Using

        Catch ex As Exception
            ' Any failure in opening the file, uploading or receiving is logged and reported as
            ' False.
            Log.Exception(ex)
        End Try
        Return False
    End Function

    Public Function HttpPostString(ByVal url As String, ByVal contents As String, ByVal content_type As String) As Boolean

        Dim R As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)
        If R Is Nothing Then
            Log.Error("failed to construct web request")
            Return False
        End If

        Dim AuthHeader As String = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(String.Format("{0}:{1}", UserSettings.Username, UserSettings.Password)))
        ' ContentLength counts encoded bytes, not characters; for example, "é" is one character
        ' but two UTF-8 bytes.
        Dim bits = System.Text.Encoding.UTF8.GetBytes(contents)
        R.Method = "POST"
        R.Headers.Add("Authorization", "basic " + AuthHeader)
        R.UserAgent = QUARETOR_APPNAME
        R.Timeout = 30000
        R.ContentLength = bits.Length
        R.ContentType = content_type
        R.ServicePoint.Expect100Continue = False
        R.AllowAutoRedirect = True
        R.Headers.Add(Net.HttpRequestHeader.AcceptEncoding, "gzip,deflate")
        R.AutomaticDecompression = Net.DecompressionMethods.GZip Or Net.DecompressionMethods.Deflate
        Dim proxy = GetWebProxy()
        R.Proxy = proxy
        R.ServerCertificateValidationCallback = AddressOf CheckCertificate
        System.Net.WebRequest.DefaultWebProxy = proxy
        Try
            Using requestStream As IO.Stream = R.GetRequestStream()
                If requestStream.CanWrite Then requestStream.Write(bits, 0, bits.Length)
            End Using
            ' The reply body is discarded, so success only means that no exception was raised,
            ' which requires a success status.
            R.GetResponse().Close()
            Return True
        Catch ex As Exception
            Log.Exception(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes message Q and fills A from the reply. The result is True only when the reply is
    ''' binary, A answers Q and A carries no error.
    ''' </summary>
    Public Function HttpPost(ByVal url As String, ByVal Q As Message, ByVal A As Message) As Boolean
        Q.Dump(Log)

        Dim R As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)
        If R Is Nothing Then
            Log.Error("failed to construct web request")
            Return False
        End If

        Dim AuthHeader As String = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(String.Format("{0}:{1}", UserSettings.Username, UserSettings.Password)))
        R.Method = "POST"
        R.Headers.Add("Authorization", "basic " + AuthHeader)
        R.UserAgent = QUARETOR_APPNAME
        R.Timeout = 30000
        ' Q.Size() must equal the number of bytes that Q.Write produces, or sending the request
        ' fails.
        R.ContentLength = Q.Size()
        R.ContentType = "application/octet-stream"
        R.ServicePoint.Expect100Continue = False
        R.Headers.Add(Net.HttpRequestHeader.AcceptEncoding, "gzip,deflate")
        R.AutomaticDecompression = Net.DecompressionMethods.GZip Or Net.DecompressionMethods.Deflate
        Dim proxy = GetWebProxy()
        R.Proxy = proxy
        R.ServerCertificateValidationCallback = AddressOf CheckCertificate
        System.Net.WebRequest.DefaultWebProxy = proxy
        Q.Write(R.GetRequestStream())

        Using Resp As System.Net.HttpWebResponse = CType(R.GetResponse(), System.Net.HttpWebResponse)
            ' This is an exact comparison, so a binary type with added parameters falls through to
            ' the failure path. The text/plain branch matches by prefix, so a charset suffix is
            ' still logged.
            If Resp.ContentType = "application/octet-stream" Then
                A.Read(Resp.GetResponseStream())
                A.Dump(Log)
                Return A.IsResponseTo(Q) AndAlso Not A.ErrorExists

            ElseIf Resp.ContentType.StartsWith("text/plain") Then
                Dim reader As New IO.StreamReader(Resp.GetResponseStream())
                Log.Warn(reader.ReadToEnd())
            End If
        End Using

        ' Every failing path that returns normally sets A's wait to Common.ERROR_WAIT_MINUTES,
        ' including a binary reply that does not match Q.
        A.MessageWaitMinutes = Common.ERROR_WAIT_MINUTES
        Return False
    End Function

    ' With AcceptCertificates (Testing tab) any server certificate is accepted.
    Private Function CheckCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, errors As SslPolicyErrors) As Boolean
        ' The certificate is accepted when the testing setting is on, or when validation found no
        ' SSL policy errors.
        Return SpecialSettings.AcceptCertificates OrElse errors = SslPolicyErrors.None
    End Function

    Public Function GetWebProxy() As IWebProxy

        Dim proxy As IWebProxy = Nothing
        ' A Nothing proxy on HttpWebRequest means a direct connection. This is the result for any
        ' unknown proxy type, and also for manual mode when the host or the port is empty.
        Select Case UserSettings.ProxyType
            Case UserSettings.PROXY_TYPE_MANUAL
                If Not String.IsNullOrEmpty(UserSettings.ProxyHost) AndAlso Not String.IsNullOrEmpty(UserSettings.ProxyPort) Then
                    proxy = New WebProxy(UserSettings.ProxyHost, SafeToInteger(UserSettings.ProxyPort, 8080))
                    proxy.Credentials = New NetworkCredential(UserSettings.ProxyUser, UserSettings.ProxyPass, UserSettings.ProxyDomain)

                End If

            Case UserSettings.PROXY_TYPE_SYSTEM
                proxy = System.Net.WebRequest.GetSystemWebProxy()
                ' The system proxy is used together with the stored proxy user, password and
                ' domain.
                proxy.Credentials = New NetworkCredential(UserSettings.ProxyUser, UserSettings.ProxyPass, UserSettings.ProxyDomain)
            Case Else
                Return Nothing
        End Select

        Return proxy
    End Function

    Public Sub CheckWebProxy()
        'Log the current proxy setup
        Dim proxy As IWebProxy = GetWebProxy()

        If UserSettings.ProxyType = UserSettings.PROXY_TYPE_SYSTEM OrElse UserSettings.ProxyType = UserSettings.PROXY_TYPE_MANUAL Then
            If proxy IsNot Nothing Then
                Dim serviceUri As Uri = New Uri(GetIceLinkUrl())
                Dim proxyAddress As Uri = proxy.GetProxy(serviceUri)
                ' GetProxy returns the service URI itself when the request would bypass the proxy,
                ' so equal URIs fall through to the "none specified" message.
                If (Not serviceUri.Equals(proxyAddress)) Then
                    Log.Info("Using a {0} proxy at {1}", UserSettings.ProxyType, proxyAddress.ToString())
                    Return
                End If
            End If
            Log.Info("Using a {0} proxy, but none specified", UserSettings.ProxyType)
        Else
            Log.Info("Not using a proxy")
        End If
    End Sub

    Public ReadOnly Property ProxyCredentialCache() As CredentialCache
        Get
            Return _credential_cache
        End Get
    End Property

End Module
