' Stand-in for the tax authority's token API, not the real server. An HttpListener HTTPS server
' (Mono's TLS) on https://localhost:<port>/ with a certificate of its own, which it adds to Mono's
' trusted roots for the current user while it runs, and which asks every client for its
' certificate. GET /api/token?uid= issues a token and its expiry to a client whose certificate it
' knows for that UID and keeps them in Issued; every other request is refused. Known certificates
' come only from AddCertificate or from Main's arguments.
Imports System.Text
Imports Mono.Security.Interface
Imports Mono.Security.X509.Extensions
Imports Newtonsoft.Json.Linq

Public Class Server
    Private ReadOnly listener As HttpListener
    Private ReadOnly gate As New Object
    ' Client certificate thumbprint -> the UID it was issued for.
    Private ReadOnly known As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Base address without the trailing slash.</summary>
    Public ReadOnly Property Url As String
    ''' <summary>The server's own certificate, for localhost.</summary>
    Public ReadOnly Property Certificate As X509Certificate2 = CreateCertificate("Tax authority stand-in " & Guid.NewGuid().ToString("N"))
    Public Property Lifetime As TimeSpan = TimeSpan.FromHours(8)
    ''' <summary>What was issued: {"uid", "certificate", "token", "expiresAt"}.</summary>
    Public ReadOnly Property Issued As New List(Of JObject)

    ''' <summary>prefix like https://localhost:8443/ ; without one, a free port on localhost.</summary>
    Public Sub New(Optional prefix As String = Nothing)
        If String.IsNullOrEmpty(prefix) Then
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            prefix = "https://localhost:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
            probe.Stop()
        End If
        If Not prefix.EndsWith("/") Then prefix &= "/"
        listener = MonoTlsProviderFactory.CreateHttpListener(Certificate, Nothing, Nothing)
        listener.Prefixes.Add(prefix)
        Url = prefix.TrimEnd("/"c)
    End Sub

    Public Sub AddCertificate(clientCertificate As X509Certificate, uid As String)
        SyncLock gate
            known(clientCertificate.GetCertHashString()) = uid
        End SyncLock
    End Sub

    Public Sub Start()
        Mono.Security.X509.X509StoreManager.NewCurrentUser.TrustedRoot.Import(New Mono.Security.X509.X509Certificate(Certificate.RawData))
        listener.Start()
        Dim loopThread As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        loopThread.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
        Mono.Security.X509.X509StoreManager.NewCurrentUser.TrustedRoot.Remove(New Mono.Security.X509.X509Certificate(Certificate.RawData))
    End Sub

    Private Sub Serve()
        Do While listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Try
                SyncLock gate
                    Handle(ctx)
                End SyncLock
            Catch ex As Exception
                Console.Error.WriteLine(ex)
                Answer(ctx, 500, New JObject From {{"message", ex.Message}})
            End Try
        Loop
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim client As X509Certificate = Nothing
        If ctx.Request.IsSecureConnection Then client = MonoTlsProviderFactory.GetMonoSslStream(ctx).RemoteCertificate
        Dim uid = ctx.Request.QueryString("uid")
        Dim knownUid As String = Nothing
        If ctx.Request.HttpMethod <> "GET" OrElse ctx.Request.Url.AbsolutePath <> "/api/token" Then
            Answer(ctx, 404, New JObject From {{"message", "Not found"}})
        ElseIf client Is Nothing Then
            Answer(ctx, 401, New JObject From {{"message", "A client certificate is required"}})
        ElseIf Not known.TryGetValue(client.GetCertHashString(), knownUid) OrElse knownUid <> uid Then
            Answer(ctx, 403, New JObject From {{"message", "The certificate was not issued for UID " & uid}})
        Else
            Dim reply As New JObject From {{"token", Guid.NewGuid().ToString("N")}, {"expiresAt", Date.Now.Add(Lifetime)}}
            Issued.Add(New JObject From {{"uid", uid}, {"certificate", client.GetCertHashString()}, {"token", reply("token")}, {"expiresAt", reply("expiresAt")}})
            Answer(ctx, 200, reply)
        End If
    End Sub

    Private Shared Sub Answer(ctx As HttpListenerContext, status As Integer, body As JObject)
        Dim data = Encoding.UTF8.GetBytes(body.ToString())
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json"
        ctx.Response.ContentLength64 = data.Length
        ctx.Response.OutputStream.Write(data, 0, data.Length)
        ctx.Response.Close()
    End Sub

    ''' <summary>
    ''' A self-signed certificate named name (also good for the host localhost) with its private
    ''' key (1024 bits, quick to make), valid from yesterday for a year.
    ''' </summary>
    Public Shared Function CreateCertificate(name As String) As X509Certificate2
        Dim key As New RSACryptoServiceProvider(1024)
        Dim builder As New Mono.Security.X509.X509CertificateBuilder(3) With {
            .SerialNumber = Guid.NewGuid().ToByteArray(),
            .IssuerName = "CN=" & name,
            .SubjectName = "CN=" & name,
            .NotBefore = Date.UtcNow.AddDays(-1),
            .NotAfter = Date.UtcNow.AddYears(1),
            .SubjectPublicKey = key,
            .Hash = "SHA256"
        }
        builder.Extensions.Add(New SubjectAltNameExtension(Nothing, {"localhost"}, Nothing, Nothing))
        Dim pfx As New Mono.Security.X509.PKCS12() With {.Password = name}
        pfx.AddCertificate(New Mono.Security.X509.X509Certificate(builder.Sign(key)))
        pfx.AddPkcs8ShroudedKeyBag(key)
        Dim made As New X509Certificate2(pfx.GetBytes(), name, X509KeyStorageFlags.Exportable)
        ' Mono.Security writes a key number that begins with a zero byte as it is, which Mono's TLS
        ' (BoringSSL) refuses: that certificate comes without its key (about 1 in 100), so another is made.
        Return If(made.HasPrivateKey, made, CreateCertificate(name))
    End Function
End Class

Module Program
    ''' <summary>TaxAuthorityServer.exe &lt;prefix&gt; [&lt;certificate name&gt; &lt;UID&gt;]...</summary>
    ''' <remarks>Each named certificate is taken from the current user's personal store.</remarks>
    Sub Main(args As String())
        Dim srv As New Server(If(args.Length > 0, args(0), "https://localhost:8443/"))
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)
        For i = 1 To args.Length - 2 Step 2
            Dim name = args(i)
            Dim found = store.Certificates.Cast(Of X509Certificate2)().FirstOrDefault(Function(c) c.GetNameInfo(X509NameType.SimpleName, False) = name)
            If found Is Nothing Then
                Console.Error.WriteLine("No certificate named " & name & " in the current user's store.")
            Else
                srv.AddCertificate(found, args(i + 1))
            End If
        Next
        store.Close()
        srv.Start()
        Console.WriteLine("Tax authority stand-in on " & srv.Url & "/ (GET /api/token?uid=). Press Enter to stop.")
        ' Without a console (started in the background) it runs until it is killed.
        If Console.ReadLine() Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite)
        srv.Stop()
    End Sub
End Module
