Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' The audit service's jobs, each started as the service starts them (a custom command or its
''' timer), against the SDC and cloud stand-ins on 127.0.0.1.
''' </summary>
Public Class AuditServiceTests
    Implements IDisposable

    ''' <summary>
    ''' One UID is shared by the SDC, config.UID and the local audit and import/export folder names
    ''' built below.
    ''' </summary>
    Private Const Uid = "TEST0001"
    Private ReadOnly sdc As New SdcServer.Server()
    Private ReadOnly cloud As UpdateServer.Server
    ''' <summary>
    ''' Every test instance gets a unique temp root. All SDC, local audit and middleware folders sit
    ''' under it, so Dispose removes them with one delete.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "zaldevio-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly serviceDir As String = Path.Combine(root, "service")
    Private ReadOnly config As AppConfiguration = AppConfiguration.GetInstance()
    ''' <summary>
    ''' Holds the service that Start made, so Dispose can stop its timers. It stays Nothing for
    ''' tests that never start one.
    ''' </summary>
    Private service As AuditService

    ''' <summary>
    ''' The SDC gets its UID and audit folder before Start, because these configure the server as it
    ''' starts.
    ''' </summary>
    Public Sub New()
        sdc.Uid = Uid
        sdc.AuditFolder = Path.Combine(root, "sdc", "Audit")
        sdc.Start()
        ' made once the SDC listens: each stand-in takes a port that is free when it is made
        cloud = New UpdateServer.Server()
        cloud.Start()
        config.UID = Uid
        config.ServerAddress = "127.0.0.1"
        config.WebServicePort = New Uri(sdc.Url).Port
        config.CloudService = cloud.Url
        config.WebServicePath = Path.Combine(root, "sdc")
        config.LocalAuditPath = Path.Combine(root, "local")
        config.FiscalMiddleWarePath = Path.Combine(root, "fm")
        ' By default the SDC audit interval is 1 second and the service timer is 1 hour, so
        ' custom-command tests run alone. The timer tests reverse the two values.
        config.IsLocalAudit = False
        config.AuditInterval = TimeSpan.FromSeconds(1)
        config.UserSettings = New AppConfiguration.UserSettingsInfo With {.ServiceTimerInterval = "01:00:00"}
        Directory.CreateDirectory(config.LocalAuditPath)
    End Sub

    ''' <summary>
    ''' The timers are stopped before the servers go down, so a tick cannot reach a server that is
    ''' already closed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' waits for a tick in progress
        If service IsNot Nothing Then service.OnCustomCommand(SDCInternalCommands.StopTimers)
        sdc.Stop()
        cloud.Stop()
        ' A failed delete is caught and ignored, so cleanup never fails a test that already
        ' passed.
        Try
            Directory.Delete(root, True)
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>
    ''' A new AuditService is built around a new AuditServiceMain. Tests then drive it through
    ''' OnCustomCommand, or let its timer run.
    ''' </summary>
    Private Function Start() As AuditService
        service = New AuditService(New AuditServiceMain())
        Return service
    End Function

    ''' <summary>A point of sale has the SDC fiscalize an invoice; returns its invoice number.</summary>
    Private Function Fiscalize(requestId As String) As String
        Using hc As New HttpClient()
            Dim reply = hc.PostAsync(sdc.Url & "/api/v3/invoices", New StringContent("{""requestId"":""" & requestId & """}", Encoding.UTF8, "application/json")).Result
            Return JObject.Parse(reply.Content.ReadAsStringAsync().Result)("invoiceNumber").ToString()
        End Using
    End Function

    ''' <summary>
    ''' With both post-scripts off, the only effect is the upload. The SDC then marks the record
    ''' with status 4.
    ''' </summary>
    <Fact>
    Public Sub PostAuditPackages_UploadsQueuedInvoices_AndTheSdcMarksThem()
        Dim number = Fiscalize("r1")
        Start().OnCustomCommand(SDCInternalCommands.PostAuditPackages)
        Assert.Equal({number}, sdc.Uploaded)
        Assert.Equal(4, CInt(sdc.Db.Single()("status")))
        ' the post-scripts are switched off
        Assert.Empty(cloud.QrCodes)
        Assert.Empty(cloud.Backups)
    End Sub

    ''' <summary>
    ''' A LocalAuditPath of a single space counts as unusable. The service uploads instead and
    ''' switches IsLocalAudit off, and the last assert checks this.
    ''' </summary>
    <Fact>
    Public Sub PostAuditPackages_WithABlankLocalAuditPath_UploadsInstead()
        config.IsLocalAudit = True
        config.LocalAuditPath = " "
        Dim number = Fiscalize("r1")
        Start().OnCustomCommand(SDCInternalCommands.PostAuditPackages)
        Assert.Equal({number}, sdc.Uploaded)
        Assert.False(config.IsLocalAudit)
    End Sub

    ''' <summary>
    ''' The ARP file is read as UTF-8 JSON from LocalAuditPath\UID\UID.arp. After one fiscalized
    ''' invoice, "issued" is 1.
    ''' </summary>
    <Fact>
    Public Sub ProofOfAuditRequest_InLocalAudit_WritesTheArpFile()
        config.IsLocalAudit = True
        Fiscalize("r1")
        Start().OnCustomCommand(SDCInternalCommands.ProofOfAuditRequest)
        Dim arp = File.ReadAllBytes(Path.Combine(config.LocalAuditPath, Uid, Uid & ".arp"))
        Assert.Equal(1, CInt(JObject.Parse(Encoding.UTF8.GetString(arp))("issued")))
    End Sub

    ''' <summary>
    ''' In local audit the package file is copied unchanged from the SDC's audit folder to
    ''' LocalAuditPath\UID\number.json. The record is still marked 4, and nothing is uploaded.
    ''' </summary>
    <Fact>
    Public Sub PostAuditPackages_InLocalAudit_CopiesThePackage_AndMarksIt()
        config.IsLocalAudit = True
        Dim number = Fiscalize("r1")
        Start().OnCustomCommand(SDCInternalCommands.PostAuditPackages)
        Assert.Equal(File.ReadAllText(Path.Combine(sdc.AuditFolder, number & ".json")),
                     File.ReadAllText(Path.Combine(config.LocalAuditPath, Uid, number & ".json")))
        Assert.Equal(4, CInt(sdc.Db.Single()("status")))
        Assert.Empty(sdc.Uploaded)
    End Sub

    ''' <summary>
    ''' Only the SDC's UID changes here; config.UID stays TEST0001. The package still lands in a
    ''' TEST0002 folder, so the folder follows the SDC's UID rather than the configuration's.
    ''' </summary>
    <Fact>
    Public Sub PostAuditPackages_InLocalAudit_CopiesAPackageOfAnotherUid_IntoItsFolder()
        config.IsLocalAudit = True
        sdc.Uid = "TEST0002"
        Dim number = Fiscalize("r1")
        Start().OnCustomCommand(SDCInternalCommands.PostAuditPackages)
        Assert.True(File.Exists(Path.Combine(config.LocalAuditPath, "TEST0002", number & ".json")))
        Assert.Equal(4, CInt(sdc.Db.Single()("status")))
    End Sub

    ''' <summary>
    ''' Here the service timer ticks every second and the audit interval is an hour, so the
    ''' middleware tick is what does the work.
    ''' </summary>
    <Fact>
    Public Sub Timer_FiscalizesAnImportedInvoice_IntoExport()
        config.UserSettings.FiscalMiddlewareEnabled = True
        config.UserSettings.ServiceTimerInterval = "00:00:01"
        config.AuditInterval = TimeSpan.FromHours(1)
        Dim import = Path.Combine(config.FiscalMiddleWarePath, "Import", Uid)
        Directory.CreateDirectory(import)
        File.WriteAllText(Path.Combine(import, "r9.json"), "{""requestId"":""r9"",""invoiceNumber"":""9""}")
        Start()
        ' The reply file is named UID-UID-1.json, matching the invoice number's UID-UID-n form,
        ' for example TEST0001-TEST0001-1.json.
        Dim export = Path.Combine(config.FiscalMiddleWarePath, "Export", Uid, Uid & "-" & Uid & "-1.json")
        Dim deadline = Now.AddSeconds(20)
        Do Until File.Exists(export) OrElse Now > deadline
            Threading.Thread.Sleep(200)
        Loop
        ' A short extra wait lets the tick finish after the export appears, before the removal of
        ' the import file is checked.
        Threading.Thread.Sleep(200)
        Assert.Equal("00-" & Uid, JObject.Parse(File.ReadAllText(export))("mrc").ToString())
        ' The imported invoice number "9" reaches the SDC as "WelroVo-9".
        Assert.Equal("WelroVo-9", sdc.Packages.Values.Single()("request")("invoiceNumber").ToString())
        Assert.False(File.Exists(Path.Combine(import, "r9.json")))
    End Sub

    ''' <summary>Waits up to 20 seconds for done, then lets the timer tick a few more times.</summary>
    Private Sub WaitAndTick(done As Func(Of Boolean))
        Dim deadline = Now.AddSeconds(20)
        Do Until done() OrElse Now > deadline
            Threading.Thread.Sleep(200)
        Loop
        Threading.Thread.Sleep(3000)
    End Sub

    ''' <summary>
    ''' Arguments come in name/content pairs, so an odd count would run past the array. Start is
    ''' called only after all files are written, so the first tick already sees them.
    ''' </summary>
    Private Function StartFiscalMiddleware(ParamArray files As String()) As String
        config.UserSettings.FiscalMiddlewareEnabled = True
        config.UserSettings.ServiceTimerInterval = "00:00:01"
        config.AuditInterval = TimeSpan.FromHours(1)
        Dim import = Path.Combine(config.FiscalMiddleWarePath, "Import", Uid)
        Directory.CreateDirectory(import)
        For i = 0 To files.Length - 1 Step 2
            File.WriteAllText(Path.Combine(import, files(i)), files(i + 1))
        Next
        Start()
        Return import
    End Function

    ''' <summary>
    ''' bad.json is cut off mid-value, so it cannot be parsed. It must stay in Import while r3 still
    ''' goes through, with no invoiceNumber and none added.
    ''' </summary>
    <Fact>
    Public Sub Timer_SkipsAMalformedImportFile_AndFiscalizesOneWithoutInvoiceNumber()
        Dim import = StartFiscalMiddleware("bad.json", "{""requestId"":""rb"",""invoiceNumber"":", "r3.json", "{""requestId"":""r3""}")
        WaitAndTick(Function() sdc.Packages.Count > 0)
        Assert.Equal("r3", sdc.Packages.Values.Single()("request")("requestId").ToString())
        Assert.Null(sdc.Packages.Values.Single()("request")("invoiceNumber"))
        Assert.False(File.Exists(Path.Combine(import, "r3.json")))
        Assert.True(File.Exists(Path.Combine(import, "bad.json")))
    End Sub

    ''' <summary>
    ''' The file name differs from the requestId. After the extra ticks there is still one package
    ''' and the file is gone, so the file is handled once.
    ''' </summary>
    <Fact>
    Public Sub Timer_FiscalizesAnImportFileNamedOtherThanItsRequestId_Once()
        Dim import = StartFiscalMiddleware("pos-2.json", "{""requestId"":""r2"",""invoiceNumber"":""2""}")
        WaitAndTick(Function() sdc.Packages.Count > 0)
        Assert.Equal("r2", sdc.Packages.Values.Single()("request")("requestId").ToString())
        Assert.False(File.Exists(Path.Combine(import, "pos-2.json")))
    End Sub

    ''' <summary>
    ''' A folder placed at the reply's path makes saving the reply fail. The import file is kept,
    ''' yet the SDC still holds a single package, so the kept file is not fiscalized again.
    ''' </summary>
    <Fact>
    Public Sub Timer_KeepsTheImportFile_WhenItsReplyCannotBeSaved_AndFiscalizesItOnce()
        ' a folder where the reply's file goes
        Directory.CreateDirectory(Path.Combine(config.FiscalMiddleWarePath, "Export", Uid, Uid & "-" & Uid & "-1.json"))
        Dim import = StartFiscalMiddleware("r1.json", "{""requestId"":""r1"",""invoiceNumber"":""1""}")
        WaitAndTick(Function() sdc.Packages.Count > 0)
        Assert.Single(sdc.Packages)
        Assert.True(File.Exists(Path.Combine(import, "r1.json")))
    End Sub

    ''' <summary>
    ''' The shortener posts the fiscal number, the UID and the SDC's verification URL for the
    ''' invoice just made.
    ''' </summary>
    <Fact>
    Public Sub PostAuditPackages_QrCodeShortener_SendsTheVerificationUrlToTheCloud()
        config.UserSettings.QrCodeShortenerEnabled = True
        Dim number = Fiscalize("r1")
        Start().OnCustomCommand(SDCInternalCommands.PostAuditPackages)
        Dim qr = cloud.QrCodes.Single()
        Assert.Equal(number, qr("FiscalId").ToString())
        Assert.Equal(Uid, qr("UID").ToString())
        Assert.Equal(sdc.Invoices(number)("verificationUrl").ToString(), qr("VerificationUrl").ToString())
    End Sub

    ''' <summary>
    ''' TEST0001-TEST0001-9 was never fiscalized, so the SDC has no such invoice and nothing reaches
    ''' the cloud.
    ''' </summary>
    <Fact>
    Public Sub QrCodeShortener_ForAnInvoiceTheSdcDoesNotKnow_PostsNothing()
        config.UserSettings.QrCodeShortenerEnabled = True
        Call New QrCodeShortener().Process(Uid & "-" & Uid & "-9")
        Assert.Empty(cloud.QrCodes)
    End Sub

    <Fact>
    Public Sub Command_ReadsItsKindAsTheServiceCommandType()
        Assert.Equal("TaxCorePublicKey", Newtonsoft.Json.JsonConvert.DeserializeObject(Of Command)("{""type"":4}").type.ToString())
    End Sub

    ''' <summary>
    ''' The backup carries the number, the original request (requestId r1) and the audit package of
    ''' the same invoice.
    ''' </summary>
    <Fact>
    Public Sub PostAuditPackages_CloudBackup_SendsTheInvoiceAndItsAudit()
        config.UserSettings.CloudBackupEnabled = True
        Dim number = Fiscalize("r1")
        Start().OnCustomCommand(SDCInternalCommands.PostAuditPackages)
        Dim backup = cloud.Backups.Single()
        Assert.Equal(number, backup("invoiceNumber").ToString())
        Assert.Equal("r1", backup("invoice")("requestId").ToString())
        Assert.Equal(number, backup("audit")("invoiceNumber").ToString())
    End Sub

    ''' <summary>
    ''' The file says enabled while memory says disabled. Only a reload from config.json can make
    ''' FiscalMiddleware non-null and the setting True, and SetSdcLanguage is what triggers the
    ''' reload.
    ''' </summary>
    <Fact>
    Public Sub SetSdcLanguage_AfterTheControlPanelSaved_ReloadsConfigJson()
        Dim service = Start()
        Assert.Null(service.FiscalMiddleware)
        ' as the control panel saves it and hands it on beside the service
        config.UserSettings.FiscalMiddlewareEnabled = True
        Dim file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config.json")
        IO.File.WriteAllText(file, AppConfiguration.Serialize(False))
        config.UserSettings.FiscalMiddlewareEnabled = False
        Try
            service.OnCustomCommand(SDCInternalCommands.SetSdcLanguage)
        Finally
            IO.File.Delete(file)
        End Try
        Assert.NotNull(service.FiscalMiddleware)
        Assert.True(AppConfiguration.GetInstance().UserSettings.FiscalMiddlewareEnabled)
    End Sub

    <Fact>
    Public Sub GetNtpTime_TakesTheTimeFromTheNtpServer()
        Dim serverTime = New DateTime(2001, 2, 3, 4, 5, 6, DateTimeKind.Utc)
        ' The event can fire on another thread, so results go through a BlockingCollection and
        ' TryTake waits up to 5 seconds.
        Dim received As New Concurrent.BlockingCollection(Of DateTime)
        Dim handler As NTPHelper.OnTimeReceivedEventHandler = Sub(t, at) received.Add(t)
        AddHandler NTPHelper.OnTimeReceived, handler
        Try
            ' The port is bound before the command is sent, so the request is not lost. The
            ' 5-second ReceiveTimeout makes Receive throw rather than hang if no request comes.
            Using ntp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 123))
                ntp.Client.ReceiveTimeout = 5000
                NTPHelper.NTP_Server = "127.0.0.1"
                Start().OnCustomCommand(SDCInternalCommands.GetNtpTime)
                ' answer as an NTP server: version 3, mode 4, the transmit time at byte 40
                Dim client As IPEndPoint = Nothing
                ntp.Receive(client)
                Dim reply(47) As Byte
                reply(0) = &H1C
                ' NTP counts seconds from 1900-01-01 UTC as a big-endian 32-bit value.
                ' BitConverter yields host order, so the bytes are reversed. The fraction bytes
                ' stay zero, so the expected time is a whole second.
                Dim seconds = BitConverter.GetBytes(CUInt((serverTime - New DateTime(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds))
                Array.Reverse(seconds)
                seconds.CopyTo(reply, 40)
                ntp.Send(reply, reply.Length, client)
            End Using
            Dim got As DateTime
            Assert.True(received.TryTake(got, 5000))
            Assert.Equal(serverTime, got)
        Finally
            ' OnTimeReceived is Shared, so the handler must be removed or it would outlive this
            ' test.
            RemoveHandler NTPHelper.OnTimeReceived, handler
        End Try
    End Sub

    ''' <summary>
    ''' Starts this build's ZaldeVio.exe under mono-service in a folder of its own, beside its
    ''' libraries and a config.json that ticks every second.
    ''' </summary>
    Private Function StartMonoService() As Process
        ' Every file from the test's bin folder is copied, including ZaldeVio.exe and its
        ' libraries. The service therefore runs from a folder of its own with its own config.json
        ' and logs.
        Directory.CreateDirectory(serviceDir)
        For Each f In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(f, Path.Combine(serviceDir, Path.GetFileName(f)))
        Next
        config.UserSettings.ServiceTimerInterval = "00:00:01"
        File.WriteAllText(Path.Combine(serviceDir, "config.json"), AppConfiguration.Serialize(False))
        ' --no-daemon keeps mono-service in the foreground, so the returned Process is the service
        ' and kill reaches it. The lock file goes in serviceDir, apart from other runs.
        Dim info As New ProcessStartInfo("mono-service", "--no-daemon -l:" & Path.Combine(serviceDir, "lock") & " ZaldeVio.exe") With {
            .WorkingDirectory = serviceDir, .UseShellExecute = False}
        ' MONO_IOMAP=all makes Mono resolve paths written with backslashes or a different case.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    ''' <summary>The service's log, once text shows in it after its first from characters or after 30 seconds.</summary>
    Private Function WaitForLog(text As String, Optional from As Integer = 0) As String
        ' Every poll rereads and concatenates all log files. The result is also returned on
        ' timeout, so callers assert on its content.
        Dim logs = Path.Combine(serviceDir, "logs")
        Dim log = ""
        Dim deadline = Now.AddSeconds(30)
        Do
            Threading.Thread.Sleep(300)
            log = If(Directory.Exists(logs), String.Concat(Directory.GetFiles(logs).Select(AddressOf File.ReadAllText)), "")
        Loop Until log.IndexOf(text, Math.Min(from, log.Length)) >= 0 OrElse Now > deadline
        Return log
    End Function

    <Fact>
    Public Sub MonoService_Starts_Logs_Ticks_AndStopsOnTerm()
        Using host = StartMonoService()
            Dim log = WaitForLog("Timer tick")
            Assert.Contains("Audit service starting for " & Uid, log)
            Assert.Contains("Timer tick", log)
            ' A kill with no signal sends SIGTERM. The service has 15 seconds to exit.
            Process.Start("kill", host.Id.ToString()).WaitForExit()
            Assert.True(host.WaitForExit(15000))
        End Using
        ' The log is read again after exit, so the stop message written during shutdown is
        ' included.
        Assert.Contains("Timer stopped", WaitForLog("Timer stopped"))
    End Sub

    <Fact>
    Public Sub MonoService_PausedOnUsr1_DoesNotTick_UntilContinuedOnUsr2()
        Using host = StartMonoService()
            Try
                ' mono-service catches USR1 and USR2 (SigCgt bits 10 and 12) only after OnStart
                Do Until (Convert.ToInt64(File.ReadAllLines("/proc/" & host.Id & "/status").Single(Function(l) l.StartsWith("SigCgt:")).Substring(7).Trim(), 16) And &HA00) = &HA00
                    Threading.Thread.Sleep(100)
                Loop
                Process.Start("kill", "-USR1 " & host.Id).WaitForExit()
                WaitForLog("Timer stopped")
                ' a tick already running when paused may still log
                Threading.Thread.Sleep(1500)
                ' The snapshot taken after the pause is the baseline. Only text logged after it is
                ' searched for ticks.
                Dim paused = WaitForLog("")
                Threading.Thread.Sleep(3000)
                Assert.DoesNotContain("Timer tick", WaitForLog("").Substring(paused.Length))
                Process.Start("kill", "-USR2 " & host.Id).WaitForExit()
                ' The search starts at the snapshot's length, so only a tick logged after USR2
                ' counts.
                Assert.Contains("Timer tick", WaitForLog("Timer tick", paused.Length).Substring(paused.Length))
            Finally
                ' The service is killed even if an assertion failed, so no process outlives the
                ' test.
                Process.Start("kill", host.Id.ToString()).WaitForExit()
                host.WaitForExit(15000)
            End Try
        End Using
    End Sub
End Class
