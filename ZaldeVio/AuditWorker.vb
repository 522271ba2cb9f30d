' Pulls invoice records from the SDC web service into a queue, then sends them one per call. Each
' item either has its audit JSON copied into a local folder and is marked status 4 on the service,
' or the service is asked to upload it. Work refreshes the queue only when the audit interval has
' passed and the queue is empty, then calls PostNextAuditPackage every 3 seconds until the queue
' is empty or a call throws. The first item of a run triggers a proof request that can write an
' .arp file. IsRunning carries a run across calls, and uploaded items go through the PostScripts
' finalizers.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json

Public Class AuditWorker
    Implements IServiceWorker(Of InvoiceDbItem)

    ''' <summary>
    ''' Finalizers run in list order for each uploaded item; the constructor adds the QR shortener
    ''' first and the backup worker second.
    ''' </summary>
    <JsonIgnore> Public Property PostScripts As New List(Of IServiceFinalizer(Of String))
    <JsonIgnore> Public Property DataSource As IServiceDataSource Implements IServiceWorker(Of InvoiceDbItem).DataSource
    <JsonIgnore> Public Property IsRunning As Boolean Implements IServiceWorker(Of InvoiceDbItem).IsRunning
    <JsonIgnore> Public Property access_token As String = "" Implements IServiceWorker(Of InvoiceDbItem).access_token
    ''' <summary>
    ''' Set when a proof is requested at the start of a run, and cleared when a run ends with the
    ''' queue empty.
    ''' </summary>
    Private Property isAuditInProgress As Boolean = False
    Public Property Enabled As Boolean Implements IServiceWorker.Enabled
    ''' <summary>
    ''' Work sets this to False whenever a positive audit interval is configured.
    ''' </summary>
    Public Property IsAvailable As Boolean = True _
            Implements IServiceWorker.IsAvailable
    ''' <summary>
    ''' Runs every finalizer with the given id; an exception from one finalizer stops the rest and
    ''' reaches the caller.
    ''' </summary>
    Public Sub Complete(invoiceId As String)
        For Each pScript In PostScripts
            pScript.Process(invoiceId)
        Next
    End Sub

    ''' <summary>
    ''' The stored end date is kept on the source, but GetDataSource filters from the start date up
    ''' to the current time instead.
    ''' </summary>
    Public Sub New(from As Date, [to] As Date)
        DataSource = New AuditWorkerSource(from, [to])
        PostScripts.Add(New QrCodeShortener)
        PostScripts.Add(New InvoiceBackupWorker)
    End Sub

    Public Sub Work() Implements IServiceWorker.Work
        ' Logging failures are swallowed so they cannot abort the pass.
        Try
            If DataSource IsNot Nothing Then
                NetworkWorker.GetInstance.Log("Total audit files: " & DataSource.DataSource.Count)
                NetworkWorker.GetInstance.Log("Audit interval: " & AppConfiguration.GetInstance.AuditInterval.ToString)
            Else
                NetworkWorker.GetInstance.Log("Error. Data source is null")
            End If

        Catch ex As Exception

        End Try

        ' A zero or negative interval skips refreshing entirely, so only items already queued are
        ' sent.
        If AppConfiguration.GetInstance.AuditInterval > TimeSpan.FromSeconds(0) Then
            'if audit interval is greater then 0 – perform refresh
            IsAvailable = False
            ' An unset timestamp is backdated 20 seconds. With a 10 s interval, 20 s ≥ 10 s and
            ' the first pass refreshes at once; with a 60 s interval the first refresh comes 40 s
            ' later.
            If DataSource.PreviousRefresh = Nothing Then
                DataSource.PreviousRefresh = Now.AddSeconds(-20)
            End If

            If Now - DataSource.PreviousRefresh >= AppConfiguration.GetInstance.AuditInterval Then
                NetworkWorker.LogToFile("Refreshing data source @ AuditWorker")
                ' New invoices are fetched only once the queue is empty. The timestamp is set
                ' before fetching, so a failed fetch still waits a full interval before the next
                ' try.
                If DataSource.DataSource.Count = 0 Then
                    DataSource.PreviousRefresh = Now
                    DataSource.GetDataSource()
                    NetworkWorker.LogToFile("Data source refreshed @ AuditWorker")
                    NetworkWorker.LogToFile("Checking notify commands @ AuditWorker")
                    NetworkWorker.GetInstance.GetNotifyCommands()
                    NetworkWorker.LogToFile("Notify command check done @ AuditWorker")
                End If
            End If
        End If

        If DataSource.DataSource.Count > 0 Then
            NetworkWorker.LogToFile("Sending audit files @ AuditWorker")
            ' Each iteration removes one item. An exception ends the loop and leaves the remaining
            ' items for the next Work call.
            Do While DataSource.DataSource.Count > 0
                Try
                    ' An empty or blank path turns local audit off in the shared configuration, so
                    ' this and later items are uploaded instead of exported. A null path makes
                    ' Trim throw, which ends the loop below.
                    If String.IsNullOrEmpty(AppConfiguration.GetInstance.LocalAuditPath.Trim) Then
                        NetworkWorker.LogToFile("Invalid local audit path: " & AppConfiguration.GetInstance.LocalAuditPath)
                        AppConfiguration.GetInstance.IsLocalAudit = False
                        NetworkWorker.LogToFile("Force local audit to false. " & AppConfiguration.GetInstance.LocalAuditPath)
                    End If
                    NetworkWorker.LogToFile("IsLocalAudit: " & AppConfiguration.GetInstance.IsLocalAudit)
                    PostNextAuditPackage(AppConfiguration.GetInstance.IsLocalAudit)
                Catch ex As Exception
                    NetworkWorker.LogToFile("Error: " & ex.Message)
                    Exit Do
                End Try
                NetworkWorker.LogToFile("File sent @ AuditWorker")
                ' A 3-second pause follows each item, including the last one.
                Threading.Thread.Sleep(3000)
            Loop
        End If
        NetworkWorker.LogToFile("Worker job complete @ AuditWorker")
    End Sub

    ''' <summary>
    ''' True once the queue is drained and no audit run is in progress.
    ''' </summary>
    Public Function Complete() As Boolean Implements IServiceWorker.Complete
        Return DataSource.DataSource.Count = 0 AndAlso Not IsRunning
    End Function

    ''' <summary>
    ''' Runs each finalizer with the item's file name rather than an invoice id; exceptions
    ''' propagate to the caller.
    ''' </summary>
    Friend Function Complete(Item As InvoiceDbItem) As Boolean Implements IServiceWorker(Of InvoiceDbItem).Complete
        For Each pScript In PostScripts
            pScript.Process(Item.filename)
        Next
    End Function

    ''' <summary>
    ''' Holds the audit queue as a list of invoice records, plus the date window and the refresh
    ''' timestamp that Work reads.
    ''' </summary>
    Public Class AuditWorkerSource
        Implements IServiceDataSource(Of InvoiceDbItem)

        Friend Property Worker As IServiceWorker(Of InvoiceDbItem) Implements IServiceDataSource(Of InvoiceDbItem).Worker

        Public Property RefreshInterval As TimeSpan _
            Implements IServiceDataSource.RefreshInterval

        Public Property PreviousRefresh As DateTime _
            Implements IServiceDataSource.PreviousRefresh

        Public Property DataSource As Collections.IList _
            Implements IServiceDataSource.DataSource

        Private Property IServiceDataSource_Worker As IServiceWorker Implements IServiceDataSource.Worker

        Public Property From As Date
        Public Property [To] As Date

        Public Sub New(from As Date, [to] As Date)
            Me.From = from
            Me.To = [to]
            ' An empty list, rather than Nothing, lets Work and Complete read Count before the
            ' first refresh.
            DataSource = New List(Of InvoiceDbItem)
        End Sub

        ''' <summary>
        ''' First asks the service for status 1. Only if the queue is still empty afterwards does it
        ''' ask with -1. Both calls append into the same list and return it, so DataSource ends up
        ''' being that list.
        ''' </summary>
        Public Function GetDataSource() As IList _
            Implements IServiceDataSource.GetDataSource
            DataSource = GetNewInvoices(From, Now, 1)
            If DataSource.Count = 0 Then
                DataSource = GetNewInvoices(From, Now, -1)
            End If
            Return DataSource
        End Function

        Public Function GetNext(Of T)() As T _
            Implements IServiceDataSource.GetNext
            Return GetNextAuditPackage()
        End Function

        ''' <summary>
        ''' Takes items first-in first-out and removes the head. Nothing on an empty queue is what
        ''' PostNextAuditPackage reads as the end of a run.
        ''' </summary>
        Public Function GetNextAuditPackage()
            If DataSource.Count > 0 Then
                Dim nextPackage As InvoiceDbItem = DataSource(0)
                DataSource.RemoveAt(0)
                Return nextPackage
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Appends to the existing queue rather than replacing it. Kept items fall in the inclusive
        ''' from–to window, have status ≤ 1 and an id not already queued. Example: with id 7 queued
        ''' and a reply holding 7 and 8 in the window, only 8 is added.
        ''' </summary>
        Public Function GetNewInvoices(from As DateTime, [to] As DateTime, Optional status As Integer = -1)
            Dim sdcClient As HttpClient = NetworkWorker.GetInstance.GetSdcClient
            Try
                ' Clearing first means only this request's User-Agent and NoLog headers are sent
                ' on this client.
                sdcClient.DefaultRequestHeaders.Clear()
                If DataSource Is Nothing Then
                    DataSource = New List(Of InvoiceDbItem)
                End If
                sdcClient.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance.Version))
                sdcClient.DefaultRequestHeaders.Add("NoLog", "True")
                ' Blocks on the async call. A non-success status makes GetStringAsync throw; the
                ' catch below then logs it and returns the queue unchanged.
                Dim response = sdcClient.GetStringAsync("/api/v3/db?invoiceStatus=" & status).Result
                If response IsNot Nothing Then
                    Dim SdcItems As List(Of InvoiceDbItem) = JsonConvert.DeserializeObject(Of List(Of InvoiceDbItem))(response)
                    Dim sortedItems As New List(Of InvoiceDbItem)
                    NetworkWorker.GetInstance.Log("Audit service received number of invoices: " & SdcItems.Count)
                    If SdcItems.Count > 0 Then
                        For x = 0 To SdcItems.Count - 1
                            If x = 0 Then
                                sortedItems.Add(SdcItems(x))
                            Else
                                If sortedItems(0).ordinalNumber > SdcItems(x).ordinalNumber Then
                                    sortedItems.Insert(0, SdcItems(x))
                                End If
                            End If
                        Next
                    End If
                    For Each Item In SdcItems
                        ' The date filter uses the time of the call as its upper bound when
                        ' reached through GetDataSource.
                        If Item.dateAndTime >= from And Item.dateAndTime <= [to] And Item.status <= 1 Then
                            If Not CType(DataSource, List(Of InvoiceDbItem)).Any(Function(z) z.id = Item.id) Then
                                CType(DataSource, List(Of InvoiceDbItem)).Add(Item)
                            End If
                        End If
                    Next
                    ' The count reported is the whole queue, including items queued before this
                    ' call.
                    NetworkWorker.GetInstance.Notify("Received " & DataSource.Count & " new invoices..")
                End If
            Catch ex As Exception
                NetworkWorker.GetInstance.Log("Audit error:  " & ex.Message)
            End Try
            Return DataSource
        End Function

    End Class

    Public Function ExportAuditPackage(fileName As String, uid As String) As Integer
        Dim result As Integer = -1
        Dim audit_json = ""
        NetworkWorker.LogToFile("Checking if file exists on disk: " & AppConfiguration.GetInstance.WebServicePath & "\Audit\" & fileName & ".json")
        If IO.File.Exists(AppConfiguration.GetInstance.WebServicePath & "\Audit\" & fileName & ".json") Then
            audit_json = IO.File.ReadAllText(AppConfiguration.GetInstance.WebServicePath & "\Audit\" & fileName & ".json")
            If uid Is Nothing Then
                ' Without a uid, the text before the first dash is used: "AB12-XY-5" gives "AB12";
                ' a name without a dash goes to the configured UID's folder.
                If fileName.Contains("-") Then
                    uid = fileName.Split("-"c)(0)
                Else
                    uid = AppConfiguration.GetInstance.UID
                End If
            End If

            Dim basePath = AppConfiguration.GetInstance.LocalAuditPath
            Dim dirName = IO.Path.GetDirectoryName(basePath)
            Dim filePath = IO.Path.Combine(basePath, uid, fileName & ".json")
            ' Both conditions are evaluated. The uid subfolder is created on demand, but the base
            ' path itself must already exist.
            If IO.Directory.Exists(basePath) And AppConfiguration.GetInstance.IsLocalAudit Then
                If Not IO.Directory.Exists(IO.Path.Combine(basePath, uid)) Then
                    IO.Directory.CreateDirectory(IO.Path.Combine(basePath, uid))
                End If

                ' An existing export is never overwritten. The 0 result keeps PostNextAuditPackage
                ' from marking the invoice status 4 again.
                If Not IO.File.Exists(filePath) Then
                    IO.File.WriteAllText(filePath, audit_json)
                    result = 1
                Else
                    result = 0
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Writes the proof bytes to LocalAuditPath\UID\UID.arp and replaces any earlier file. Returns
    ''' 1 on write, 0 if replacing fails, and -1 if the base folder is missing or local audit is
    ''' off.
    ''' </summary>
    Public Function ExportArpFile(data As Byte()) As Integer
        Dim result As Integer = -1
        Dim basePath = AppConfiguration.GetInstance.LocalAuditPath
        Dim dirInfo As New IO.DirectoryInfo(basePath)
        If dirInfo.Exists And AppConfiguration.GetInstance.IsLocalAudit Then
            Dim filePath = IO.Path.Combine(basePath, AppConfiguration.GetInstance.UID, AppConfiguration.GetInstance.UID & ".arp")
            If Not IO.Directory.Exists(IO.Path.Combine(basePath, AppConfiguration.GetInstance.UID)) Then
                IO.Directory.CreateDirectory(IO.Path.Combine(basePath, AppConfiguration.GetInstance.UID))
            End If

            If Not IO.File.Exists(filePath) Then
                ' A first-time write is outside any Try, so its exceptions reach the caller.
                IO.File.WriteAllBytes(filePath, data)
                result = 1
            Else
                Try
                    IO.File.Delete(filePath)
                    IO.File.WriteAllBytes(filePath, data)
                    result = 1
                Catch ex As Exception
                    result = 0
                End Try

            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Requests a proof from the service and, only when local audit is on, decodes the base64
    ''' payload into the .arp file. Every failure is swallowed, so a failed proof never stops the
    ''' audit run.
    ''' </summary>
    Public Sub Proof()
        Dim SdcClient As HttpClient = NetworkWorker.GetInstance.GetSdcClient
        Try
            SdcClient.DefaultRequestHeaders.Clear()
            SdcClient.DefaultRequestHeaders.UserAgent.Add(New Headers.ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance.Version))
            Dim response As String = Nothing
            response = SdcClient.GetStringAsync("api/v3/proof").Result
            If Not String.IsNullOrEmpty(response) Then
                If response = "" Then
                    Return
                End If
                Dim parsedResponse As Object
                ' The payload is read late-bound from the ExpandoObject. If it is missing or not
                ' base64, the inner catch skips the export, but the notification is still sent.
                parsedResponse = JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(response)
                Try
                    If AppConfiguration.GetInstance.IsLocalAudit Then
                        ExportArpFile(Convert.FromBase64String(parsedResponse.payload))
                    End If
                Catch ex As Exception
                End Try
                NetworkWorker.GetInstance.Notify("Proof of audit requested.")
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same as Proof but on the local endpoint. It exports without checking IsLocalAudit itself;
    ''' ExportArpFile still returns -1 when local audit is off.
    ''' </summary>
    Public Sub LocalProof()
        Dim SdcClient As HttpClient = NetworkWorker.GetInstance.GetSdcClient
        Try
            SdcClient.DefaultRequestHeaders.Clear()
            SdcClient.DefaultRequestHeaders.UserAgent.Add(New Headers.ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance.Version))
            Dim response As String = Nothing

            response = SdcClient.GetStringAsync("api/v3/proof/local").Result
            If Not String.IsNullOrEmpty(response) Then
                If response = "" Then
                    Return
                End If
                Dim parsedResponse As Object
                parsedResponse = JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(response)
                Try
                    ExportArpFile(Convert.FromBase64String(parsedResponse.payload))
                Catch ex As Exception
                End Try
                NetworkWorker.GetInstance.Notify("Local proof of audit requested.")
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Handles exactly one queue item per call and closes the run when the queue runs dry.
    ''' </summary>
    Public Sub PostNextAuditPackage(Optional localOnly As Boolean = False)
        If String.IsNullOrEmpty(access_token) Then
        End If

        Dim source As List(Of InvoiceDbItem)
        ' The same list object as the source's queue; the assignment narrows it from IList.
        source = DataSource.DataSource

        If Not IsRunning Then
            'audit is not currently running, 
            'first make sure that there are new invoices
            'and notify post that we should run a proof
            NetworkWorker.LogToFile("Audit sequence is not currently running...")
            ' Since IsRunning stays True between calls until the queue drains, the proof is
            ' requested once per run. A queue whose items are all status 4 gets no proof, but its
            ' items are still processed.
            If source.Any(Function(e) e.status <> 4) Then
                NetworkWorker.LogToFile("Requesting proof of audit...")
                If AppConfiguration.GetInstance.IsLocalAudit Then
                    LocalProof()
                Else
                    Proof()
                End If
                NetworkWorker.LogToFile("Audit sequence has started...")
                isAuditInProgress = True
            End If
        End If

        Dim sdcClient As HttpClient = NetworkWorker.GetInstance.GetSdcClient
        NetworkWorker.LogToFile("Web service base address: " & Common.GetSDCUri())
        Try
            sdcClient.DefaultRequestHeaders.Clear()
            sdcClient.DefaultRequestHeaders.UserAgent.Add(New Headers.ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance.Version))

            ' The item leaves the queue before it is processed, so a failure below does not retry
            ' it from this queue.
            Dim auditPackage As InvoiceDbItem = DataSource.GetNext(Of InvoiceDbItem)()

            If auditPackage IsNot Nothing Then
                ' The local branch exports the file, and only a fresh write (result 1) updates the
                ' service's status. Finalizers are not run in this branch.
                If localOnly Then
                    IsRunning = True
                    NetworkWorker.LogToFile("Exporting file @" & auditPackage.filename)
                    Dim exportResult = ExportAuditPackage(auditPackage.filename, auditPackage.uid)
                    If exportResult = 1 Then
                        Dim response = sdcClient.PostAsync("/api/v3/db/update?fileName=" & auditPackage.filename & "&status=" & 4, Nothing).Result.Content.ReadAsStringAsync().Result
                        If response IsNot Nothing Then
                            Try
                                Dim parsedResponse As Object = JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(response)

                                ' Read late-bound; a reply without a status member throws and is
                                ' logged by the catch.
                                If parsedResponse.status <> "ok" Then
                                    'audit failed
                                    NetworkWorker.LogToFile("Status not ok")
                                Else
                                    'audit sent successfully
                                    NetworkWorker.LogToFile("Status ok")

                                End If

                            Catch ex As Exception
                                NetworkWorker.LogToFile(ex.Message)
                            End Try
                        End If
                    End If
                Else
                    IsRunning = True
                    NetworkWorker.LogToFile("Uploading file @" & auditPackage.filename)
                    ' Blocks on the post. The reply body is read whatever the HTTP status, so
                    ' error bodies are logged too.
                    Dim response = sdcClient.PostAsync("/api/v3/auditpost?fileName=" & auditPackage.filename & "&uid=" & auditPackage.uid, Nothing).Result
                    NetworkWorker.LogToFile("Response status:  " & response.StatusCode)

                    Dim contentResponse = response.Content.ReadAsStringAsync.Result

                    If contentResponse IsNot Nothing Then
                        ' ExpandoObject implements IDictionary(Of String, Object), which allows
                        ' the key check before reading status.
                        Dim deserializedResponse As IDictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(contentResponse)

                        If deserializedResponse.ContainsKey("status") Then
                            If deserializedResponse("status").ToString() = "ok" Then
                                IsRunning = True
                                NetworkWorker.LogToFile("Response OK for file: " & auditPackage.filename)
                                NetworkWorker.LogToFile(contentResponse)
                            Else
                                IsRunning = True
                                NetworkWorker.LogToFile("Response invalid for file: " & auditPackage.filename)
                                NetworkWorker.GetInstance.Notify("Audit " & auditPackage.filename & " uploaded, but with status: " & deserializedResponse("status"))
                            End If
                        Else
                            NetworkWorker.LogToFile("Error while uploading audit. Check SDC status and logs for more information.")
                            NetworkWorker.LogToFile(contentResponse)
                        End If
                    Else
                        NetworkWorker.LogToFile("Unexpected response from SDC web service for file: " & auditPackage.filename)
                    End If

                    ' Finalizers run whatever status came back; their errors are logged without
                    ' ending the call.
                    Try
                        Complete(auditPackage)
                    Catch ex As Exception
                        NetworkWorker.LogToFile("Error: " & ex.Message)
                    End Try


                End If
            Else
                ' Reached only when the queue was already empty on entry, which ends a run left
                ' open.
                If IsRunning Then
                    'audit is complete
                    IsRunning = False
                    NetworkWorker.LogToFile("Audit complete")
                    NetworkWorker.GetInstance.Notify("Audit complete")
                End If

            End If
            ' Taking the last item closes the run in the same call. Example with two items: the
            ' first call sets IsRunning and leaves one; the second takes it, the count is 0, and
            ' the run finishes with a notification.
            If DataSource.DataSource.Count = 0 And IsRunning Then
                'we have sent all data that was available
                IsRunning = False
                NetworkWorker.LogToFile("Audit finished all tasks.")
                NetworkWorker.GetInstance.Notify("Audit complete")
                isAuditInProgress = False
            End If
        Catch ex As Exception
            NetworkWorker.LogToFile("Error: " & ex.Message)
            NetworkWorker.LogToFile("Error details: " & ex.StackTrace)
        End Try

    End Sub


End Class
