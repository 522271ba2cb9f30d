' Reads invoice JSON files from a per-UID import folder, posts each one to the SDC invoices
' endpoint, and writes every reply to the matching export folder. A second class fetches a
' fiscalized invoice and its audit file and posts both to a cloud backup endpoint. In the first
' flow, FiscalMiddlewareDataSource builds the queue from the import files and maps each queued
' object to the file it came from. Work rebuilds that queue when the refresh interval has passed
' and no run is under way, then drains it with GetNext and calls Fiscalize on each item. The
' Fiscalized list lets Work tell later refreshes which files to skip. InvoiceBackupWorker.Process
' chains GetInvoice, GetAuditFile and Backup.
Imports System.Dynamic
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json

Public Class FiscalMiddleware
    Implements IServiceWorker(Of Dynamic.ExpandoObject)

    ''' <summary>
    ''' Owns the queue of parsed import files, together with the file path and skip list that Work
    ''' reads back while draining it.
    ''' </summary>
    Public Class FiscalMiddlewareDataSource
        Implements IServiceDataSource(Of Dynamic.ExpandoObject)

        Public Property Worker As IServiceWorker(Of Dynamic.ExpandoObject) Implements IServiceDataSource(Of ExpandoObject).Worker
        Public Property RefreshInterval As TimeSpan Implements IServiceDataSource(Of ExpandoObject).RefreshInterval
        Public Property PreviousRefresh As DateTime Implements IServiceDataSource(Of ExpandoObject).PreviousRefresh
        Public Property DataSource As IList Implements IServiceDataSource(Of ExpandoObject).DataSource
        Private Property IServiceDataSource_Worker As IServiceWorker Implements IServiceDataSource.Worker
        Private Property CheckInterval As TimeSpan
        ''' <summary>The import file each queued item was read from.</summary>
        Public Property ImportFiles As New Dictionary(Of ExpandoObject, String)
        ''' <summary>
        ''' Import files that were fiscalized but are still there, as their reply could not be saved
        ''' or they could not be deleted. While the service runs they are not queued again, so none
        ''' is fiscalized twice.
        ''' </summary>
        Public Property Fiscalized As New List(Of String)

        Public Sub New(ByVal FileCheckInterval As TimeSpan)
            CheckInterval = FileCheckInterval
            ' The refresh interval is fixed at 30 seconds. The constructor argument only sets
            ' CheckInterval.
            RefreshInterval = TimeSpan.FromSeconds(30)
        End Sub

        ''' <summary>
        ''' Creates the Export and Import subfolders for the configured UID. Errors are swallowed,
        ''' so if the Import folder still does not exist, Directory.GetFiles in GetDataSource throws
        ''' to its caller.
        ''' </summary>
        Public Sub CheckFolders()
            Try
                If Not Directory.Exists(AppConfiguration.GetInstance.FiscalMiddleWarePath & "\Export\" & AppConfiguration.GetInstance.UID & "\") Then
                    Directory.CreateDirectory(AppConfiguration.GetInstance.FiscalMiddleWarePath & "\Export\" & AppConfiguration.GetInstance.UID & "\")
                End If
                If Not Directory.Exists(AppConfiguration.GetInstance.FiscalMiddleWarePath & "\Import\" & AppConfiguration.GetInstance.UID & "\") Then
                    Directory.CreateDirectory(AppConfiguration.GetInstance.FiscalMiddleWarePath & "\Import\" & AppConfiguration.GetInstance.UID & "\")
                End If
            Catch ex As Exception

            End Try
        End Sub

        Public Function GetDataSource() As IList Implements IServiceDataSource(Of ExpandoObject).GetDataSource
            ' Each refresh replaces the queue. Items not yet taken are dropped, but they come back
            ' because import files are deleted only once their reply is saved.
            DataSource = New List(Of Dynamic.ExpandoObject)
            ImportFiles.Clear()

            ' A refresh queues at most 50000 files, newest last write time first. For example,
            ' files written at 10:00, 10:05 and 10:02 are queued in the order 10:05, 10:02, 10:00.
            Dim iLimit = 50000
            Dim iOffset = 0
            CheckFolders()
            Dim allFiles = Directory.GetFiles(AppConfiguration.GetInstance.FiscalMiddleWarePath & "\Import\" & AppConfiguration.GetInstance.UID & "\", "*.json")
            Dim files = allFiles.OrderByDescending(Function(z) New FileInfo(z).LastWriteTime).ToArray.Skip(iOffset).Take(iLimit).ToArray
            For Each jsonFile As String In files
                ' The full path from GetFiles is compared with the path Work stored, so the same
                ' file is matched on every refresh.
                If Fiscalized.Contains(jsonFile) Then Continue For
                ' A malformed file is logged and left where it is; the others are still queued.
                Try
                    ' The file must hold a JSON object. Any other top-level value fails the
                    ' dictionary cast below, and the Catch logs it.
                    Dim fileContent As Object = JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(File.ReadAllText(jsonFile))
                    ' The prefixed number is what gets sent for fiscalization. A null or missing
                    ' invoiceNumber is left as it is.
                    If CType(fileContent, IDictionary(Of String, Object)).ContainsKey("invoiceNumber") AndAlso fileContent.invoiceNumber IsNot Nothing Then fileContent.invoiceNumber = "WelroVo-" & fileContent.invoiceNumber
                    DataSource.Add(fileContent)
                    ' The key is the object instance itself. Work looks up the file with the same
                    ' instance that GetNext hands out.
                    ImportFiles(fileContent) = jsonFile
                Catch ex As Exception
                    NetworkWorker.GetInstance.Log("Import file " & jsonFile & " skipped: " & ex.Message)
                End Try
            Next
            Return DataSource
        End Function

        ''' <summary>
        ''' Takes items from the front, so they are processed in queue order. Returning Nothing on
        ''' an empty queue is what ends the loop in Work.
        ''' </summary>
        Public Function GetNext(Of T)() As T Implements IServiceDataSource.GetNext
            If DataSource.Count > 0 Then
                Dim returnValue As T = DataSource.Item(0)
                DataSource.RemoveAt(0)
                Return returnValue
            End If
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Runtime state is kept out of JSON serialization, while Enabled and IsAvailable are still
    ''' written.
    ''' </summary>
    <JsonIgnore>
    Public Property DataSource As IServiceDataSource Implements IServiceWorker(Of ExpandoObject).DataSource
    <JsonIgnore>
    Public Property IsRunning As Boolean Implements IServiceWorker(Of ExpandoObject).IsRunning
    <JsonIgnore>
    Public Property access_token As String = "" Implements IServiceWorker(Of ExpandoObject).access_token

    Public Property Enabled As Boolean Implements IServiceWorker(Of ExpandoObject).Enabled

    Public Property IsAvailable As Boolean Implements IServiceWorker(Of ExpandoObject).IsAvailable

    Public Sub New(ByVal fileCheckInterval As TimeSpan)
        DataSource = New FiscalMiddlewareDataSource(fileCheckInterval)
    End Sub

    ''' <summary>
    ''' Posts the item as JSON and returns the parsed reply, whether or not the invoice was
    ''' fiscalized. A reply holding an mrc key counts as fiscalized. It returns Nothing when the
    ''' request, the parsing or the notification throws.
    ''' </summary>
    Private Function Fiscalize(request As Dynamic.ExpandoObject) As Dynamic.ExpandoObject
        Dim sdcClient = New HttpClient
        Try
            sdcClient.BaseAddress = New Uri(Common.GetSDCUri)
            sdcClient.DefaultRequestHeaders.UserAgent.Add(New Headers.ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance.Version))

            Dim json = JsonConvert.SerializeObject(request, Formatting.Indented)

            ' Blocks on the request and reads the body for any HTTP status. A connection failure
            ' throws, so Nothing is returned and the import file stays for the next refresh.
            Dim response = sdcClient.PostAsync("/api/v3/invoices", New StringContent(json, Encoding.UTF8, "application/json")).Result.Content.ReadAsStringAsync().Result
            If response IsNot Nothing Then
                Dim result As Object = JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(response)
                If result IsNot Nothing Then
                    If CType(result, IDictionary(Of String, Object)).ContainsKey("mrc") Then
                        NetworkWorker.GetInstance.Notify("Successfully fiscalized imported invoice " & result.invoiceNumber & ".")
                    Else
                        ' A reply that has neither an mrc nor a Message member throws on this
                        ' late-bound access. It is then treated like no reply.
                        NetworkWorker.GetInstance.Notify("There was an error with imported invoice " & result.Message & ".")
                    End If
                Else
                    NetworkWorker.GetInstance.Notify("Error while fiscalizing imported invoice.")
                End If
                Return CType(result, Dynamic.ExpandoObject)
            End If
        Catch ex As Exception
        End Try
        sdcClient.Dispose()
        Return Nothing
    End Function

    Public Sub Work() Implements IServiceWorker(Of ExpandoObject).Work
        ' The queue is rebuilt only when no run is under way, so a refresh never replaces items
        ' that an unfinished run still holds.
        If DataSource.PreviousRefresh < Now() - DataSource.RefreshInterval And Not IsRunning Then
            DataSource.GetDataSource()
        End If

        If DataSource.DataSource.Count > 0 Then
            Try
                ' IsRunning stays True if an exception ends the loop with items left. The next
                ' Work call then skips the refresh and keeps draining the same queue.
                IsRunning = True
                Dim item As Object = DataSource.GetNext(Of Dynamic.ExpandoObject)()
                Do While item IsNot Nothing
                    Dim response As Object = Fiscalize(item)
                    ' When there is no reply, the item leaves the queue but its file stays, so the
                    ' next refresh queues it again.
                    If response IsNot Nothing Then
                        Dim importFile = CType(DataSource, FiscalMiddlewareDataSource).ImportFiles(item)
                        Try
                            If Not Directory.Exists(AppConfiguration.GetInstance().FiscalMiddleWarePath & "\Export\" & AppConfiguration.GetInstance().UID & "\") Then
                                Directory.CreateDirectory(AppConfiguration.GetInstance().FiscalMiddleWarePath & "\Export\" & AppConfiguration.GetInstance().UID & "\")
                            End If
                            Dim replyJson As String
                            replyJson = JsonConvert.SerializeObject(response, Formatting.Indented)
                            ' A fiscalized reply is saved as <invoiceNumber>.json. Any other reply
                            ' is saved as <requestId>_error.json. Path.GetFileName strips any folder
                            ' parts from either.
                            If CType(response, IDictionary(Of String, Object)).ContainsKey("mrc") Then
                                ' For example, a reply with invoiceNumber AB-12-34 is saved as
                                ' Export\<UID>\AB-12-34.json, and an error reply for requestId r1
                                ' is saved as r1_error.json. An item without a requestId throws
                                ' here and ends up in the Catch below.
                                File.WriteAllText(AppConfiguration.GetInstance().FiscalMiddleWarePath & "\Export\" & AppConfiguration.GetInstance().UID & "\" & Path.GetFileName(response.invoiceNumber) & ".json", replyJson)
                            Else
                                File.WriteAllText(AppConfiguration.GetInstance().FiscalMiddleWarePath & "\Export\" & AppConfiguration.GetInstance().UID & "\" & Path.GetFileName(item.requestId) & "_error.json", replyJson)
                            End If
                            ' The file the item was read from goes only once its reply is saved.
                            File.Delete(importFile)
                        Catch ex As Exception
                            ' Kept, with the reply in the log, and not queued again.
                            CType(DataSource, FiscalMiddlewareDataSource).Fiscalized.Add(importFile)
                            NetworkWorker.GetInstance.Log("Error while saving the reply to " & importFile & ": " & ex.Message & " " & JsonConvert.SerializeObject(response))
                        End Try
                    End If
                    item = DataSource.GetNext(Of Dynamic.ExpandoObject)()
                Loop
            Catch ex As Exception

            End Try
            ' IsRunning is cleared only when the queue is really empty. This allows the refresh
            ' check above to run on the next call.
            If DataSource.DataSource.Count = 0 Then IsRunning = False
        Else
            IsRunning = False
        End If
    End Sub

    ''' <summary>
    ''' Both Complete overloads have empty bodies, so they return False.
    ''' </summary>
    Public Function Complete(Item As Dynamic.ExpandoObject) As Boolean Implements IServiceWorker(Of ExpandoObject).Complete
    End Function

    Public Function Complete() As Boolean Implements IServiceWorker(Of ExpandoObject).Complete
    End Function
End Class

''' <summary>
''' Backs up one invoice by reading it and its audit file from the SDC and posting them together to
''' the cloud.
''' </summary>
Public Class InvoiceBackupWorker
    Implements IServiceFinalizer(Of String)

    Public Function Process(invoiceId As String) As String Implements IServiceFinalizer(Of String).Process
        ' With cloud backup off, the Boolean False is converted to the String result "False".
        ' Otherwise the function ends without a Return and yields Nothing.
        If AppConfiguration.GetInstance().UserSettings.CloudBackupEnabled = False Then Return False
        ' Either value can be Nothing here. Backup then drops the request when the invoice is
        ' missing.
        Dim invoice = GetInvoice(invoiceId)
        Dim audit = GetAuditFile(invoiceId)

        Backup(invoice, audit)
    End Function

    ''' <summary>
    ''' Reads one invoice from the SDC. GetStringAsync throws on an error status, so that case, like
    ''' any other failure, returns Nothing.
    ''' </summary>
    Public Function GetInvoice(invoiceId As String) As Dynamic.ExpandoObject
        Dim client = New HttpClient
        client.BaseAddress = New Uri(Common.GetSDCUri())

        Try
            client.DefaultRequestHeaders.UserAgent.Add(New Headers.ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance().Version))
            Dim json = client.GetStringAsync("/api/v3/invoices/" & invoiceId).Result
            If json IsNot Nothing Then
                Dim response = JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(json)
                If response IsNot Nothing Then
                    Return response
                End If
            End If
        Catch ex As Exception

        End Try

        client.Dispose()

        Return Nothing
    End Function

    Public Function GetAuditFile(invoiceId As String) As Dynamic.ExpandoObject
        Dim client = New HttpClient
        ' Leading and trailing slashes are trimmed from the SDC URI, so a value ending in :8888/
        ' becomes one ending in :8888.
        client.BaseAddress = New Uri(Common.GetSDCUri.Trim("/"))

        Try
            client.DefaultRequestHeaders.UserAgent.Add(New Headers.ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance().Version))
            Dim uid = AppConfiguration.GetInstance.UID
            ' Sends a POST with no body. The invoice id goes in the fileName query value, and the
            ' body is parsed whatever the status code.
            Dim response = client.PostAsync("/api/v3/audit/get?fileName=" & invoiceId & "&uid=" & uid, Nothing).Result
            If response IsNot Nothing Then
                Dim result = JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(response.Content.ReadAsStringAsync().Result)
                If result IsNot Nothing Then
                    If result IsNot Nothing Then
                        Return result
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        client.Dispose()

        Return Nothing
    End Function
    ''' <summary>
    ''' When the cloud URI contains /updater, the base becomes https plus its host and /updater
    ''' moves into the request path. A relative path that starts with a slash replaces the base
    ''' address's own path. For example, the request then goes to /updater/api/invoices/backup.
    ''' </summary>
    Public Sub PostInvoice(invoiceId As String, url As String)
        Dim client = New HttpClient
        Dim cloudUri As String = Common.GetCloudUri()
        Dim apiRootPath As String = ""
        If cloudUri.Contains("/updater") Then
            apiRootPath = "/updater"
            client.BaseAddress = New Uri("https://" + (New Uri(cloudUri)).Host)
        Else
            client.BaseAddress = New Uri(cloudUri)
        End If

        Try
            client.DefaultRequestHeaders.UserAgent.Add(New Headers.ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance().Version))
            Dim request As New QrCodeRequest()
            request.FiscalId = invoiceId
            Dim idParts = invoiceId.Split("-")
            ' The UID is filled only for ids with exactly three dash-separated parts. For example,
            ' AAAA-BBBB-12 gives AAAA, while AAAA-12 leaves it unset.
            If idParts.Length = 3 Then
                request.UID = idParts(0)
            End If
            request.VerificationUrl = url
            Dim response = client.PostAsync(apiRootPath + "/api/invoices/backup", New StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json")).Result
        Catch ex As Exception

        End Try
        client.Dispose()
    End Sub
    ''' <summary>
    ''' Uses the same endpoint and /updater handling as PostInvoice, but sends the given object as
    ''' the body. The response is not read, and every error is swallowed.
    ''' </summary>
    Public Sub PostAudit(audit As Object, url As String)
        Dim client = New HttpClient
        Dim cloudUri As String = Common.GetCloudUri()
        Dim apiRootPath As String = ""
        If cloudUri.Contains("/updater") Then
            apiRootPath = "/updater"
            client.BaseAddress = New Uri("https://" + (New Uri(cloudUri)).Host)
        Else
            client.BaseAddress = New Uri(cloudUri)
        End If

        Try
            client.DefaultRequestHeaders.UserAgent.Add(New Headers.ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance().Version))
            Dim response = client.PostAsync(apiRootPath + "/api/invoices/backup", New StringContent(JsonConvert.SerializeObject(audit), Encoding.UTF8, "application/json")).Result
        Catch ex As Exception

        End Try
        client.Dispose()
    End Sub

    ''' <summary>
    ''' Sends invoice, audit and invoiceNumber as one object. If invoice is Nothing, reading
    ''' invoiceNumber throws and the outer Catch drops the backup, so nothing is posted.
    ''' </summary>
    Public Sub Backup(invoice As Object, audit As Object)
        Try
            Dim request As Object = New Dynamic.ExpandoObject()
            request.invoice = invoice
            request.audit = audit
            request.invoiceNumber = invoice.invoiceNumber

            Try
                PostAudit(request, "")
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The parameterless overload always returns Nothing.
    ''' </summary>
    Public Function Process() As String Implements IServiceFinalizer(Of String).Process
        Return Nothing
    End Function
End Class
