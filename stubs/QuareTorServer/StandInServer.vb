' Stand-in for the QuareTor server, which can't be had here: a small HTTP/1.1 server on 127.0.0.1.
' It answers plain requests and proxy-form ones (an absolute URI in the request line, or CONNECT for
' https, whose tunnel it ends itself with a certificate it makes), so the program reaches it
' through its own proxy setting. TLS sent straight to its port is answered too. Replies are
' computed from the text files in its data folder (Handlers.vb), read on each request.
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

Partial Public Class StandInServer

    Public Class Request
        Public Method, Target, Path As String
        Public Query As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Body As Byte()
        ''' <summary>True when the request came in proxy form, so the proxy login applies.</summary>
        Public ViaProxy As Boolean
        Public Secure As Boolean
    End Class

    Public Class Response
        Public Status As Integer
        Public Reason As String
        Public ContentType As String
        Public Body As Byte()
        Public Headers As New Dictionary(Of String, String)
    End Class

    Private ReadOnly _data As String
    Private _port As Integer
    Private _listener As TcpListener
    Private _certificate As X509Certificate2
    Private ReadOnly _lock As New Object()

    ''' <summary>Port 0 takes a free port; Port tells which after Start.</summary>
    Public Sub New(dataFolder As String, port As Integer)
        _data = dataFolder
        _port = port
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return _port
        End Get
    End Property

    ''' <summary>Seeds an empty data folder from the sample beside the program, then listens.</summary>
    Public Sub Start()
        Dim sample As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(GetType(StandInServer).Assembly.Location), "sample")
        Directory.CreateDirectory(System.IO.Path.Combine(_data, "received"))
        If Not File.Exists(DataFile("users.txt")) Then
            For Each f As String In Directory.GetFiles(sample)
                File.Copy(f, DataFile(System.IO.Path.GetFileName(f)))
            Next
        End If
        _listener = New TcpListener(IPAddress.Loopback, _port)
        _listener.Start()
        _port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf AcceptLoop)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Stop()
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim client As TcpClient = _listener.AcceptTcpClient()
                ThreadPool.QueueUserWorkItem(Sub(o) Serve(client))
            Loop
        Catch ex As Exception
            ' the listener was stopped
        End Try
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                client.ReceiveTimeout = 60000
                Dim s As Stream = client.GetStream()
                Dim first(0) As Byte
                ' a TLS handshake straight to this port (Use HTTPS with Override Server)
                If client.Client.Receive(first, 1, SocketFlags.Peek) = 1 AndAlso first(0) = &H16 Then s = Secure(s)
                Dim req As Request = ReadRequest(s)
                If req Is Nothing Then Return
                If req.Method = "CONNECT" Then
                    Dim denied As Response = CheckProxyLogin(req)
                    If denied IsNot Nothing Then
                        Log(String.Format("CONNECT {0} -> {1}", req.Target, denied.Status))
                        WriteResponse(s, denied)
                        Return
                    End If
                    Dim ok As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    s.Write(ok, 0, ok.Length)
                    s = Secure(s)
                    req = ReadRequest(s)
                    If req Is Nothing Then Return
                End If
                req.Secure = TypeOf s Is SslStream
                WriteResponse(s, Handle(req))
            End Using
        Catch ex As Exception
            Log("connection failed: " & ex.Message)
        End Try
    End Sub

    Private Function Handle(req As Request) As Response
        Dim res As Response = Nothing
        Try
            If req.ViaProxy Then res = CheckProxyLogin(req)
            If res Is Nothing Then
                Select Case req.Path.ToLowerInvariant()
                    Case "/cgi-bin/epg/webpimpdevices.cgi" : res = GetDevices(req)
                    Case "/pimp_server" : res = PimpServer(req)
                    Case "/cgi-bin/epg3/iceguide.cgi" : res = GetGuide(req)
                    Case "/cgi-bin/downloads.cgi" : res = Downloads(req)
                    Case "/cgi-bin/epg2/webticket.cgi" : res = WebTicket(req)
                    Case "/cgi-bin/epg3/webdvb.cgi" : res = ScannedChannels(req)
                    Case Else : res = Text(404, "Not Found", "no such page: " & req.Path)
                End Select
            End If
        Catch ex As Exception
            res = Text(500, "Internal Server Error", ex.Message)
        End Try
        Log(String.Format("{0} {1}{2} -> {3}", req.Method, If(req.Secure, "(TLS) ", ""), req.Target, res.Status))
        Return res
    End Function

    Private Shared Function ReadRequest(s As Stream) As Request
        Dim head As New StringBuilder()
        Do
            Dim b As Integer = s.ReadByte()
            If b < 0 Then Return Nothing
            head.Append(ChrW(b))
        Loop Until head.Length >= 4 AndAlso head.ToString(head.Length - 4, 4) = vbCrLf & vbCrLf
        Dim lines As String() = head.ToString().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim parts As String() = lines(0).Split(" "c)
        Dim req As New Request With {.Method = parts(0).ToUpperInvariant(), .Target = parts(1)}
        For Each line As String In lines.Skip(1)
            Dim colon As Integer = line.IndexOf(":"c)
            If colon > 0 Then req.Headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
        Next
        Dim length As Integer = 0
        If req.Headers.ContainsKey("Content-Length") Then length = CInt(req.Headers("Content-Length"))
        req.Body = New Byte(length - 1) {}
        Dim got As Integer = 0
        While got < length
            Dim n As Integer = s.Read(req.Body, got, length - got)
            If n <= 0 Then Return Nothing
            got += n
        End While

        Dim pathAndQuery As String = req.Target
        If req.Target.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse req.Target.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
            Dim uri As New Uri(req.Target)
            req.ViaProxy = True
            pathAndQuery = uri.PathAndQuery
        End If
        Dim q As Integer = pathAndQuery.IndexOf("?"c)
        req.Path = If(q < 0, pathAndQuery, pathAndQuery.Substring(0, q))
        If q >= 0 Then
            For Each pair As String In pathAndQuery.Substring(q + 1).Split("&"c)
                Dim eq As Integer = pair.IndexOf("="c)
                If eq > 0 Then req.Query(pair.Substring(0, eq)) = Uri.UnescapeDataString(pair.Substring(eq + 1))
            Next
        End If
        Return req
    End Function

    Private Shared Sub WriteResponse(s As Stream, res As Response)
        Dim head As New StringBuilder()
        head.AppendFormat("HTTP/1.1 {0} {1}{2}", res.Status, res.Reason, vbCrLf)
        head.AppendFormat("Content-Type: {0}{1}Content-Length: {2}{1}Connection: close{1}", res.ContentType, vbCrLf, res.Body.Length)
        For Each h As KeyValuePair(Of String, String) In res.Headers
            head.AppendFormat("{0}: {1}{2}", h.Key, h.Value, vbCrLf)
        Next
        head.Append(vbCrLf)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(head.ToString())
        s.Write(bytes, 0, bytes.Length)
        s.Write(res.Body, 0, res.Body.Length)
        s.Flush()
    End Sub

    Private Shared Function Text(status As Integer, reason As String, body As String) As Response
        Return New Response With {.Status = status, .Reason = reason, .ContentType = "text/plain", .Body = Encoding.UTF8.GetBytes(body)}
    End Function

    ''' <summary>The "user:password" of a Basic Authorization or Proxy-Authorization header.</summary>
    Private Shared Function BasicLogin(req As Request, header As String) As String
        Dim value As String = Nothing
        If Not req.Headers.TryGetValue(header, value) OrElse Not value.StartsWith("basic ", StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return Encoding.ASCII.GetString(Convert.FromBase64String(value.Substring(6).Trim()))
    End Function

    Private Function Secure(s As Stream) As Stream
        Dim ssl As New SslStream(s, False)
        ssl.AuthenticateAsServer(Certificate())
        Return ssl
    End Function

    ''' <summary>A self-signed certificate, made once with Mono's certificate builder.</summary>
    Private Function Certificate() As X509Certificate2
        SyncLock _lock
            If _certificate Is Nothing Then
                Dim key As New RSACryptoServiceProvider(2048)
                Dim builder As New Mono.Security.X509.X509CertificateBuilder(3)
                Dim serial As Byte() = Guid.NewGuid().ToByteArray()
                serial(0) = CByte(serial(0) And &H7F)
                builder.SerialNumber = serial
                builder.IssuerName = "CN=QuareTor server stand-in"
                builder.SubjectName = builder.IssuerName
                builder.SubjectPublicKey = key
                builder.NotBefore = DateTime.UtcNow.AddDays(-1)
                builder.NotAfter = DateTime.UtcNow.AddYears(1)
                builder.Hash = "SHA256"
                Dim pkcs12 As New Mono.Security.X509.PKCS12()
                pkcs12.Password = "stand-in"
                pkcs12.AddCertificate(New Mono.Security.X509.X509Certificate(builder.Sign(key)))
                pkcs12.AddPkcs8ShroudedKeyBag(key)
                _certificate = New X509Certificate2(pkcs12.GetBytes(), "stand-in")
            End If
            Return _certificate
        End SyncLock
    End Function

    Private Function DataFile(name As String) As String
        Return System.IO.Path.Combine(_data, name)
    End Function

    ''' <summary>Each request's outcome, on the console and in server.log in the data folder.</summary>
    Private Sub Log(line As String)
        line = String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}", DateTime.Now, line)
        SyncLock _lock
            Console.WriteLine(line)
            File.AppendAllText(DataFile("server.log"), line & Environment.NewLine)
        End SyncLock
    End Sub

End Class
