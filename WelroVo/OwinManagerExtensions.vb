Imports System.Net.Http
Imports WelroVo.Core
Imports System.Dynamic
Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text
Imports Newtonsoft.Json
Imports PCSC.Iso7816.ApduSmartCardStorage
Imports PCSC.Iso7816
Imports System.Net

''' <summary>
''' These are extension helpers on OwinManager. Local calls build an http base address from
''' ServerAddress and WebServicePort. Cloud calls use CloudService or GetSafeCloudUrl. Every call
''' blocks on .Result, and failures are caught and turned into Nothing, "" or an empty list.
''' </summary>
Public Module OwinManagerExtensions
    ''' <summary>
    ''' This one manager is shared by all token methods. ResetTokenReader replaces it and
    ''' GetTokenSafely can set it to Nothing, so it is checked before use.
    ''' </summary>
    Dim mgr As New AssemblyReflectionManager()

    ''' <summary>
    ''' The OwinManager parameter is never read in any method here. It only lets each call be
    ''' written as an extension on an OwinManager instance. GetStatus returns the parsed JSON of
    ''' /api/v3/status from the local service, or Nothing.
    ''' </summary>
    <Extension>
    Public Function GetStatus(OwinManager As OwinManager) As ExpandoObject
        Dim hc As New HttpClient()
        ' The local service address is rebuilt from AppConfiguration on every call, so a changed
        ' ServerAddress or WebServicePort takes effect on the next request without a restart.
        hc.BaseAddress = New Uri(NetworkHelper.GetIpAddress(AppConfiguration.GetInstance().ServerAddress, AppConfiguration.GetInstance().WebServicePort, "http"))
        Try
            ' Only GetStatus and GetDebugInfo shorten the timeout to 5 seconds. The other local
            ' calls keep the HttpClient default of 100 seconds, so a stalled service blocks them
            ' far longer.
            hc.Timeout = TimeSpan.FromSeconds(5)
            Dim serviceResponse As String
            ' GetStringAsync throws for any non-success status, and .Result wraps that in an
            ' AggregateException. A 404 or 500 therefore ends in the empty Catch and the method
            ' returns Nothing, not an error body.
            serviceResponse = hc.GetStringAsync("/api/v3/status").Result
            If Not serviceResponse Is Nothing Then
                ' A body of the literal JSON null deserializes to Nothing, which the caller cannot
                ' tell apart from a failed request.
                Return JsonConvert.DeserializeObject(Of ExpandoObject)(serviceResponse)
            End If
        Catch ex As Exception

        End Try
        hc.Dispose()

        ' Nothing is the single failure signal for status, version, debug info and totals. The
        ' caller never sees the exception.
        Return Nothing
    End Function
    <Extension>
    Public Function GetVersion(OwinManager As OwinManager) As ExpandoObject
        Dim hc As New HttpClient()
        hc.BaseAddress = New Uri(NetworkHelper.GetIpAddress(AppConfiguration.GetInstance().ServerAddress, AppConfiguration.GetInstance().WebServicePort, "http"))
        Try
            Dim url = "/api/v3/version"
            If hc.BaseAddress.Host.EndsWith("/") Then
                url = "api/v3/version"
            End If

            Dim serviceResponse As String
            serviceResponse = hc.GetStringAsync(url).Result
            If Not serviceResponse Is Nothing Then
                Return JsonConvert.DeserializeObject(Of ExpandoObject)(serviceResponse)
            End If
        Catch ex As Exception

        End Try
        hc.Dispose()

        Return Nothing
    End Function
    <Extension>
    Public Function GetDebugInfo(OwinManager As OwinManager) As ExpandoObject
        Dim hc As New HttpClient()
        hc.BaseAddress = New Uri(NetworkHelper.GetIpAddress(AppConfiguration.GetInstance().ServerAddress, AppConfiguration.GetInstance().WebServicePort, "http"))

        Try
            hc.Timeout = TimeSpan.FromSeconds(5)
            Dim serviceResponse As String
            serviceResponse = hc.GetStringAsync("/api/v3/debug").Result
            If Not serviceResponse Is Nothing Then
                Return JsonConvert.DeserializeObject(Of ExpandoObject)(serviceResponse)
            End If
        Catch ex As Exception

        End Try
        hc.Dispose()

        Return Nothing
    End Function
    <Extension>
    Public Function SendPin(OwinManager As OwinManager) As ExpandoObject
        Dim hc As New HttpClient()
        hc.BaseAddress = New Uri(NetworkHelper.GetIpAddress(AppConfiguration.GetInstance().ServerAddress, AppConfiguration.GetInstance().WebServicePort, "http"))

        Try
            Dim serviceResponse As String
            ' The PIN string is sent as the raw request body under a JSON content type. PostAsync
            ' does not throw on an error status, so an error body is read and returned the same
            ' way as a success.
            serviceResponse = hc.PostAsync("/api/v3/pin", New StringContent(AppConfiguration.GetInstance().PIN, Encoding.UTF8, "application/json")).Result.Content.ReadAsStringAsync.Result

            If Not serviceResponse Is Nothing Then
                Dim status As Object = New ExpandoObject
                ' Every double quote is removed from the reply. For example, a JSON string body
                ' "OK" with its quotes becomes the plain text OK in status.status.
                status.status = serviceResponse.Replace("""", "")
                Return status
            End If
        Catch ex As Exception

        End Try
        hc.Dispose()

        Return Nothing
    End Function
    <Extension>
    Public Function GetTotal(OwinManager As OwinManager) As ExpandoObject
        Dim hc As New HttpClient()
        hc.BaseAddress = New Uri(NetworkHelper.GetIpAddress(AppConfiguration.GetInstance().ServerAddress, AppConfiguration.GetInstance().WebServicePort, "http"))

        Try
            Dim serviceResponse As String
            serviceResponse = hc.GetStringAsync("/api/v3/total").Result
            If Not serviceResponse Is Nothing Then
                Return JsonConvert.DeserializeObject(Of ExpandoObject)(serviceResponse)
            End If
        Catch ex As Exception

        End Try
        hc.Dispose()

        Return Nothing
    End Function
    <Extension>
    Public Function GetInvoiceStats(OwinManager As OwinManager) As ExpandoObject
        Try
            ' The Using block disposes the client on every exit path, including the early Return
            ' inside it.
            Using hc As New HttpClient()
                hc.BaseAddress = New Uri(NetworkHelper.GetIpAddress(AppConfiguration.GetInstance().ServerAddress, AppConfiguration.GetInstance().WebServicePort, "http"))
                Dim serviceResponse As String
                ' The UID is appended to the query exactly as configured, with no encoding step.
                serviceResponse = hc.GetStringAsync("/api/v3/db/stats?uid=" & AppConfiguration.GetInstance().UID).Result

                If Not serviceResponse Is Nothing Then
                    Return JsonConvert.DeserializeObject(Of ExpandoObject)(serviceResponse)
                End If
            End Using

        Catch ex As Exception

        End Try

        Return Nothing
    End Function
    <Extension>
    Public Function GetAllSalesDetails(OwinManager As OwinManager, dateFrom As Date, dateTo As Date) As ExpandoObject
        Try
            Using hc As New HttpClient()
                hc.BaseAddress = New Uri(NetworkHelper.GetIpAddress(AppConfiguration.GetInstance().ServerAddress, AppConfiguration.GetInstance().WebServicePort, "http"))
                Dim serviceResponse As String
                ' Dates use the round-trip "o" format. Their Kind decides whether a Z, an offset
                ' or no suffix is appended.
                serviceResponse = hc.GetStringAsync("/api/v3/db/stats/all?UID=" & AppConfiguration.GetInstance().UID & "&fromDate=" & dateFrom.ToString("o") & "&toDate=" & dateTo.ToString("o")).Result

                If Not serviceResponse Is Nothing Then
                    Return JsonConvert.DeserializeObject(Of ExpandoObject)(serviceResponse)
                End If
            End Using

        Catch ex As Exception

        End Try

        Return Nothing
    End Function
    <Extension>
    Public Function GetInvoices(OwinManager As OwinManager, invoiceStatus As Integer, days As Integer) As List(Of ExpandoObject)
        Try
            Using hc As New HttpClient()
                hc.BaseAddress = New Uri(NetworkHelper.GetIpAddress(AppConfiguration.GetInstance().ServerAddress, AppConfiguration.GetInstance().WebServicePort, "http"))
                Dim serviceResponse As String
                serviceResponse = hc.GetStringAsync("/api/v3/db?invoiceStatus=" & invoiceStatus & "&days=" & days).Result

                If Not serviceResponse Is Nothing Then
                    Dim result As List(Of ExpandoObject) = JsonConvert.DeserializeObject(Of List(Of ExpandoObject))(serviceResponse)
                    ' A reply of null leaves result as Nothing. An item without a status member
                    ' makes the late-bound read throw. In both cases the Catch returns an empty
                    ' list.
                    For Each item As Object In result
                        If item.status <> 4 Then
                        End If
                    Next
                    Return result
                End If
            End Using

        Catch ex As Exception

        End Try

        ' An empty list, never Nothing, is the failure value here, so callers can iterate the
        ' result without a null check.
        Return New List(Of ExpandoObject)
    End Function
    <Extension>
    Public Function Unregister(OwinManager As OwinManager) As Boolean
        ' The function-name variable holds the result. It stays False unless the request completes
        ' with status 200.
        Unregister = False
        Try
            Using hc As New HttpClient()
                hc.BaseAddress = New Uri(NetworkHelper.GetIpAddress(AppConfiguration.GetInstance().ServerAddress, AppConfiguration.GetInstance().WebServicePort, "http"))

                Using res As HttpResponseMessage = hc.GetAsync("/api/v3/unregister").Result
                    If Not res Is Nothing Then
                        ' Only exactly 200 counts as success. A 204 or any redirect status leaves
                        ' the result False. GetAsync does not throw on these codes.
                        If res.StatusCode = HttpStatusCode.OK Then
                            Unregister = True
                        End If
                    End If
                End Using
            End Using

        Catch ex As Exception

        End Try
    End Function
    <Extension>
    Public Function GetInvoiceResult(OwinManager As OwinManager, requestId As String) As ExpandoObject
        Dim hc As New HttpClient()
        hc.BaseAddress = New Uri(NetworkHelper.GetIpAddress(AppConfiguration.GetInstance().ServerAddress, AppConfiguration.GetInstance().WebServicePort, "http"))
        Try

            Dim serviceResponse As String
            ' requestId is appended as a path segment as given, so an id containing a slash
            ' changes the path.
            serviceResponse = hc.GetStringAsync("/api/v3/invoices/" & requestId).Result
            If Not serviceResponse Is Nothing Then
                Return JsonConvert.DeserializeObject(Of ExpandoObject)(serviceResponse)
            End If
        Catch ex As Exception

        End Try
        hc.Dispose()

        ' On failure this returns an empty ExpandoObject rather than Nothing. Callers must check
        ' for the members they expect, not for Nothing.
        Return New ExpandoObject
    End Function
    <Extension>
    Public Function GetAuditPackage(OwinManager As OwinManager, requestId As String) As String
        Dim hc As New HttpClient()
        hc.BaseAddress = New Uri(NetworkHelper.GetIpAddress(AppConfiguration.GetInstance().ServerAddress, AppConfiguration.GetInstance().WebServicePort, "http"))
        Try

            Dim serviceResponse As String
            serviceResponse = hc.GetStringAsync("/api/v3/audit/" & requestId).Result
            Return serviceResponse
        Catch ex As Exception

        End Try
        hc.Dispose()

        ' An empty string is the failure value, used when the request throws or returns a
        ' non-success status.
        Return ""
    End Function
    <Extension>
    Public Function ResetTokenReader(OwinManager As OwinManager) As String
        Try
            If Not mgr Is Nothing Then
                mgr.UnloadAssembly("TokenReader")
                mgr.UnloadDomain("TestDomain2", AssemblyReflectionManager.AppDomainStatusType.Unloaded)
            End If
        Catch ex As Exception
            ' Unload failures are only logged. Execution continues so that the manager is still
            ' replaced.
            CommonAPI.Debugger.Log("Error: " & ex.Message)
        End Try
        ' Because the new manager has nothing loaded, the next GetTokenSafely or
        ' GetTokenExpiryDate call reads TokenReader.dll from disk again.
        mgr = New AssemblyReflectionManager()
        Return ""
    End Function

    ''' <summary>
    ''' Set 30 minutes ahead once TokenFailedCounter exceeds 5.
    ''' </summary>
    Public Property OnTokenCheckFailedWaitTime As Date = Now

    ''' <summary>
    ''' Counts consecutive exceptions in GetTokenSafely. It is set back to 0 only in the
    ''' empty-result branch of that method.
    ''' </summary>
    Public Property TokenFailedCounter As Integer = 0
    <Extension>
    Public Function GetTokenSafely(OwinManager As OwinManager) As String
        Try
            ' When a smart-card class is configured, the DLL token path is skipped entirely and
            ' the method returns an empty string.
            If Not String.IsNullOrEmpty(AppConfiguration.GetInstance().SmartCardClass) Then
                Return ""
            Else
                If mgr Is Nothing Then
                    mgr = New AssemblyReflectionManager()
                End If
                ' The assembly loads only when the manager reports nothing for it, so repeated
                ' calls reuse the loaded copy.
                If String.IsNullOrEmpty(mgr.GetAssemblyInfo("TokenReader")) Then
                    ' The key "TokenReader" and the domain name "TestDomain2" must match the names
                    ' used by every UnloadAssembly and UnloadDomain call in this module, or the
                    ' teardown misses the loaded copy.
                    mgr.LoadAssembly("TokenReader", File.ReadAllBytes(AppDomain.CurrentDomain.BaseDirectory & "\TokenReader.dll"), "TestDomain2", "")
                    Debug.WriteLine(mgr.GetAssemblyInfo("TokenReader") & vbNewLine)

                End If

                ' The arguments are the assembly key, the fully qualified type, the method name,
                ' then the API URL, UID, certificate name and PIN, passed in that order to
                ' GetToken.
                Dim result As String = mgr.Execute("TokenReader", "TokenReader.TaxAuthorityCommander", "GetToken", CommonAPIGlobals.SmartCardManager.taxCoreApiUrl, AppConfiguration.GetInstance().UID, AppConfiguration.GetInstance().CertificateName, AppConfiguration.GetInstance().PIN)
                ' An empty token tears the reader down completely, so the next call reloads
                ' TokenReader.dll from disk. TokenFailedCounter is reset here whenever the result
                ' is empty, not only when a token is returned.
                If String.IsNullOrEmpty(result) Then
                    Try
                        TokenFailedCounter = 0
                        ' The names of the manager's private static fields are only written to
                        ' debug output. Nothing else reads them.
                        Dim field As FieldInfo() = mgr.GetType().GetFields(BindingFlags.[Static] Or BindingFlags.NonPublic)
                        For Each fi As FieldInfo In field
                            Debug.WriteLine(fi.Name)
                        Next

                        ' This reflects on the private static field _loadedAssemblies and clears
                        ' it, so GetAssemblyInfo reports nothing once the assembly is unloaded and
                        ' the next call loads the DLL again. The lookup depends on that exact
                        ' field name. If the name changes, GetField returns Nothing, and the inner
                        ' Catch swallows the exception that follows.
                        Dim loadedAsm As Object = mgr.GetType().GetField("_loadedAssemblies", BindingFlags.[Static] Or BindingFlags.NonPublic).GetValue(mgr)
                        loadedAsm.clear()
                    Catch ex As Exception

                    End Try
                    ' Unloading follows the cache clear, so that both the domain and the manager's
                    ' record of the assembly are gone before the reset.
                    mgr.UnloadAssembly("TokenReader")
                    mgr.UnloadDomain("TestDomain2", AssemblyReflectionManager.AppDomainStatusType.Unloaded)
                    ' mgr is set to Nothing before ResetTokenReader runs, so that method skips its
                    ' own unload step and only creates a fresh manager.
                    mgr = Nothing
                    ResetTokenReader(OwinManager)
                End If
                ' The result may be empty. Callers treat an empty string as having no token.
                Return result
            End If

        Catch ex As Exception
            ' Any exception, including a missing DLL or a failure inside GetToken, is logged
            ' before the teardown.
            CommonAPI.Debugger.Log("Error: " & ex.Message)
            If Not mgr Is Nothing Then
                Try
                    mgr.UnloadAssembly("TokenReader")
                    mgr.UnloadDomain("TestDomain2", AssemblyReflectionManager.AppDomainStatusType.Unloaded)
                    mgr = Nothing
                    ResetTokenReader(OwinManager)

                Catch

                End Try
            End If
            ' Only exceptions count here. More than five means the sixth consecutive failure sets
            ' the wait time 30 minutes ahead, and every later failure pushes it forward again.
            TokenFailedCounter += 1
            ' Worked example: with the counter at 5, one more exception makes it 6. Since 6 > 5,
            ' the wait time becomes Now plus 30 minutes.
            If TokenFailedCounter > 5 Then
                OnTokenCheckFailedWaitTime = Now.AddMinutes(30)
            End If
        End Try

        ' An empty string is returned both when a smart-card class is configured and after an
        ' exception.
        Return ""
    End Function
    <Extension>
    Public Function GetTokenExpiryDate(OwinManager As OwinManager) As Date?
        If Not String.IsNullOrEmpty(AppConfiguration.GetInstance().SmartCardClass) Then
            Return Nothing
        Else
            Dim expiresAt As Date? = Nothing
            Try
                ' The load step mirrors GetTokenSafely, so this call alone can bring the DLL into
                ' TestDomain2 if no token was fetched yet.
                If String.IsNullOrEmpty(mgr.GetAssemblyInfo("TokenReader")) Then
                    mgr.LoadAssembly("TokenReader", File.ReadAllBytes(AppDomain.CurrentDomain.BaseDirectory & "\TokenReader.dll"), "TestDomain2", "")
                    Debug.WriteLine(mgr.GetAssemblyInfo("TokenReader") & vbNewLine)

                End If

                If Not mgr Is Nothing Then
                    ' Execute's result is converted to Date? by late binding. A Nothing result
                    ' leaves expiresAt without a value, so the caller falls back to the default
                    ' duration.
                    expiresAt = mgr.Execute("TokenReader", "TokenReader.TaxAuthorityCommander", "GetExpiresAt")
                    If expiresAt.HasValue Then
                        Return expiresAt
                    End If
                End If
                Return expiresAt
            Catch ex As Exception
                ' Exceptions here go through HandleHttpException, so a token-reader failure also
                ' raises CloudServiceFailCount and moves the cloud switch in GetSafeCloudUrl
                ' closer.
                HandleHttpException(ex)
            End Try
            Return expiresAt
        End If

    End Function
    <Extension>
    Public Function SetTokenSafely(OwinManager As OwinManager, requestId As String) As String
        Try
            Using hc As New HttpClient()
                ' The full URL is built here instead of setting a base address, and the request is
                ' sent to url.AbsoluteUri.
                Dim url As New Uri(NetworkHelper.GetIpAddress(AppConfiguration.GetInstance().ServerAddress, AppConfiguration.GetInstance().WebServicePort, "http") & "/api/v3/token/set")
                If Not mgr Is Nothing Then
                    ' Querying the expiry may load TokenReader.dll as a side effect. An expiry
                    ' that is already in the past gives a negative duration such as -00:05:00.
                    Dim expiresAt As Date? = GetTokenExpiryDate(OwinManager)
                    If expiresAt.HasValue Then
                        ' TimeSpan.ToString prints hh:mm:ss with fractional seconds when they are
                        ' not zero. A remainder of exactly 7 h 30 min prints 07:30:00, and 26 h
                        ' prints 1.02:00:00.
                        Dim duration = expiresAt.Value - Now
                        Dim strDuration = duration.ToString
                        Dim serviceResponse As String

                        Dim eastTime As DateTime
                        Dim utcTime As DateTime
                        Dim strIso As String
                        eastTime = DateTime.Parse(expiresAt.Value.ToString())
                        Dim dtSpec As DateTime = New DateTime(eastTime.Ticks)
                        utcTime = dtSpec.ToLocalTime
                        ' The round-trip "O" format writes seven fractional digits and, for a
                        ' Local kind, the UTC offset. That string is sent as validTo.
                        strIso = expiresAt.Value.ToString("O")

                        ' The JSON body is assembled by string concatenation with three fields:
                        ' token, duration and validTo.
                        serviceResponse = hc.PostAsync(url.AbsoluteUri, New StringContent("{""token"":""" + requestId + """,""duration"":""" + strDuration + """, ""validTo"":""" + strIso + """}", Encoding.UTF8, "application/json")).Result.Content.ReadAsStringAsync.Result
                        If Not String.IsNullOrEmpty(serviceResponse) Then
                            ' Any non-empty body, whatever its content or status code, is reported
                            ' as "ok". An empty body is returned as is.
                            Return "ok"
                        Else

                            Return serviceResponse
                        End If
                    Else
                        Dim serviceResponse As String

                        ' With no expiry available, a fixed duration of 08:00:00 is sent and
                        ' validTo is omitted.
                        serviceResponse = hc.PostAsync(url.AbsoluteUri, New StringContent("{""token"":""" + requestId + """,""duration"":""" + "08:00:00" + """}", Encoding.UTF8, "application/json")).Result.Content.ReadAsStringAsync.Result
                        If Not String.IsNullOrEmpty(serviceResponse) Then
                            Return "ok"
                        Else

                            Return serviceResponse
                        End If
                    End If
                Else
                    Dim serviceResponse As String

                    ' With no manager at all, the expiry is never queried and the same 8-hour
                    ' default is posted.
                    serviceResponse = hc.PostAsync(url.AbsoluteUri, New StringContent("{""token"":""" + requestId + """,""duration"":""" + "08:00:00" + """}", Encoding.UTF8, "application/json")).Result.Content.ReadAsStringAsync.Result
                    If Not String.IsNullOrEmpty(serviceResponse) Then
                        Return "ok"
                    Else

                        Return serviceResponse
                    End If
                End If
            End Using
        Catch ex As Exception
            HandleHttpException(ex)
        End Try

        Return ""
    End Function
    <Extension>
    Public Function GetArpFile(OwinManager As OwinManager, requestId As String) As String
        Dim hc As New HttpClient()
        hc.BaseAddress = New Uri(NetworkHelper.GetIpAddress(AppConfiguration.GetInstance().ServerAddress, AppConfiguration.GetInstance().WebServicePort, "http"))
        Try

            Dim serviceResponse As String
            serviceResponse = hc.GetStringAsync("/api/v3/proof/local").Result
            If Not String.IsNullOrEmpty(serviceResponse) Then
                Dim packageDetails As Object = JsonConvert.DeserializeObject(Of ExpandoObject)(serviceResponse)
                ' A reply without a payload member makes the late-bound read throw, so the method
                ' falls through to its empty-string result.
                Return packageDetails.payload
            Else

                Return serviceResponse
            End If
        Catch ex As Exception
            ' Although this is a local call, its exceptions still increment CloudServiceFailCount
            ' through HandleHttpException.
            HandleHttpException(ex)
        End Try
        hc.Dispose()

        Return ""
    End Function

    Public Function CreateUri(url As String) As Object
        Dim b As New UriBuilder
        If Not url.Contains("updates.example") Then
            b.Host = New Uri(url).Host
            b.Scheme = New Uri(url).Scheme
            b.Port = New Uri(url).Port
        Else
            b.Host = New Uri(url).Host
            b.Scheme = New Uri(url).Scheme
            b.Port = New Uri(url).Port
        End If
        Return b.Uri
    End Function

    <Extension>
    Public Function UpdateSdcStatusOnline(OwinManager As OwinManager, status As Object) As String
        Try
            Using hc As New HttpClient()
                ' CreateUri returns Object. The late-bound assignment to BaseAddress relies on it
                ' being a Uri.
                hc.BaseAddress = CreateUri(AppConfiguration.GetInstance().CloudService)
                Dim service = AppConfiguration.GetInstance().CloudService
                CommonAPI.Debugger.Log("Cloud url: " & service)
                Dim url As String = "/api/welrovo/status"
                ' Both branches assign the same path, so the request always goes to
                ' /updater/api/welrovo/status whatever the host.
                If hc.BaseAddress.Host.Contains("updates.example") Then
                    url = "/updater/api/welrovo/status"
                Else
                    url = "/updater/api/welrovo/status"
                End If


                CommonAPI.Debugger.Log("Updating status...")
                Dim serviceResponse As String
                ' GetStringAndLogStatusCode returns an empty string for any non-200 response,
                ' which leads to the empty-string result below.
                serviceResponse = GetStringAndLogStatusCode(hc.PostAsync(url, New StringContent(JsonConvert.SerializeObject(status), Encoding.UTF8, "application/json")).Result)
                If Not String.IsNullOrEmpty(serviceResponse) Then
                    ' The body may be a JSON string wrapping an object. Removing backslashes and
                    ' trimming the outer quotes turns "{\"status\":1}" into {"status":1} before
                    ' parsing.
                    serviceResponse = serviceResponse.Replace("\", "").Trim(Chr(34))
                    Dim registerStatus As Object = JsonConvert.DeserializeObject(Of ExpandoObject)(serviceResponse.Replace("\", ""))
                    ' The status member is returned through late binding and converted to String.
                    Return registerStatus.status
                Else

                    Return serviceResponse
                End If
            End Using
        Catch ex As Exception
            ' The message is logged here before HandleHttpException adds to the failure counter.
            CommonAPI.Debugger.Log(ex.Message)
            HandleHttpException(ex)
        End Try

        Return ""
    End Function
    <Extension>
    Public Function RequestLicense(OwinManager As OwinManager, status As Object) As List(Of ExpandoObject)
        Dim hc As New HttpClient()

        ' These base-address lines sit outside the Try, so an invalid CloudService raises a
        ' UriFormatException to the caller.
        hc.BaseAddress = New Uri(AppConfiguration.GetInstance().CloudService)
        If Not hc.BaseAddress.Port = 443 Then
            hc.BaseAddress = New Uri(hc.BaseAddress.Scheme & "://" & hc.BaseAddress.Host & ":" & hc.BaseAddress.Port)
        Else
            hc.BaseAddress = New Uri("https://" + hc.BaseAddress.Host)
        End If
        Try
            Dim url As String = "/api/welrovo/licence?uid=" & AppConfiguration.GetInstance().UID & "&clientId=" & AppConfiguration.GetInstance().ClientId & "&status=" & status
            If hc.BaseAddress.Host.Contains("updates.example") Then
                url = "/updater/api/welrovo/licence?uid=" & AppConfiguration.GetInstance().UID & "&clientId=" & AppConfiguration.GetInstance().ClientId & "&status=" & status
            Else
                url = "/updater/api/welrovo/licence?uid=" & AppConfiguration.GetInstance().UID & "&clientId=" & AppConfiguration.GetInstance().ClientId & "&status=" & status
            End If
            Dim serviceResponse As String

            ' status is appended to the query with the & operator, so it is converted to its
            ' default string form.
            serviceResponse = GetStringAndLogStatusCode(hc.GetAsync(url).Result)
            If Not String.IsNullOrEmpty(serviceResponse) Then
                Dim cpCommands = JsonConvert.DeserializeObject(Of List(Of ExpandoObject))(serviceResponse)
                Return cpCommands
            Else

                Return New List(Of ExpandoObject)
            End If
        Catch ex As Exception
            HandleHttpException(ex)
        End Try
        hc.Dispose()

        Return New List(Of ExpandoObject)
    End Function

    ''' <summary>
    ''' Empty means the primary CloudService is in use. GetSafeCloudUrl sets this value when it
    ''' switches to a backup.
    ''' </summary>
    Public Property CurrentControlPanelCloudServer As String = ""

    ''' <summary>
    ''' GetSafeCloudUrl picks the cloud base URL for the control-panel calls. It reads the shared
    ''' failure counters, may advance to the next backup link, and otherwise keeps whichever server
    ''' was chosen last.
    ''' </summary>
    Public Function GetSafeCloudUrl() As String
        Dim service = AppConfiguration.GetInstance().CloudService
        ' Either counter reaching 5 moves to the next backup link and resets both counters to 0. A
        ' switch therefore needs five fresh failures each time.
        If CloudServiceFailCount >= 5 Or WebHelper.FailedRequestCount >= 5 Then
            CommonAPI.Debugger.Log("Trying to connect to next available cloud server...")
            ' Each switch asks the configuration for the next backup link. The order of those
            ' links is decided inside AppConfiguration.
            service = AppConfiguration.GetInstance().GetNextCloudBackupLink()
            If Not String.IsNullOrEmpty(service) Then
                CommonAPI.Debugger.Log("Setting up host: " & service)
                CurrentControlPanelCloudServer = service
                ' A user notification is raised only when an actual backup link was found.
                NotificationsController.Notify("Switching to backup cloud server.", "WelroVo")
            Else
                CurrentControlPanelCloudServer = ""
                CommonAPI.Debugger.Log("No alternate cloud urls found.")
            End If
            ' Both counters are cleared even when no backup exists. The primary is then retried
            ' until five new failures accumulate.
            WebHelper.FailedRequestCount = 0
            CloudServiceFailCount = 0
        Else
            ' Without a switch, the previously selected backup stays in use across calls until the
            ' next threshold is reached.
            service = CurrentControlPanelCloudServer
        End If
        ' An empty value means no backup is active, so the primary CloudService is used.
        If String.IsNullOrEmpty(service) Then
            service = AppConfiguration.GetInstance().CloudService
        End If
        Return service
    End Function
    <Extension>
    Public Function GetControlPanelCommands(OwinManager As OwinManager, status As Object) As List(Of ExpandoObject)
        Try
            Using hc As New HttpClient()
                ' The server is chosen before each request, so failures counted by earlier calls
                ' can redirect this one.
                Dim service = GetSafeCloudUrl()

                hc.BaseAddress = New Uri(service)
                If Not hc.BaseAddress.Port = 443 Then
                    hc.BaseAddress = New Uri(hc.BaseAddress.Scheme & "://" & hc.BaseAddress.Host & ":" & hc.BaseAddress.Port)
                Else
                    hc.BaseAddress = New Uri("https://" + hc.BaseAddress.Host)
                End If


                Dim url As String = "/api/welrovo/controlpanel/commands?uid=" & AppConfiguration.GetInstance().UID & "&clientId=" & AppConfiguration.GetInstance().ClientId & "&status=" & status
                If hc.BaseAddress.Host.Contains("updates.example") Then
                    url = "/updater/api/welrovo/controlpanel/commands?uid=" & AppConfiguration.GetInstance().UID & "&clientId=" & AppConfiguration.GetInstance().ClientId & "&status=" & status
                Else
                    url = "/updater/api/welrovo/controlpanel/commands?uid=" & AppConfiguration.GetInstance().UID & "&clientId=" & AppConfiguration.GetInstance().ClientId & "&status=" & status
                End If
                Dim serviceResponse As String

                ' The response is read directly instead of through GetStringAndLogStatusCode, so
                ' the body is read even for error statuses.
                Dim res As HttpResponseMessage = hc.GetAsync(url).Result
                serviceResponse = res.Content.ReadAsStringAsync.Result
                ' A 200 with an empty body returns an empty list without counting a failure. Only
                ' a non-200 status increments CloudServiceFailCount below.
                If Not String.IsNullOrEmpty(serviceResponse) And res.StatusCode = HttpStatusCode.OK Then
                    Return JsonConvert.DeserializeObject(Of List(Of ExpandoObject))(serviceResponse)
                Else
                    If Not res.StatusCode = HttpStatusCode.OK Then
                        CloudServiceFailCount += 1
                    End If

                    Return New List(Of ExpandoObject)
                End If
            End Using
        Catch ex As Exception
            HandleHttpException(ex)
        End Try

        Return New List(Of ExpandoObject)
    End Function
    <Extension>
    Public Function UpdateControlPanelCommandsStatus(OwinManager As OwinManager, id As Integer, status As Integer) As List(Of ExpandoObject)
        Try
            Using hc As New HttpClient()
                Dim service = GetSafeCloudUrl()
                hc.BaseAddress = New Uri(service)
                If Not hc.BaseAddress.Port = 443 Then
                    hc.BaseAddress = New Uri(hc.BaseAddress.Scheme & "://" & hc.BaseAddress.Host & ":" & hc.BaseAddress.Port)
                Else
                    hc.BaseAddress = New Uri("https://" + hc.BaseAddress.Host)
                End If

                Dim url As String = "/api/welrovo/controlpanel/commands/update?uid=" & AppConfiguration.GetInstance().UID & "&clientId=" & AppConfiguration.GetInstance().ClientId & "&status=" & status & "&id=" & id
                ' The /updater prefix is added only for a host containing this marker. Any other
                ' host gets the path without the prefix.
                If hc.BaseAddress.Host.Contains("updates.example") Then
                    url = "/updater/api/welrovo/controlpanel/commands/update?uid=" & AppConfiguration.GetInstance().UID & "&clientId=" & AppConfiguration.GetInstance().ClientId & "&status=" & status & "&id=" & id
                End If
                Dim serviceResponse As String
                ' The POST has no body, so all the data travels in the query string.
                serviceResponse = GetStringAndLogStatusCode(hc.PostAsync(url, Nothing).Result)
                If Not String.IsNullOrEmpty(serviceResponse) Then
                    Return JsonConvert.DeserializeObject(Of List(Of ExpandoObject))(serviceResponse)
                Else

                    Return New List(Of ExpandoObject)
                End If
            End Using
        Catch ex As Exception
            HandleHttpException(ex)
        End Try

        Return New List(Of ExpandoObject)
    End Function
    <Extension>
    Public Function GetSdcOptions(OwinManager As OwinManager, status As Object) As List(Of ExpandoObject)
        Try
            Using hc As New HttpClient()
                Dim service = GetSafeCloudUrl()
                hc.BaseAddress = New Uri(service)
                If Not hc.BaseAddress.Port = 443 Then
                    hc.BaseAddress = New Uri(hc.BaseAddress.Scheme & "://" & hc.BaseAddress.Host & ":" & hc.BaseAddress.Port)
                Else
                    hc.BaseAddress = New Uri("https://" + hc.BaseAddress.Host)
                End If

                Dim url As String = "/api/welrovo/options?uid=" & AppConfiguration.GetInstance().UID & "&clientId=" & AppConfiguration.GetInstance().ClientId & "&status=" & status
                ' The prefix is used for the marker host or the fixed address in this condition.
                ' Every other host gets the plain path.
                If hc.BaseAddress.Host.Contains("updates.example") Or hc.BaseAddress.Host.Contains("203.0.113.22") Then
                    url = "/updater/api/welrovo/options?uid=" & AppConfiguration.GetInstance().UID & "&clientId=" & AppConfiguration.GetInstance().ClientId & "&status=" & status
                End If
                Dim serviceResponse As String
                serviceResponse = GetStringAndLogStatusCode(hc.GetAsync(url).Result)
                If Not String.IsNullOrEmpty(serviceResponse) Then
                    Return JsonConvert.DeserializeObject(Of List(Of ExpandoObject))(serviceResponse)
                Else
                    Return New List(Of ExpandoObject)
                End If
            End Using
        Catch ex As Exception
            HandleHttpException(ex)
        End Try

        Return New List(Of ExpandoObject)
    End Function
    <Extension>
    Public Function GetStringAndLogStatusCode(httpResponse As HttpResponseMessage) As String
        Dim response As String = ""

        Try
            ' Only exactly 200 yields a body. A 201 or 204 is treated like an error and also
            ' increments CloudServiceFailCount.
            If httpResponse.StatusCode = HttpStatusCode.OK Then
                response = httpResponse.Content.ReadAsStringAsync.Result
                httpResponse.Dispose()
            Else
                ' A 503 and every other non-200 status both add one to the counter. They differ
                ' only in the log text.
                If httpResponse.StatusCode = HttpStatusCode.ServiceUnavailable Then
                    CloudServiceFailCount += 1
                    CommonAPI.Debugger.Log("Failed connecting to Nimbus cloud... Status 503")
                    ' Above 10 failures this only logs. Switching servers happens in
                    ' GetSafeCloudUrl.
                    If CloudServiceFailCount > 10 Then
                        CommonAPI.Debugger.Log("Trying to reconnect to cloud server....")
                    End If
                Else
                    CloudServiceFailCount += 1
                    CommonAPI.Debugger.Log("Failed connecting to Nimbus cloud... Status: " & httpResponse.StatusCode)
                End If
            End If
            ' Disposing here also covers the non-200 path, where the body is never read.
            httpResponse.Dispose()
        Catch ex As Exception
            CommonAPI.Debugger.Log("Failed connecting to Nimbus cloud... Error: " & ex.Message)
        End Try

        Try
            ' RequestMessage is read after disposal, so this logging sits in its own Try and
            ' cannot affect the returned body.
            CommonAPI.Debugger.Log("Http response from " & httpResponse.RequestMessage.RequestUri.ToString & " status: " & httpResponse.StatusCode)
        Catch
        End Try
        ' A null response makes the first Try throw. The method then still returns the initial
        ' empty string.
        Return response
    End Function

    ''' <summary>
    ''' Non-200 responses and HandleHttpException both increment this. GetSafeCloudUrl resets it to
    ''' 0 when it switches server.
    ''' </summary>
    Public Property CloudServiceFailCount As Integer = 0

    <Extension>
    Public Sub HandleHttpException(ext As Exception)
        Try
            Debug.WriteLine(ext.GetType().ToString())
            ' The type is compared exactly, so subclasses of HttpRequestException do not match.
            ' Failures thrown through .Result arrive as AggregateException and take the second
            ' branch.
            If ext.GetType() = GetType(HttpRequestException) Then
                CloudServiceFailCount += 1
            ElseIf ext.GetType() = GetType(AggregateException) Then
                ' Up to two levels of inner exception messages are written to debug output, and
                ' nothing deeper.
                Dim ae = DirectCast(ext, AggregateException)
                Dim t = ae.Flatten()
                Debug.WriteLine(t.Message)
                If Not ae.InnerException Is Nothing Then
                    Debug.WriteLine(ae.InnerException.Message)
                    If Not ae.InnerException.InnerException Is Nothing Then
                        Debug.WriteLine(ae.InnerException.InnerException.Message)
                    End If
                End If
            End If
            ' Every exception adds one here. A direct HttpRequestException has already added one
            ' above, so it counts as two toward the threshold of 5 in GetSafeCloudUrl.
            CloudServiceFailCount += 1
        Catch
        End Try
    End Sub
    <Extension>
    Public Function UpdateCPCommandStatus(OwinManager As OwinManager, cmd As ExpandoObject, status As Integer) As List(Of ExpandoObject)
        Try
            Using hc As New HttpClient()
                Dim service = GetSafeCloudUrl()
                hc.BaseAddress = New Uri(service)
                If Not hc.BaseAddress.Port = 443 Then
                    hc.BaseAddress = New Uri(hc.BaseAddress.Scheme & "://" & hc.BaseAddress.Host & ":" & hc.BaseAddress.Port)
                Else
                    hc.BaseAddress = New Uri("https://" + hc.BaseAddress.Host)
                End If

                Dim url As String = "/api/welrovo/controlpanel/commands/result"
                ' Both branches assign the /updater path, so every host receives the same result
                ' path.
                If hc.BaseAddress.Host.Contains("updates.example") Then
                    url = "/updater/api/welrovo/controlpanel/commands/result"
                Else
                    url = "/updater/api/welrovo/controlpanel/commands/result"
                End If
                Dim result As Object = New ExpandoObject
                result.status = status
                result.result = CObj(cmd).result
                ' The caller's ExpandoObject itself is modified, so the caller sees the new status
                ' on its own command object after the call.
                CObj(cmd).status = status
                Dim serviceResponse As String
                ' The command is posted as a one-element JSON array with indented formatting.
                serviceResponse = GetStringAndLogStatusCode(hc.PostAsync(url, New StringContent(JsonConvert.SerializeObject((New ExpandoObject() {cmd}).ToList(), Formatting.Indented), Encoding.UTF8, "application/json")).Result)
                If Not String.IsNullOrEmpty(serviceResponse) Then
                    Return JsonConvert.DeserializeObject(Of List(Of ExpandoObject))(serviceResponse)
                Else

                    Return New List(Of ExpandoObject)
                End If
            End Using
        Catch ex As Exception
            HandleHttpException(ex)
        End Try

        Return New List(Of ExpandoObject)
    End Function
    <Extension>
    Public Function UpdateSdcOptionsStatus(OwinManager As OwinManager, id As Integer, status As Integer) As List(Of ExpandoObject)
        Try
            Using hc As New HttpClient()
                Dim service = GetSafeCloudUrl()
                hc.BaseAddress = New Uri(service)

                If Not hc.BaseAddress.Port = 443 Then
                    hc.BaseAddress = New Uri(hc.BaseAddress.Scheme & "://" & hc.BaseAddress.Host & ":" & hc.BaseAddress.Port)
                Else
                    hc.BaseAddress = New Uri("https://" + hc.BaseAddress.Host)
                End If

                Dim url As String = "/api/welrovo/options/update?uid=" & AppConfiguration.GetInstance().UID & "&clientId=" & AppConfiguration.GetInstance().ClientId & "&status=" & status & "&id=" & id
                ' Here the non-marker branch restores the plain /api path, so only the marker host
                ' gets the /updater prefix.
                If hc.BaseAddress.Host.Contains("updates.example") Then
                    url = "/updater/api/welrovo/options/update?uid=" & AppConfiguration.GetInstance().UID & "&clientId=" & AppConfiguration.GetInstance().ClientId & "&status=" & status & "&id=" & id
                Else
                    url = "/api/welrovo/options/update?uid=" & AppConfiguration.GetInstance().UID & "&clientId=" & AppConfiguration.GetInstance().ClientId & "&status=" & status & "&id=" & id
                End If
                Dim serviceResponse As String
                serviceResponse = GetStringAndLogStatusCode(hc.PostAsync(url, Nothing).Result)
                If Not String.IsNullOrEmpty(serviceResponse) Then
                    Dim cmd = JsonConvert.DeserializeObject(Of ExpandoObject)(serviceResponse)
                    ' The response is a single object, wrapped into a list so the return type
                    ' matches the other cloud calls.
                    Return (New ExpandoObject() {cmd}).ToList()
                Else

                    Return New List(Of ExpandoObject)
                End If
            End Using
        Catch ex As Exception
            HandleHttpException(ex)
        End Try

        Return New List(Of ExpandoObject)
    End Function
    <Extension>
    Public Function CheckVersion(OwinManager As OwinManager, status As Object) As String
        Try
            Using hc As New HttpClient()
                hc.BaseAddress = New Uri(AppConfiguration.GetInstance().CloudService)
                hc.BaseAddress = New Uri(hc.BaseAddress.Scheme & "://" + hc.BaseAddress.Host)

                Dim url As String = "/api/welrovo/status"
                If hc.BaseAddress.Host.Contains("updates.example") Then
                    url = "/updater/api/welrovo/status"
                Else
                    url = "/updater/api/welrovo/status"
                End If
                Dim serviceResponse As String
                serviceResponse = GetStringAndLogStatusCode(hc.PostAsync(url, New StringContent(JsonConvert.SerializeObject(status), Encoding.UTF8, "application/json")).Result)
                If Not String.IsNullOrEmpty(serviceResponse) Then
                    ' Backslashes are removed before parsing, so an escaped JSON string body can
                    ' be read as an object. The outer quotes are not trimmed here.
                    Dim registerStatus As Object = JsonConvert.DeserializeObject(Of ExpandoObject)(serviceResponse.Replace("\", ""))
                    Return registerStatus.payload
                Else
                    Return serviceResponse
                End If
            End Using

        Catch ex As Exception
            HandleHttpException(ex)
        End Try

        Return ""
    End Function
    <Extension>
    Public Function GetReadmeFile(OwinManager As OwinManager, fileVersion As String) As String
        Dim url As String = AppConfiguration.GetInstance().CloudService
        If url.Contains("/updater") Then
            url = url.Replace("/updater", "")
            Dim helper As New WebHelper(WebHelper.ProjectType.Updater, False)
            Return helper.GetString(url, "/updater/api/file/versioninfo?project=WebCoreHost&clientId=1&version=" & fileVersion & "", "")
        Else
            Dim helper As New WebHelper(WebHelper.ProjectType.Updater, False)
            ' Without the /updater segment, the plain /api/file/versioninfo path is used on the
            ' unchanged CloudService URL.
            Return helper.[Get](Of String)(url, "/api/file/versioninfo?project=WebCoreHost&clientId=1&version=" & fileVersion, "")
        End If

    End Function

End Module
