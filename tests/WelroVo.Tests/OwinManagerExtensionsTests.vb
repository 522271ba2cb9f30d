Imports System.Net.Http
Imports System.Text

''' <summary>
''' OwinManagerExtensions, the control panel's client of the SDC's HTTP API, against the SDC
''' stand-in, called as the screens call it: on CommonAPIGlobals.OwinManager.
''' </summary>
Public Class OwinManagerExtensionsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so each test gets its own freshly
    ''' started SDC server with its own database.
    ''' </summary>
    Private ReadOnly sdc As New SdcServer.Server()
    Private ReadOnly om As OwinManager

    ''' <summary>
    ''' The configuration singleton gets the SDC's port and UID before the OwinManager is built. The
    ''' same manager is also stored in CommonAPIGlobals, because the tests reach it through there
    ''' just as the screens do.
    ''' </summary>
    Public Sub New()
        sdc.Start()
        Dim port = New Uri(sdc.Url).Port
        AppConfiguration.GetInstance().ServerAddress = "127.0.0.1"
        AppConfiguration.GetInstance().WebServicePort = port
        AppConfiguration.GetInstance().UID = sdc.Uid
        om = New OwinManager(AppDomain.CurrentDomain.BaseDirectory, "WebCoreHost.exe", "WebCoreHost")
        CommonAPIGlobals.OwinManager = om
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        sdc.Stop()
        ' as the program does on exit: the tray icon is removed before the X connection goes
        NotificationsController.Dispose()
    End Sub

    ''' <summary>
    ''' Posts an invoice carrying only a requestId. EnsureSuccessStatusCode makes a refused invoice
    ''' fail the test here rather than at a later count.
    ''' </summary>
    Private Sub Fiscalize(requestId As String)
        Using hc As New HttpClient()
            hc.PostAsync(sdc.Url & "/api/v3/invoices", New StringContent("{""requestId"":""" & requestId & """}", Encoding.UTF8, "application/json")).Result.EnsureSuccessStatusCode()
        End Using
    End Sub

    <Fact>
    Public Sub InvoiceViewerListsInvoicesByStatusAndStatusReportCountsThem()
        Fiscalize("r1")
        Fiscalize("r2")
        ' The first stored record is posted as audited, so one of the two invoices moves to status
        ' 4 and the other keeps its original status.
        Dim delivered = sdc.Db(0)("filename").ToString()
        Using hc As New HttpClient()
            hc.PostAsync(sdc.Url & "/api/v3/auditpost?fileName=" & delivered, Nothing).Result.EnsureSuccessStatusCode()
        End Using

        ' InvoiceViewer: "All" is status -1 and days -1; the fourth choice is status 4
        Assert.Equal(2, CommonAPIGlobals.OwinManager.GetInvoices(-1, -1).Count)
        Dim sent As Object = CommonAPIGlobals.OwinManager.GetInvoices(4, -1).Single()
        Assert.Equal(delivered, CStr(sent.filename))

        ' DevPage's status report
        Dim stats As Object = CommonAPIGlobals.OwinManager.GetInvoiceStats()
        ' The stats come back as Long values, so the expected values are written as 2L and 1L; an
        ' Integer 2 would not be equal to them.
        Assert.Equal(2L, stats.total)
        Assert.Equal(1L, stats.sent)
        Assert.Equal(1L, stats.unsent)
        Dim status As Object = CommonAPIGlobals.OwinManager.GetStatus()
        Assert.Equal(sdc.Uid, CStr(status.uid))
    End Sub

    <Fact>
    Public Sub PinIsSentToTheSdc()
        AppConfiguration.GetInstance().PIN = sdc.Pin
        Assert.Equal("ok", CStr(CObj(om.SendPin()).status))
        Assert.True(sdc.PinVerified)
    End Sub

    <Fact>
    Public Sub WithTheSdcDownCallsGiveNothingOrEmpty()
        ' Stopping the SDC first makes every call below hit a closed port. Each call has to return
        ' Nothing or an empty list instead of throwing.
        sdc.Stop()
        Assert.Null(om.GetStatus())
        Assert.Null(om.GetInvoiceStats())
        Assert.Empty(om.GetInvoices(-1, -1))
    End Sub

    ''' <summary>
    ''' The fail count and the current server are Shared, so they are set here rather than inherited
    ''' from another test.
    ''' </summary>
    <Fact>
    Public Sub FiveCloudFailuresSwitchToTheNextBackupLink()
        Dim cfg = AppConfiguration.GetInstance()
        cfg.CloudService = "http://127.0.0.1:1/updater"
        cfg.CloudServiceBackupLinks = New List(Of String) From {"http://127.0.0.1:2/updater"}
        OwinManagerExtensions.CurrentControlPanelCloudServer = ""
        ' At 4 failures the primary URL is still returned.
        OwinManagerExtensions.CloudServiceFailCount = 4
        Assert.Equal(cfg.CloudService, OwinManagerExtensions.GetSafeCloudUrl())

        ' At 5 failures the first backup link is chosen and the count drops to 0. A later call
        ' with the count below 5 keeps returning the backup.
        OwinManagerExtensions.CloudServiceFailCount = 5
        Dim switched = OwinManagerExtensions.GetSafeCloudUrl()
        Assert.Equal("http://127.0.0.1:2/updater", switched)
        Assert.Equal(0, OwinManagerExtensions.CloudServiceFailCount)
        ' the backup stays in use
        Assert.Equal(switched, OwinManagerExtensions.GetSafeCloudUrl())
    End Sub
End Class
