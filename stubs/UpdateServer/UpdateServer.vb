' Stand-in for the update cloud (the /updater web API and its /files folder), not the real server.
' An HttpListener server on 127.0.0.1 that keeps the users, sessions, files, globals, services and
' configs it is given in memory (file contents in a folder on disk) and answers from them, for the
' routes that CommonAPI's CloudManager, CloudServiceManager.WebStorage and FTPManager call; and
' the control panel's cloud routes (/api/welrovo/...): the SDC statuses it is sent, the commands it
' is given for a control panel with the statuses and results reported back, and each release's
' version notes (versioninfo.txt beside its files). Users come only from AddUser or from Main's
' arguments, commands from AddCommand or --commands. It serves no licences (/api/welrovo/licence).
' Started at a host's root it answers the same routes under /updater/ too, as the control panel
' calls most of them there and commands/update at the root. One route is one Case in Handle.
Imports System.Globalization
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json

Public Class Server
    Private ReadOnly listener As New HttpListener
    Private ReadOnly gate As New Object
    Private ReadOnly users As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly sessions As New Dictionary(Of String, String)
    Private nextId As Integer = 1

    ''' <summary>Base address without the trailing slash, as UpdaterGlobals.URL_WEB takes it.</summary>
    Public ReadOnly Property Url As String
    ''' <summary>Folder served under /files/ (the FTP root when both run together).</summary>
    Public Property FilesRoot As String = Path.Combine(Path.GetTempPath(), "updateserver-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Property Files As New List(Of JObject)
    Public ReadOnly Property Globals As New List(Of JObject)
    Public ReadOnly Property Services As New List(Of JObject)
    Public ReadOnly Property Configs As New List(Of JObject)
    Public ReadOnly Property QrCodes As New List(Of JObject)
    Public ReadOnly Property Backups As New List(Of JObject)
    ''' <summary>SDC statuses the control panels sent (/api/welrovo/status), each with its id and when it came.</summary>
    Public ReadOnly Property Statuses As New List(Of JObject)
    ''' <summary>Commands for the control panels: id, uid, clientId, type, title, content, status (0 new) and result.</summary>
    Public ReadOnly Property Commands As New List(Of JObject)

    ''' <summary>prefix like http://127.0.0.1:5080/ ; without one, a free port on 127.0.0.1.</summary>
    Public Sub New(Optional prefix As String = Nothing)
        If String.IsNullOrEmpty(prefix) Then
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            prefix = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
            probe.Stop()
        End If
        If Not prefix.EndsWith("/") Then prefix &= "/"
        listener.Prefixes.Add(prefix)
        Url = prefix.TrimEnd("/"c)
    End Sub

    Public Sub AddUser(name As String, password As String)
        SyncLock gate
            users(name) = password
        End SyncLock
    End Sub

    ''' <summary>Puts a file under FilesRoot and lists it for its client, as an upload would.</summary>
    Public Function AddFile(client As String, project As String, version As String, name As String, fileName As String, data As Byte()) As JObject
        Dim rel = "/" & client & "/" & project & "/" & version & "/" & fileName
        Dim target = Path.Combine(FilesRoot, client, project, version, fileName)
        Directory.CreateDirectory(Path.GetDirectoryName(target))
        File.WriteAllBytes(target, data)
        SyncLock gate
            Return AddFileRecord(New JObject From {{"Data", rel}, {"ProjectName", project}, {"ClientCode", client}, {"Version", version}, {"Name", name}})
        End SyncLock
    End Function

    ''' <summary>A command for the control panel of its uid and clientId, new (status 0), with every field the control panel reads.</summary>
    Public Function AddCommand(cmd As JObject) As JObject
        SyncLock gate
            cmd("id") = NewId()
            cmd("status") = 0
            For Each field In {"type", "title", "content", "result"}
                If cmd(field) Is Nothing Then cmd(field) = ""
            Next
            Commands.Add(cmd)
            Return cmd
        End SyncLock
    End Function

    ''' <summary>The notes of a release: versioninfo.txt in its folder under FilesRoot.</summary>
    Public Sub AddVersionNotes(client As String, project As String, version As String, notes As String)
        Directory.CreateDirectory(Path.Combine(FilesRoot, client, project, version))
        File.WriteAllText(Path.Combine(FilesRoot, client, project, version, "versioninfo.txt"), notes)
    End Sub

    Public Sub Start()
        Directory.CreateDirectory(FilesRoot)
        listener.Start()
        Dim loopThread As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        loopThread.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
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
                Answer(ctx, 500, ex.Message)
            End Try
        Loop
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req = ctx.Request
        Dim route = req.Url.AbsolutePath.Substring(New Uri(Url & "/").AbsolutePath.Length - 1)
        If route.ToLowerInvariant().StartsWith("/updater/") Then route = route.Substring(8)
        Dim p = route.ToLowerInvariant()
        Dim q = req.QueryString
        Dim body = New StreamReader(req.InputStream, Encoding.UTF8).ReadToEnd()
        ' ZaldeVio's post-scripts send no session: /api/qr/generate and /api/invoices/backup are open;
        ' nor do the control panel's status and command calls, nor (before a sign-in) its versioninfo.
        Dim open = p = "/api/login" OrElse p = "/api/loginex" OrElse p.StartsWith("/files/") OrElse p = "/api/qr/generate" OrElse p = "/api/invoices/backup" OrElse
                   p = "/api/welrovo/status" OrElse p.StartsWith("/api/welrovo/controlpanel/commands") OrElse p = "/api/file/versioninfo"
        If Not open AndAlso SessionUser(req) Is Nothing Then
            Answer(ctx, 401, "Unauthorized")
            Return
        End If
        Select Case True
            Case p = "/api/login"
                ' Basic base64("user;password")
                Dim auth = If(req.Headers("Authorization"), "")
                Dim pair = If(auth.StartsWith("Basic "), Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6))), "")
                Login(ctx, pair.Split(";"c)(0), If(pair.Contains(";"), pair.Substring(pair.IndexOf(";"c) + 1), Nothing))
            Case p = "/api/loginex"
                Dim form = HttpUtility.ParseQueryString(body)
                Login(ctx, form("username"), form("password"))
            Case p = "/api/logout"
                For Each t In SessionTokens(req)
                    sessions.Remove(t)
                Next
                Answer(ctx, 200, """Logged out""")
            Case p = "/api/file" AndAlso req.HttpMethod = "GET"
                Dim found = Files.Where(Function(f) Same(f("ClientCode"), q("clientID")) AndAlso CInt(f("status")) = 0 AndAlso
                                           Same(f("Project"), q("project"), True) AndAlso Same(f("Name"), q("name"), True) AndAlso Same(f("uid"), q("uid"), True))
                AnswerJson(ctx, found.ToList())
            Case p = "/api/file/versioninfo"
                Dim notes = Path.Combine(FilesRoot, If(q("clientId"), ""), If(q("project"), ""), If(q("version"), ""), "versioninfo.txt")
                If File.Exists(notes) Then Send(ctx, 200, File.ReadAllBytes(notes), "text/plain") Else Answer(ctx, 404, "No version notes")
            Case p = "/api/file/update"
                ' marks the file for delete: it is no longer listed
                Dim marked = Files.FirstOrDefault(Function(f) CInt(f("id")) = CInt(JObject.Parse(body)("id")))
                If marked IsNot Nothing Then marked("status") = 1
                AnswerJson(ctx, marked)
            Case p.StartsWith("/api/file/") AndAlso req.HttpMethod = "POST"
                AnswerJson(ctx, AddFileRecord(JObject.Parse(body)))
            Case p = "/api/globals/update", p.StartsWith("/api/globals2/project/")
                Dim g = JObject.Parse(body)
                If p.StartsWith("/api/globals2/") Then g("Project") = route.Split("/"c).Last()
                Globals.RemoveAll(Function(x) Same(x("ClientCode"), g("ClientCode")) AndAlso Same(x("Project"), g("Project")))
                Globals.Add(g)
                AnswerJson(ctx, g)
            Case p = "/api/globals/delete"
                Dim g = JObject.Parse(body)
                Dim n = Globals.RemoveAll(Function(x) Same(x("ClientCode"), g("ClientCode")) AndAlso Same(x("Project"), If(q("project"), "")))
                AnswerJson(ctx, n)
            Case p = "/api/globals", p.StartsWith("/api/globals/")
                ' /api/globals?id=client or /api/globals/{client}/{project}
                Dim parts = route.Split("/"c)
                Dim client = If(parts.Length > 3, parts(3), q("id"))
                Dim project = If(parts.Length > 4, parts(4), "")
                Dim g = Globals.FirstOrDefault(Function(x) Same(x("ClientCode"), client) AndAlso Same(x("Project"), project))
                If g Is Nothing Then Answer(ctx, 404, "No globals") Else AnswerJson(ctx, g)
            Case p = "/api/services/update"
                Dim s = JObject.Parse(body)
                Services.RemoveAll(Function(x) SameService(x, s("Project"), s("Client"), s("Name"), s("computerID")))
                s("ID") = NewId()
                s("Modified") = Date.Now
                Services.Add(s)
                AnswerJson(ctx, s)
            Case p = "/api/services/get"
                Dim form = HttpUtility.ParseQueryString(body)
                AnswerJson(ctx, Services.Where(Function(x) SameService(x, form("project"), form("clientid"), form("name"), form("computerID"), True)).ToList())
            Case p = "/api/services/delete"
                Dim form = HttpUtility.ParseQueryString(body)
                AnswerJson(ctx, Services.RemoveAll(Function(x) SameService(x, form("project"), form("clientid"), form("name"), form("computerID"))))
            Case p = "/api/config/update", p = "/api/config/update/multi"
                Dim list = If(p.EndsWith("/multi"), JArray.Parse(body).Cast(Of JObject)().ToList(), New List(Of JObject) From {JObject.Parse(body)})
                For Each c In list
                    Configs.RemoveAll(Function(x) {"Project", "Client", "Name", "Section", "Key", "computerID"}.All(Function(k) Same(x(k), c(k))))
                    c("ID") = NewId()
                    c("Modified") = Date.Now
                    Configs.Add(c)
                Next
                AnswerJson(ctx, list.Count)
            Case p = "/api/qr/generate", p = "/api/invoices/backup"
                ' a QrCodeRequest (FiscalId, UID, VerificationUrl), or an invoice with its audit package
                Dim posted = JObject.Parse(body)
                posted("id") = NewId()
                If p = "/api/qr/generate" Then QrCodes.Add(posted) Else Backups.Add(posted)
                AnswerJson(ctx, posted)
            Case p = "/api/welrovo/status" AndAlso req.HttpMethod = "POST"
                Dim s = JObject.Parse(body)
                s("id") = NewId()
                s("received") = Date.Now
                Statuses.Add(s)
                AnswerJson(ctx, New JObject From {{"id", s("id")}, {"uid", s("uid")}, {"status", s("status")}})
            Case p = "/api/welrovo/controlpanel/commands"
                AnswerJson(ctx, Commands.Where(Function(c) Same(c("uid"), q("uid")) AndAlso Same(c("clientId"), q("clientId")) AndAlso Same(c("status"), q("status"), True)).ToList())
            Case p = "/api/welrovo/controlpanel/commands/update"
                ' the new status in the query, no body
                Dim found = Commands.Where(Function(c) Same(c("id"), q("id")) AndAlso Same(c("uid"), q("uid")) AndAlso Same(c("clientId"), q("clientId"))).ToList()
                found.ForEach(Sub(c) c("status") = CInt(q("status")))
                AnswerJson(ctx, found)
            Case p = "/api/welrovo/controlpanel/commands/result"
                ' the commands as the control panel holds them, each with its new status and its result
                Dim updated As New List(Of JObject)
                For Each posted In JArray.Parse(body)
                    Dim c = Commands.FirstOrDefault(Function(x) Same(x("id"), posted("id")))
                    If c Is Nothing Then Continue For
                    c("status") = posted("status")
                    c("result") = posted("result")
                    updated.Add(c)
                Next
                AnswerJson(ctx, updated)
            Case p.StartsWith("/files/")
                Dim target = Path.GetFullPath(Path.Combine(FilesRoot, Uri.UnescapeDataString(route.Substring(7))))
                If Not target.StartsWith(Path.GetFullPath(FilesRoot)) OrElse Not File.Exists(target) Then
                    Answer(ctx, 404, "Not found")
                Else
                    Send(ctx, 200, File.ReadAllBytes(target), "application/octet-stream")
                End If
            Case Else
                Answer(ctx, 404, "No route " & route)
        End Select
    End Sub

    Private Sub Login(ctx As HttpListenerContext, user As String, password As String)
        Dim known As String = Nothing
        If user Is Nothing OrElse Not users.TryGetValue(user, known) OrElse known <> password Then
            Answer(ctx, 401, "Wrong user name or password")
            Return
        End If
        ' The token carries the user and its expiry, as CloudManager.ValidateToken reads it.
        Dim expires = Date.Now.AddHours(1).ToString("MM\/d\/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
        Dim token = Convert.ToBase64String(Encoding.UTF8.GetBytes("UserName:" & user & ",Expires:" & expires & "," & Guid.NewGuid().ToString("N")))
        sessions(token) = user
        ctx.Response.Headers.Add("Set-Cookie", "SessionCode=" & HttpUtility.UrlEncode(token) & "; path=/")
        Answer(ctx, 200, """Logged in""")
    End Sub

    Private Function AddFileRecord(posted As JObject) As JObject
        Dim rel = CStr(posted("Data"))
        ' As CloudManager downloads it: a name under /files/ as it is, any other under /files.
        Dim onDisk = Path.Combine(FilesRoot, If(rel.StartsWith("/files/"), rel.Substring(7), rel.TrimStart("/"c)))
        Dim f As New JObject From {
            {"id", NewId()}, {"Name", posted("Name")}, {"FileName", rel}, {"Project", posted("ProjectName")},
            {"ClientCode", posted("ClientCode")}, {"Version", posted("Version")}, {"uid", posted("uid")}, {"platform", posted("platform")},
            {"Length", If(File.Exists(onDisk), New FileInfo(onDisk).Length, 0)}, {"time", Date.Now}, {"userID", 0}, {"status", 0}}
        Files.Add(f)
        Return f
    End Function

    Private Function NewId() As Integer
        nextId += 1
        Return nextId - 1
    End Function

    Private Function SessionTokens(req As HttpListenerRequest) As List(Of String)
        Dim found As New List(Of String)
        For Each header In If(req.Headers.GetValues("Cookie"), New String() {})
            For Each part In header.Split(";"c, ","c)
                Dim kv = part.Trim()
                If kv.StartsWith("SessionCode=") Then
                    Dim v = kv.Substring(12)
                    found.Add(v)
                    found.Add(HttpUtility.UrlDecode(v))
                End If
            Next
        Next
        Return found.Where(Function(t) sessions.ContainsKey(t)).ToList()
    End Function

    Private Function SessionUser(req As HttpListenerRequest) As String
        Dim t = SessionTokens(req).FirstOrDefault()
        Return If(t Is Nothing, Nothing, sessions(t))
    End Function

    ''' <summary>Equal as text, ignoring case; with anyWhenEmpty, an empty wanted value matches all.</summary>
    Private Shared Function Same(have As Object, wanted As Object, Optional anyWhenEmpty As Boolean = False) As Boolean
        Dim w = If(wanted Is Nothing, "", wanted.ToString())
        If anyWhenEmpty AndAlso w = "" Then Return True
        Return String.Equals(If(have Is Nothing, "", have.ToString()), w, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function SameService(x As JObject, project As Object, client As Object, name As Object, computerID As Object, Optional anyWhenEmpty As Boolean = False) As Boolean
        Return Same(x("Project"), project) AndAlso Same(x("Client"), client) AndAlso Same(x("Name"), name, anyWhenEmpty) AndAlso Same(x("computerID"), computerID, anyWhenEmpty)
    End Function

    Private Shared Sub AnswerJson(ctx As HttpListenerContext, value As Object)
        Send(ctx, 200, Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(value)), "application/json")
    End Sub

    Private Shared Sub Answer(ctx As HttpListenerContext, status As Integer, text As String)
        Send(ctx, status, Encoding.UTF8.GetBytes(text), "text/plain")
    End Sub

    Private Shared Sub Send(ctx As HttpListenerContext, status As Integer, data As Byte(), contentType As String)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = contentType
        ctx.Response.ContentLength64 = data.Length
        ctx.Response.OutputStream.Write(data, 0, data.Length)
        ctx.Response.Close()
    End Sub
End Class

Module Program
    ''' <summary>UpdateServer.exe &lt;prefix&gt; [user:password]... [--files &lt;folder&gt;] [--commands &lt;file of a JSON array&gt;]</summary>
    Sub Main(args As String())
        Dim srv As New Server(If(args.Length > 0, args(0), "http://127.0.0.1:5080/"))
        For i = 1 To args.Length - 1
            If args(i) = "--files" AndAlso i + 1 < args.Length Then
                srv.FilesRoot = args(i + 1)
                i += 1
            ElseIf args(i) = "--commands" AndAlso i + 1 < args.Length Then
                For Each cmd As JObject In JArray.Parse(File.ReadAllText(args(i + 1)))
                    srv.AddCommand(cmd)
                Next
                i += 1
            ElseIf args(i).Contains(":") Then
                srv.AddUser(args(i).Split(":"c)(0), args(i).Substring(args(i).IndexOf(":"c) + 1))
            End If
        Next
        srv.Start()
        Console.WriteLine("Update server stand-in on " & srv.Url & "/ serving files from " & srv.FilesRoot & ". Press Enter to stop.")
        ' Without a console (started in the background) it runs until it is killed.
        If Console.ReadLine() Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite)
        srv.Stop()
    End Sub
End Module
