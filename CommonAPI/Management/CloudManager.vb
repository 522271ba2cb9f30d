Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports Newtonsoft.Json

Namespace Management
Public Class CloudManager
    Private ClientHandler As HttpClientHandler

    ''' <summary>
    ''' Shared by every CloudManager instance. It holds the credentials and token from the last
    ''' successful login or from LoadAuthorization, and AuthorizeCached uses them to log in again
    ''' without the caller passing credentials.
    ''' </summary>
    Private Shared Property AuthorizationHeader As RclAuthorization = New RclAuthorization
    ''' <summary>
    ''' Shared session token. It is taken URL-decoded from the first Set-Cookie header of a login
    ''' response. Every request method turns it back into a URL-encoded SessionCode cookie. It is
    ''' empty while AuthorizeEx is in flight and after Logout.
    ''' </summary>
    Public Shared Property Token As String = ""

    ''' <summary>
    ''' Each instance has its own client on top of ClientHandler, so cookies and default headers set
    ''' on one manager don't reach other instances.
    ''' </summary>
    Public Property Client As HttpClient

    ''' <summary>
    ''' This and the other events are raised inside ContinueWith callbacks, usually on a thread-pool
    ''' thread, so UI subscribers must marshal back to their own thread.
    ''' </summary>
    Public Event OnAuthorizeComplete(ByVal token As String, ByVal status As CloudTransactionStatus)
    Public Event OnCheckUpdateComplete(ByVal status As CloudTransactionStatus, ByVal e As List(Of CloudFile))
    Public Event OnError(ByVal err As String, ByVal source As String)
    ''' <summary>
    ''' Values are chosen to match HTTP codes, but they are assigned by this code from the outcome
    ''' of each call. They are not copied from the response status.
    ''' </summary>
    Public Enum CloudTransactionStatus
        OK = 200
        NoData = 204
        Failed = 500
    End Enum
    ''' <summary>
    ''' Only fills the shared credentials; no request is made. AuthorizeCached later reads these
    ''' values when the token has expired. Token is not touched.
    ''' </summary>
    Public Sub SetAuthorizationHeader(UserName As String, Password As String, Client As String)
        AuthorizationHeader.UserName = UserName
        AuthorizationHeader.Password = Password
        AuthorizationHeader.Client = Client
    End Sub
    Class RclAuthorization
        Public Property Token As String = ""
        Public Property UserName As String = ""
        Public Property Password As String = ""
        Public Property Client As String
    End Class

    ''' <summary>
    ''' Builds the client on a handler the class keeps, so cookies later added to
    ''' ClientHandler.CookieContainer are sent with Client's requests.
    ''' </summary>
    Sub New()
        ClientHandler = New HttpClientHandler
        Client = New HttpClient(ClientHandler)

    End Sub
    ''' <summary>
    ''' Checks the shared Token by decoding it from Base64 to UTF-8 and reading the expiry that
    ''' follows "Expires:" in the second comma-separated part. It returns True only if that time is
    ''' still in the future. For example, an expiry 30 minutes from now gives TotalMinutes = 30 &gt;
    ''' 0, so True.
    ''' </summary>
    Public Shared Function ValidateToken() As Boolean
        Dim content = Text.Encoding.UTF8.GetString(Convert.FromBase64String(Token))

        ' If decoding yields nothing, the raw token text is inspected instead.
        If content = "" Then
            content = Token
        End If

        ' A token without a comma carries no expiry and counts as invalid.
        If content.Contains(",") Then
            Dim splT = content.Split(",")
            If splT.Count > 0 Then
                Dim formattedDate = Now.ToString("MM\/d\/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
                Dim d = splT(1).Replace("Expires:", "")
                ' Parsed with the invariant culture, so the server's date text must be in a
                ' culture-neutral form such as month/day/year.
                Dim tExpires = DateTime.Parse(d, CultureInfo.InvariantCulture)
                Dim timeLeft As TimeSpan = tExpires - Now 'Time remain
                Dim ValidateMinutes As Double = timeLeft.TotalMinutes
                If ValidateMinutes > 0 Then
                    Return True
                End If
            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' Validates the given text instead of the shared Token, with stricter checks. The expiry is
    ''' compared only when the first part starts with "username" and the second starts with
    ''' "expires" and holds a colon. Matching is case-insensitive because both parts are lowered
    ''' first. If the decoded text is empty, it falls back to the shared Token, not to tx.
    ''' </summary>
    Public Shared Function ValidateToken(tx As String) As Boolean
        Dim content = Text.Encoding.UTF8.GetString(Convert.FromBase64String(tx))

        If content = "" Then
            content = Token
        End If

        If content.Contains(",") Then
            Dim splT = content.Split(",")
            If splT.Count > 0 Then
                If splT(0).ToLower.StartsWith("username") Then
                    If splT(1).ToLower.StartsWith("expires") And splT(1).Contains(":") Then
                        ' Lowering before Replace lets "Expires:", "EXPIRES:" and similar prefixes
                        ' all be stripped.
                        Dim d = splT(1).ToLower.Replace("expires:", "")
                        Dim tExpires = DateTime.Parse(d, CultureInfo.InvariantCulture)
                        Dim timeLeft As TimeSpan = tExpires - Now 'Time remain
                        Dim ValidateMinutes As Double = timeLeft.TotalMinutes
                        If ValidateMinutes > 0 Then
                            ' Remaining minutes are logged rounded to an integer, for example 29.6
                            ' is shown as 30.
                            Debugger.Log("Token expires in : " & CInt(ValidateMinutes) & " minutes")
                            Return True
                        Else
                            Return False
                        End If
                    End If
                End If
                Return True
            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' Starts a login with GET /api/login and returns at once; the result arrives through
    ''' OnAuthorizeComplete and OnError. The Basic header is set on Client's defaults, so it is also
    ''' sent by every later request on this instance. Credentials are joined as "username;password"
    ''' before Base64 encoding.
    ''' </summary>
    Public Sub Authorize(ByVal username As String, ByVal password As String, clientCode As String)
        Dim tk = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(username & ";" & password))
        Client.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Basic", tk)
        ' With no server URL configured, nothing is sent and no event is raised, so callers
        ' waiting on an event get no reply.
        If UpdaterGlobals.URL_WEB = "" Then
            Return

        End If
        Client.GetAsync(UpdaterGlobals.URL_WEB + "/api/login").ContinueWith(Sub(g)
                If g.IsCanceled Or g.IsFaulted Then
                    RaiseEvent OnError("Canceled", "Authorize")
                Else
                    Dim response = g.Result
                    If response.IsSuccessStatusCode Then

                        Dim headers = response.Headers
                        ' Response headers are grouped by name, so there is at most one Set-Cookie
                        ' entry. If it is missing, SingleOrDefault gives a default pair whose
                        ' Value is Nothing, which the next check handles.
                        Dim cook = headers.SingleOrDefault(Function(k) k.Key = "Set-Cookie").Value
                        If cook IsNot Nothing AndAlso cook.Count > 0 Then
                            ' Takes the first cookie, keeps only the text before its first ';' and
                            ' splits at the first '=' only, so padding '=' inside the value
                            ' survives. Example: "SessionCode=abc%3D%3D; path=/" gives
                            ' {"SessionCode", "abc%3D%3D"}, and the token becomes "abc==".
                            Dim tokSp = cook(0).Split(";"c)(0).Split(New Char() {"="c}, 2)
                            If tokSp.Length = 2 Then
                                Token = System.Web.HttpUtility.UrlDecode(tokSp(1))
                                Debugger.Log("Got token.")
                                ' Saves the token and credentials to the shared header only after
                                ' a token was read, so AuthorizeCached and SaveAuthorization see
                                ' the last good login.
                                AuthorizationHeader.Token = Token
                                AuthorizationHeader.UserName = username
                                AuthorizationHeader.Password = password
                                AuthorizationHeader.Client = clientCode
                                RaiseEvent OnAuthorizeComplete(Token, CloudTransactionStatus.OK)
                            End If
                        Else
                            RaiseEvent OnAuthorizeComplete(Token, CloudTransactionStatus.Failed)
                        End If

                        ' Reads the body only to log it; nothing depends on that read finishing.
                        response.Content.ReadAsStringAsync().ContinueWith(Sub(j)
                                Debugger.Log(j.Result)
                            End Sub)
                    Else
                        Debugger.Log("Syncing with server failed. Error: " & response.StatusCode.ToString())
                        RaiseEvent OnAuthorizeComplete(Token, CloudTransactionStatus.Failed)
                        RaiseEvent updateComplete("downloadGlobals", CloudTransactionStatus.Failed, Nothing)
                        RaiseEvent OnError("Error while trying to login", "Authorize")
                    End If
                End If

            End Sub)

    End Sub
    ''' <summary>
    ''' Skips the network when the shared Token has not expired and raises both success events with
    ''' it. Otherwise it logs in again through AuthorizeEx with the stored credentials, so
    ''' SetAuthorizationHeader, an earlier login or LoadAuthorization must have filled them first.
    ''' </summary>
    Public Sub AuthorizeCached()
        If ValidateToken() = False Then
            If AuthorizationHeader IsNot Nothing Then
                With AuthorizationHeader
                    AuthorizeEx(.UserName, .Password, .Client)
                End With
            Else
                Authorize(AuthorizationHeader.UserName, AuthorizationHeader.Password, AuthorizationHeader.Client)
            End If
        Else
            RaiseEvent updateComplete("login", CloudTransactionStatus.OK, Nothing)
            RaiseEvent OnAuthorizeComplete(Token, CloudTransactionStatus.OK)

        End If

    End Sub
    ''' <summary>
    ''' Logs in by posting username and password as a URL-encoded form to /api/LoginEx. Token is
    ''' cleared before the request, so it stays empty until a response sets it. On success it raises
    ''' updateComplete("login") and then OnAuthorizeComplete. The method returns before the response
    ''' arrives.
    ''' </summary>
    Public Sub AuthorizeEx(ByVal username As String, ByVal password As String, clientCode As String)
        Dim formData As New Dictionary(Of String, String)
        formData.Add("username", username)
        formData.Add("password", password)
        Dim ctt = New FormDataCollection(formData)
        Dim tosend = ctt.ReadAsNameValueCollection.ToString
        Token = ""

        If UpdaterGlobals.URL_WEB = "" Then
            Debugger.Log("Cloud url is not set...")
            Return
        End If
        Client.PostAsync(UpdaterGlobals.URL_WEB + "/api/LoginEx", New FormUrlEncodedContent(formData)).ContinueWith(Sub(g)
                If g.IsCanceled Or g.IsFaulted Then
                    Debugger.Log("Error while trying to login")
                    RaiseEvent OnError("Error while trying to login", "AuthorizeEx")
                Else
                    Dim response = g.Result
                    If response.IsSuccessStatusCode Then
                        Dim headers = response.Headers
                        ' Token extraction follows the same cookie rules as in Authorize: first
                        ' cookie, text before ';', split at the first '='.
                        Dim cook = headers.SingleOrDefault(Function(k) k.Key = "Set-Cookie").Value
                        If cook IsNot Nothing Then
                            If cook.Count > 0 Then
                                Dim tokSp = cook(0).Split(";"c)(0).Split(New Char() {"="c}, 2)
                                If tokSp.Length = 2 Then
                                    Token = System.Web.HttpUtility.UrlDecode(tokSp(1))
                                    Debugger.Log("Got token.")
                                    ' Decoding the token as Base64 here means a token that isn't
                                    ' Base64 fails inside the continuation, before the credentials
                                    ' are stored and before any success event.
                                    Dim tsess = Text.Encoding.UTF8.GetString(Convert.FromBase64String(Token))
                                    Debugger.Log("Session decoded.")
                                    AuthorizationHeader.Token = Token
                                    AuthorizationHeader.UserName = username
                                    AuthorizationHeader.Password = password
                                    AuthorizationHeader.Client = clientCode
                                    RaiseEvent updateComplete("login", CloudTransactionStatus.OK, Nothing)
                                    RaiseEvent OnAuthorizeComplete(Token, CloudTransactionStatus.OK)
                                End If
                            End If

                            response.Content.ReadAsStringAsync().ContinueWith(Sub(j)
                                    Debugger.Log(j.Result)
                                End Sub)
                        Else
                            RaiseEvent OnAuthorizeComplete(Token, CloudTransactionStatus.Failed)
                        End If
                    Else
                        Debugger.Log("Login failed. Error: " & response.StatusCode.ToString())
                        RaiseEvent OnAuthorizeComplete(Token, CloudTransactionStatus.Failed)
                        RaiseEvent updateComplete("login", CloudTransactionStatus.Failed, Nothing)
                        RaiseEvent OnError("Error while trying to login", "AuthorizeEx")
                    End If
                End If

            End Sub)

        ' Runs right after the request is started, not after it finishes, so it never depends on
        ' the login result.
        Dim parser As New PayloadParser
        parser.createTemp()


    End Sub
    ''' <summary>
    ''' Sends the current token as the SessionCode cookie to /api/logout, then clears Token at once,
    ''' before the server answers. A failure is reported as updateComplete("downloadGlobals",
    ''' Failed) plus OnError.
    ''' </summary>
    Public Sub Logout()
        Dim cookieMSGs As CookieContainer = New CookieContainer
        ' The cookie is added to the handler's container for the server URI, so the following GET
        ' carries it.
        ClientHandler.CookieContainer.Add(New Uri(UpdaterGlobals.URL_WEB), New Cookie("SessionCode", WebUtility.UrlEncode(Token)))
        Token = ""
        Client.GetStringAsync(UpdaterGlobals.URL_WEB + "/api/logout").ContinueWith(Sub(g As Task(Of String))
                If g.Status = TaskStatus.RanToCompletion Then
                    Debugger.Log(g.Result)
                Else
                    Dim aggrEx = g.Exception
                    Dim errMsg As String = If(g.Exception?.InnerException IsNot Nothing, g.Exception.InnerException.Message, "Server error")
                    Debugger.Log("Syncing with server failed. Error: " & errMsg)
                    RaiseEvent updateComplete("downloadGlobals", CloudTransactionStatus.Failed, Nothing)
                    RaiseEvent OnError("Error while trying to logout", "Logout")
                End If
            End Sub)

    End Sub
    ''' <summary>
    ''' Uploads the serialized globals as JSON to the project-specific route
    ''' /api/globals2/project/&lt;Project&gt;. Success needs both a finished task and a 2xx status.
    ''' Success returns the same CurrentGlobals object in updateComplete.
    ''' </summary>
    Public Sub updateGlobalsEx(ByVal CurrentGlobals As JaltavelGlobals)


        Dim serialized = CurrentGlobals.Serialize

        Dim handler As HttpClientHandler = New HttpClientHandler
        ' Every request method re-adds the SessionCode cookie before sending, so the call uses
        ' whatever Token holds at that moment.
        ClientHandler.CookieContainer.Add(New Uri(UpdaterGlobals.URL_WEB), New Cookie("SessionCode", System.Web.HttpUtility.UrlEncode(Token)))

        Client.PostAsync(UpdaterGlobals.URL_WEB + "/api/globals2/project/" & CurrentGlobals.Project, New StringContent(serialized, System.Text.Encoding.UTF8, "application/json")).ContinueWith(Sub(g)
                If g.Status = TaskStatus.RanToCompletion AndAlso g.Result.IsSuccessStatusCode Then
                    Debugger.Log("Successfully uploaded globals to cloud...")
                    RaiseEvent updateComplete("updateGlobals", CloudTransactionStatus.OK, CurrentGlobals)
                Else
                    Dim aggrEx = g.Exception
                    ' If the request finished but the server returned a non-2xx status,
                    ' g.Exception is Nothing, so the message falls back to "Server error".
                    Dim errMsg As String = If(g.Exception?.InnerException IsNot Nothing, g.Exception.InnerException.Message, "Server error")
                    Debugger.Log("Syncing with server failed. Error: " & errMsg)
                    RaiseEvent updateComplete("updateGlobals", CloudTransactionStatus.Failed, Nothing)
                    RaiseEvent OnError("Error while trying to updateGlobals", "updateGlobalsEx")
                End If


            End Sub)
        Dim parser As New PayloadParser
        parser.createTemp()

    End Sub
    ''' <summary>
    ''' Same flow as updateGlobalsEx, but the JSON is posted to the fixed route /api/globals/update,
    ''' and the project travels only inside the serialized body.
    ''' </summary>
    Public Sub updateGlobals(ByVal CurrentGlobals As JaltavelGlobals)

        Dim serialized = CurrentGlobals.Serialize

        Dim handler As HttpClientHandler = New HttpClientHandler
        ClientHandler.CookieContainer.Add(New Uri(UpdaterGlobals.URL_WEB), New Cookie("SessionCode", System.Web.HttpUtility.UrlEncode(Token)))

        Client.PostAsync(UpdaterGlobals.URL_WEB + "/api/globals/update", New StringContent(serialized, System.Text.Encoding.UTF8, "application/json")).ContinueWith(Sub(g)
                If g.Status = TaskStatus.RanToCompletion AndAlso g.Result.IsSuccessStatusCode Then
                    Debugger.Log("Successfully uploaded globals to cloud...")
                    RaiseEvent updateComplete("updateGlobals", CloudTransactionStatus.OK, CurrentGlobals)
                Else
                    Dim aggrEx = g.Exception
                    Dim errMsg As String = If(g.Exception?.InnerException IsNot Nothing, g.Exception.InnerException.Message, "Server error")
                    Debugger.Log("Syncing with server failed. Error: " & errMsg)
                    RaiseEvent updateComplete("updateGlobals", CloudTransactionStatus.Failed, Nothing)
                    RaiseEvent OnError("Error while trying to updateGlobals", "updateGlobals")
                End If
            End Sub)

        Dim parser As New PayloadParser
        parser.createTemp()

    End Sub
    ''' <summary>
    ''' Asks /api/File for the files of a client and passes back the JSON list through checkComplete
    ''' and OnCheckUpdateComplete. The parameters are appended to the query as given. A Nothing
    ''' project or uid is left out. The default uid of "" still appends an empty "&amp;uid=".
    ''' </summary>
    Public Sub checkUpdates(ByVal clientCode As String, Optional project As String = Nothing, Optional uid As String = "")
        ClientHandler.CookieContainer.Add(New Uri(UpdaterGlobals.URL_WEB), New Cookie("SessionCode", Utils.urlEncode(Token)))
        Debugger.Log("-------------")
        Debugger.Log("Trying to sync with server...")
        Debugger.Log("- Project: {0}", project)
        Debugger.Log("- Client: {0}", clientCode)
        Debugger.Log("- URL: " + UpdaterGlobals.URL_WEB + "/api/File?clientID=" & clientCode & If(project Is Nothing, "", "&project=" & project) & If(uid Is Nothing, "", "&uid=" & uid))

        Debugger.Log("------")
        Client.GetStringAsync(UpdaterGlobals.URL_WEB + "/api/File?clientID=" & clientCode & If(project Is Nothing, "", "&project=" & project) & If(uid Is Nothing, "", "&uid=" & uid)).ContinueWith(Sub(g)
                ' A faulted request raises all three failure events. A cancelled one goes to the
                ' inner Else and raises the same events.
                If g.IsFaulted Then
                    Debugger.Log("Error while trying to sync")
                    RaiseEvent checkComplete("checkUpdates", CloudTransactionStatus.Failed, Nothing)
                    RaiseEvent OnCheckUpdateComplete(CloudTransactionStatus.Failed, Nothing)
                    RaiseEvent OnError("Error while trying to checkUpdates", "checkUpdates")
                Else
                    If g.Status = TaskStatus.RanToCompletion Then
                        Dim response = g.Result
                        Dim result = JsonConvert.DeserializeObject(Of List(Of CloudFile))(response)
                        ' A response body of JSON "null" gives Nothing. That path raises only
                        ' OnCheckUpdateComplete(Failed), with no checkComplete or OnError.
                        If result IsNot Nothing Then
                            RaiseEvent checkComplete("checkUpdates", CloudTransactionStatus.OK, result)
                            RaiseEvent OnCheckUpdateComplete(CloudTransactionStatus.OK, result)
                        Else
                            RaiseEvent OnCheckUpdateComplete(CloudTransactionStatus.Failed, Nothing)
                        End If
                    Else
                        Dim aggrEx = g.Exception
                        Dim errMsg As String = If(g.Exception?.InnerException IsNot Nothing, g.Exception.InnerException.Message, "Server error")
                        Debugger.Log("Syncing with server failed. Error: " & errMsg)
                        RaiseEvent checkComplete("checkUpdates", CloudTransactionStatus.Failed, Nothing)
                        RaiseEvent OnCheckUpdateComplete(CloudTransactionStatus.Failed, Nothing)
                        RaiseEvent OnError("Error while trying to checkUpdates", "checkUpdates")
                    End If

                End If


            End Sub)
    End Sub
    ''' <summary>
    ''' Downloads the globals of a client and merges them into the local store through
    ''' PayloadParser. It then reloads them from BaseDirectory\data\globals.json and raises the
    ''' reloaded copy, not the raw server reply. If the server reply deserializes to Nothing, no
    ''' event is raised.
    ''' </summary>
    Public Sub downloadGlobals(ByVal clientCode As String, Optional globalProject As String = "")
        ClientHandler.CookieContainer.Add(New Uri(UpdaterGlobals.URL_WEB), New Cookie("SessionCode", System.Web.HttpUtility.UrlEncode(Token)))
        ' Besides the handler cookie, a raw Cookie header is added to Client's default headers,
        ' which stay on this instance for all later requests.
        Client.DefaultRequestHeaders.Add("Cookie", "SessionCode=" & Token)
        Dim fPath = AppDomain.CurrentDomain.BaseDirectory
        Dim gURL = ""
        ' Picks the route from globalProject. For client "C1" and project "P", the route is
        ' "/api/globals/C1/P". With no project it is "/api/globals?id=C1".
        If globalProject <> "" Then
            gURL = "/api/globals/" & clientCode & "/" & globalProject
        Else
            gURL = "/api/globals?id=" & clientCode
        End If
        Client.GetStringAsync(UpdaterGlobals.URL_WEB + gURL).ContinueWith(Sub(g As Task(Of String))
                If g.Status = TaskStatus.RanToCompletion Then
                    Dim response = g.Result
                    Dim result = JaltavelGlobals.Deserialize(response)
                    If result IsNot Nothing Then
                        result.Globals.ForEach(Sub(a)
                                Debugger.Log(a.Name & " = " & a.Value)
                            End Sub)
                        Dim parser As New PayloadParser
                        ' Order matters: merge into the parser, save, then reload from disk. The
                        ' events therefore carry what was actually stored.
                        parser.updateGlobals(result)
                        parser.saveGlobals()
                        Dim dc = parser.loadGlobals(fPath & "data\globals.json", True, False)
                        RaiseEvent updateComplete("downloadGlobals", CloudTransactionStatus.OK, dc)
                        RaiseEvent downloadGlobalsComplete(CloudTransactionStatus.OK, dc)

                        parser.saveGlobals()


                        Debugger.Log("Successfully downloaded globals from web...")
                    End If
                Else
                    Dim aggrEx = g.Exception
                    Dim errMsg As String = If(g.Exception?.InnerException IsNot Nothing, g.Exception.InnerException.Message, "Server error")
                    Debugger.Log("Syncing with server failed. Error: " & errMsg)
                    RaiseEvent updateComplete("downloadGlobals", CloudTransactionStatus.Failed, Nothing)
                    RaiseEvent downloadGlobalsComplete(CloudTransactionStatus.Failed, Nothing)
                    RaiseEvent OnError("Error while trying to downloadGlobals", "downloadGlobals")
                End If


            End Sub)
        ' Runs right after the request is started, independent of the download outcome.
        Dim parser2 As New PayloadParser
        parser2.createTemp()
    End Sub
    ''' <summary>
    ''' Asks the server to delete the given globals by posting their JSON to /api/globals/delete. A
    ''' "?project=" query is added only when Project is non-empty.
    ''' </summary>
    Public Sub deleteGlobals(ByVal CurrentGlobals As JaltavelGlobals)

        Dim serialized = CurrentGlobals.Serialize


        ClientHandler.CookieContainer.Add(New Uri(UpdaterGlobals.URL_WEB), New Cookie("SessionCode", System.Web.HttpUtility.UrlEncode(Token)))
        Dim strURL = UpdaterGlobals.URL_WEB + "/api/globals/delete"
        If CurrentGlobals.Project <> "" Then
            strURL = UpdaterGlobals.URL_WEB + "/api/globals/delete" & "?project=" & CurrentGlobals.Project
        End If
        Client.PostAsync(strURL, New StringContent(serialized, System.Text.Encoding.UTF8, "application/json")).ContinueWith(Sub(g)
                If g.Status = TaskStatus.RanToCompletion AndAlso g.Result.IsSuccessStatusCode Then
                    Debugger.Log("Successfully deleted globals on cloud...")
                    RaiseEvent updateComplete("updateGlobals", CloudTransactionStatus.OK, CurrentGlobals)
                Else
                    Dim aggrEx = g.Exception
                    Dim errMsg As String = If(g.Exception?.InnerException IsNot Nothing, g.Exception.InnerException.Message, "Server error")
                    Debugger.Log("Syncing with server failed. Error: " & errMsg)
                    RaiseEvent updateComplete("deleteGlobals", CloudTransactionStatus.Failed, Nothing)
                    RaiseEvent OnError("Error while trying to deleteGlobals", "deleteGlobals")
                End If


            End Sub)
        Dim parser As New PayloadParser
        parser.createTemp()

    End Sub
    ''' <summary>
    ''' Posts a CloudFile with only its id set to /api/File/update. It uses a separate HttpClient
    ''' and handler that carry just the SessionCode cookie, so Client's default headers are not
    ''' sent. The task is not awaited or observed, so no event reports success or failure.
    ''' </summary>
    Public Sub markFileForDelete(ByVal CloudId As Integer)

        Dim handler As HttpClientHandler = New HttpClientHandler
        handler.CookieContainer.Add(New Uri(UpdaterGlobals.URL_WEB), New Cookie("SessionCode", System.Web.HttpUtility.UrlEncode(Token)))
        Dim fileId = False

        Dim client2 As HttpClient = New HttpClient(handler)

        Dim fileF = New CloudFile With {.id = CloudId}
        Dim serialized = JsonConvert.SerializeObject(fileF)
        Dim content = New StringContent(serialized, System.Text.Encoding.UTF8, "application/json")
        client2.PostAsync(UpdaterGlobals.URL_WEB + "/api/File/update", content)

    End Sub
    ''' <summary>
    ''' Lists the files of the client, optionally filtered by app name and uid. It starts a download
    ''' for the first entry that matches projectName and resolves to a URL, then saves it under the
    ''' path from GetDownloadPath. Every failure of the listing request is reported with the same
    ''' "Unauthorized" message.
    ''' </summary>
    Public Sub syncProject(ByVal clientCode As String, ByVal projectName As String, Optional appName As String = Nothing, Optional uid As String = "")

        Debugger.Log("-------------")
        Debugger.Log("Trying to sync with server...")

        ClientHandler.CookieContainer.Add(New Uri(UpdaterGlobals.URL_WEB), New Cookie("SessionCode", System.Web.HttpUtility.UrlEncode(Token)))
        Dim fileFound = False

        Client.GetStringAsync(UpdaterGlobals.URL_WEB + "/api/File?clientID=" + clientCode + If(appName Is Nothing, "", "&name=" & appName) & If(uid Is Nothing, "", "&uid=" & uid)).ContinueWith(Sub(g)
                If g.Status = TaskStatus.RanToCompletion Then
                    Dim fileList As List(Of DownloadedFile)

                    fileList = JsonConvert.DeserializeObject(Of List(Of DownloadedFile))(g.Result)
                    ' fileFound is set when a download starts, not when it completes, so at most
                    ' one file is fetched per call even if several entries match.
                    fileList.ForEach(Sub(a)
                            Dim path As String = ""
                            If Not fileFound Then
                                ' Resolves the URL from the file name. A name starting with "http"
                                ' is used as is. "/files/a.zip" becomes URL_WEB + "/files/a.zip",
                                ' and "/a.zip" becomes URL_WEB + "/files/a.zip". Any other form
                                ' leaves path empty, and the entry is skipped.
                                If a.FileName.ToLower.StartsWith("http") Then
                                    path = a.FileName
                                ElseIf a.FileName.ToLower.StartsWith("/files/") Then
                                    path = UpdaterGlobals.URL_WEB + a.FileName
                                ElseIf a.FileName.ToLower.StartsWith("/") Then
                                    path = UpdaterGlobals.URL_WEB + "/files" + a.FileName
                                End If

                                Dim folderIsCorrect = False
                                ' Project and name are compared case-insensitively. With an
                                ' appName both must match; without one, any entry of the project
                                ' with a non-empty Name counts.
                                If appName IsNot Nothing Then
                                    If a.Name.ToLower = appName.ToLower And a.Project.ToLower = projectName.ToLower Then
                                        folderIsCorrect = True

                                    End If

                                Else
                                    If (a.Project.ToLower = projectName.ToLower And String.IsNullOrEmpty(a.Name) = False) Then
                                        folderIsCorrect = True

                                    End If

                                End If
                                If (path <> "" And folderIsCorrect) Then
                                    Dim uriS = New Uri(path)
                                    If a.FileName.Contains("\") Then
                                        a.FileName = a.FileName.Replace("\", "")
                                    End If
                                    Dim path2 = UpdaterGlobals.URL_WEB + "/files/" + projectName
                                    fileFound = True
                                    Debug.WriteLine(a.id & ": " & a.FileName)
                                    a.DownloadTime = Now()
                                    Dim uriS2 = New Uri(path)

                                    Dim path1 = uriS2.PathAndQuery

                                    Dim fileName = System.Net.WebUtility.UrlDecode(uriS2.Segments.Last)

                                    Debugger.Log("Downloading file @" & fileName)
                                    ' A fresh HttpClient is used, so this download carries neither
                                    ' the session cookie nor the Basic header of the shared
                                    ' client.
                                    Dim htt = New HttpClient

                                    htt.GetByteArrayAsync(path).ContinueWith(Sub(h)
                                            If h.IsCanceled Or h.IsFaulted Then
                                                RaiseEvent OnError("Error while trying to download file", "syncProject")
                                                Return
                                            End If
                                            Dim appPath As String = CommonAPI.FileSystem.Utilities.GetDownloadPath(a)

                                            ByteExtensions.SaveToDirectory(h.Result, appPath)
                                            Debugger.Log("Downloaded bytes: " & h.Result.Length)
                                            ' The download is written to history and the history
                                            ' saved before the completion events, so subscribers
                                            ' already see the new entry.
                                            DownloadHistoryManager.addItem(clientCode, a, CloudTransactionStatus.OK)
                                            DownloadHistoryManager.Save()
                                            RaiseEvent downloadFileComplete(CloudTransactionStatus.OK, a)
                                            RaiseEvent updateComplete("syncProject", CloudTransactionStatus.OK, Nothing)

                                        End Sub)

                                End If
                            End If

                        End Sub)
                Else
                    Debugger.Log("Failed syncing with server. Unauthorized. ")
                    RaiseEvent OnError("Failed syncing with server. Unauthorized.", "syncProject")
                End If

            End Sub)


    End Sub
    Public Event OnDownloadProgress(ByVal totalFileSize As System.Nullable(Of Long), ByVal totalBytesDownloaded As Long, ByVal progressPercentage As System.Nullable(Of Double))
    ''' <summary>
    ''' Downloads one known file from URL_WEB + "/files" + FileName into
    ''' BaseDirectory\files\downloads\&lt;ClientCode&gt;\&lt;Project&gt;\&lt;Version&gt;\&lt;name&gt;.
    ''' It then records history and raises the completion events. An empty FileName does nothing and
    ''' raises no event.
    ''' </summary>
    Public Sub syncProject(ByVal file As CloudFile)

        Debugger.Log("-------------")
        Debugger.Log("Trying to sync with server...")
        Dim fileName = file.FileName
        If fileName <> "" Then
            Debugger.Log("Checking @" + UpdaterGlobals.URL_WEB + "/files" & file.FileName)
            Dim uriS = New Uri(UpdaterGlobals.URL_WEB + "/files" & file.FileName)
            Dim path1 = uriS.PathAndQuery
            file.DownloadTime = Now()
            ' The local name is the URL-decoded last URL segment. For example,
            ' "/files/my%20app.zip" gives "my app.zip".
            Dim fileNameD = System.Net.WebUtility.UrlDecode(uriS.Segments.Last)
            Debugger.Log("Downloading file @" + fileNameD)
            Client.GetByteArrayAsync(uriS.ToString).ContinueWith(Sub(g)
                    If g.IsCanceled Or g.IsFaulted Then
                        RaiseEvent checkComplete("syncProject", CloudTransactionStatus.Failed, Nothing)
                        RaiseEvent OnCheckUpdateComplete(CloudTransactionStatus.Failed, Nothing)
                        RaiseEvent OnError("Failed syncing with server. Unauthorized.", "syncProject")
                    Else
                        Dim baseDir = AppDomain.CurrentDomain.BaseDirectory
                        Dim d = New System.IO.DirectoryInfo(baseDir & "files\downloads\" & file.ClientCode & "\" & file.Project & "\" & file.Version & "\" & fileNameD)
                        ' The client code, project, version and name come from server data. If
                        ' they resolve outside the downloads folder, for example a project of
                        ' "..\..\x", the file is not written and failure events are raised.
                        If Not IsInsideFolder(baseDir & "files\downloads\", d.FullName) Then
                            Debugger.Log("Download path is outside the downloads folder: " & d.FullName)
                            RaiseEvent checkComplete("syncProject", CloudTransactionStatus.Failed, Nothing)
                            RaiseEvent OnCheckUpdateComplete(CloudTransactionStatus.Failed, Nothing)
                            RaiseEvent OnError("Error while trying to download file", "syncProject")
                            Return
                        End If
                        If (fileNameD = "data.zip" Or fileNameD = "config.zip" Or fileNameD.StartsWith("app")) And file.Project <> "" Then
                            Dim appPath = d.FullName
                            ByteExtensions.SaveToDirectory(g.Result, appPath)
                        Else
                            Dim filePath = d.FullName
                            ByteExtensions.SaveToDirectory(g.Result, filePath)
                        End If
                        Debugger.Log("Downloaded bytes: " & g.Result.Length)
                        DownloadHistoryManager.addItem(file.ClientCode, file, CloudTransactionStatus.OK)
                        DownloadHistoryManager.Save()
                        RaiseEvent updateComplete("syncProject", CloudTransactionStatus.OK, Nothing)
                        RaiseEvent downloadFileComplete(CloudTransactionStatus.OK, file)
                    End If

                End Sub)
        End If

    End Sub
    ''' <summary>
    ''' Async Sub, so callers can't await it or catch its errors. Results come only through the
    ''' events. Only the leaf of FileName is used for the local name, and that name goes under
    ''' BaseDirectory\files\downloads\&lt;ClientCode&gt;\&lt;Project&gt;\&lt;Version&gt;\.
    ''' </summary>
    Public Async Sub SyncProjectEx(ByVal file As CloudFile)

        Debugger.Log("-------------")
        Debugger.Log("Trying to sync with server...")
        Dim baseDir = AppDomain.CurrentDomain.BaseDirectory

        Dim fileNameD = System.IO.Path.GetFileName(file.FileName)

        Dim d = New System.IO.DirectoryInfo(baseDir & "files\downloads\" & file.ClientCode & "\" & file.Project & "\" & file.Version & "\")
        If Not IsInsideFolder(baseDir & "files\downloads\", d.FullName + "\" + fileNameD) Then
            Debugger.Log("Download path is outside the downloads folder: " & d.FullName + "\" + fileNameD)
            RaiseEvent OnError("Error while trying to download file", "SyncProjectEx")
            Return
        End If
        ' A failure to create the folder is only logged. The download still starts, and a write
        ' error then surfaces through the Catch below.
        If Not d.Exists Then
            Try
                d.Create()
            Catch ex As Exception
                Debugger.Log("ERROR! Cannot create directory @ " & d.Name)
            End Try


        End If
        Dim path As String = ""
        ' Names already starting with "/files" are used directly; others get "/files" put in
        ' front, so "/app.zip" becomes URL_WEB + "/files/app.zip".
        If file.FileName.StartsWith("/files") Then
            path = UpdaterGlobals.URL_WEB + file.FileName
        Else
            path = UpdaterGlobals.URL_WEB + "/files" + file.FileName
        End If

        Dim client2 = New HttpClientDownloadWithProgress(path, d.FullName + "\" + fileNameD)
        Debugger.Log("Trying to download file from: " & path)
        ' Progress is passed on as OnDownloadProgress with the total size, bytes received and
        ' percentage. The size and percentage may be Nothing.
        AddHandler client2.ProgressChanged, Sub(a, b, c)
                                                RaiseEvent OnDownloadProgress(a, b, c)
                                                Select Case a
                                                    Case b
                                                End Select
                                            End Sub
        ' Success events come from this handler, which also disposes the download client. No
        ' history entry is written on this path.
        AddHandler client2.DownloadCompleted, Sub(a, b)
                                                  client2.Dispose()
                                                  RaiseEvent updateComplete("syncProject", CloudTransactionStatus.OK, Nothing)
                                                  RaiseEvent downloadFileComplete(CloudTransactionStatus.OK, file)

                                              End Sub
        Try
            Await client2.StartDownload()
        Catch ex As Exception
            Debugger.Log("Error while trying to download file.")
            RaiseEvent OnError("Error while trying to download file", "SyncProjectEx")
        End Try

    End Sub
    ''' <summary>
    ''' Serializes the shared credentials and token to JSON and AES-encrypts them with the fixed key
    ''' and IV. The result is written to "data/&lt;app friendly name&gt;.authorization". The path is
    ''' relative, so it resolves against the process working directory, not BaseDirectory.
    ''' </summary>
    Public Shared Sub SaveAuthorization()
        Dim appPsw = Text.Encoding.UTF8.GetBytes("PLACEHOLDER_KEY!")
        Dim appIV = Text.Encoding.UTF8.GetBytes("PLACEHOLDER_KEY!")
        Dim authJson = Helpers.JSONHelper.Serialize(AuthorizationHeader)
        Dim authEncrypted = FileSystem.DecipherServices.EncryptAes(authJson, appPsw, appIV)
        IO.File.WriteAllText("data/" & AppDomain.CurrentDomain.FriendlyName & ".authorization", authEncrypted)

    End Sub
    ''' <summary>
    ''' Returns the shared instance itself, so changes made by the caller alter the credentials that
    ''' AuthorizeCached and SaveAuthorization use.
    ''' </summary>
    Public Shared Function GetAuthorization() As RclAuthorization
        Return AuthorizationHeader
    End Function
    ''' <summary>
    ''' Both paths are made absolute first, which resolves ".." segments, and root gets exactly one
    ''' trailing separator. So "C:\app\files\downloads2\x" does not match root
    ''' "C:\app\files\downloads\", and neither does the root folder itself. The comparison ignores
    ''' case.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal baseFolder As String, ByVal target As String) As Boolean
        Dim root = System.IO.Path.GetFullPath(baseFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        Dim full = System.IO.Path.GetFullPath(target)
        Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Reverses SaveAuthorization with the same relative path, key and IV, and restores both the
    ''' shared header and Token. If deserialization gives Nothing, a blank header replaces it. A
    ''' missing file leaves the current state unchanged.
    ''' </summary>
    Public Shared Sub LoadAuthorization()
        If IO.File.Exists("data/" & AppDomain.CurrentDomain.FriendlyName & ".authorization") Then
            Dim authEncryptedFile = IO.File.ReadAllText("data/" & AppDomain.CurrentDomain.FriendlyName & ".authorization")
            Dim appPsw = Text.Encoding.UTF8.GetBytes("PLACEHOLDER_KEY!")
            Dim appIV = Text.Encoding.UTF8.GetBytes("PLACEHOLDER_KEY!")
            Dim authDecrypt = FileSystem.DecipherServices.DecryptAes(authEncryptedFile, appPsw, appIV)
            AuthorizationHeader = Helpers.JSONHelper.Deserialize(Of RclAuthorization)(authDecrypt)
            If AuthorizationHeader IsNot Nothing Then
                Token = AuthorizationHeader.Token
            Else
                AuthorizationHeader = New RclAuthorization
            End If

        End If
    End Sub

    ''' <summary>
    ''' Thin wrappers over HttpUtility, whose UrlEncode writes a space as '+'. checkUpdates uses
    ''' these for the session cookie.
    ''' </summary>
    Public Class Utils
        Public Shared Function urlEncode(ByVal e As String) As String
            Return System.Web.HttpUtility.UrlEncode(e)
        End Function
        Public Shared Function urlDecode(ByVal e As String) As String
            Return System.Web.HttpUtility.UrlDecode(e)
        End Function
    End Class
    ''' <summary>
    ''' Raised only by downloadGlobals, with the globals reloaded from disk, or Nothing on failure.
    ''' </summary>
    Public Event downloadGlobalsComplete(ByVal status As CloudTransactionStatus, ByVal e As JaltavelGlobals)
    ''' <summary>
    ''' Shared by many operations. The method string names the operation, such as "login",
    ''' "updateGlobals", "downloadGlobals" or "syncProject". The globals argument is Nothing except
    ''' on globals successes.
    ''' </summary>
    Public Event updateComplete(ByVal method As String, ByVal status As CloudTransactionStatus, ByVal e As JaltavelGlobals)
    ''' <summary>
    ''' Raised after a single file has been downloaded. The file argument is the entry that was
    ''' fetched, with DownloadTime set when the download started, except on the SyncProjectEx path.
    ''' </summary>
    Public Event downloadFileComplete(ByVal status As CloudTransactionStatus, ByVal e As CloudFile)
    ''' <summary>
    ''' Raised by checkUpdates and by syncProject(CloudFile). The list is Nothing on every failure.
    ''' </summary>
    Public Event checkComplete(ByVal method As String, ByVal status As CloudTransactionStatus, ByVal e As List(Of CloudFile))


End Class
End Namespace
