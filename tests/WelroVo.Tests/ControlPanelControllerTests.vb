Imports System.Net
Imports System.Reflection
Imports System.Net.Http
Imports System.Text

''' <summary>
''' ControlPanelController as the Dashboard creates it: the managers it makes and the toggles the
''' screens' buttons call.
''' </summary>
Public Class ControlPanelControllerTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        If CommonAPIGlobals.NotificationManager IsNot Nothing Then CommonAPIGlobals.NotificationManager.Stop()
        NotificationsController.Dispose()
    End Sub

    Private Shared Function FreePort() As Integer
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ' The class is Friend (and a WPF assembly's InternalsVisibleTo aborts Mono), so it is made by
    ' reflection, with the handlers the constructor takes.
    Private Shared Function NewController(ParamArray handlers As Object()) As Object
        Dim type = GetType(CommonAPIGlobals).Assembly.GetType("WelroVo.ControlPanelController")
        Return Activator.CreateInstance(type, BindingFlags.Public Or BindingFlags.Instance, Nothing, handlers, Nothing)
    End Function

    <Fact>
    Public Sub ToggledNotificationsServerHandsPostedMessagesToTheScreen()
        AppConfiguration.GetInstance().ServerPort = FreePort()
        CommonAPIGlobals.NotificationManager = Nothing
        ' as after the card check (Installation_Finished): a manager without the 5-second card monitor
        CommonAPIGlobals.SmartCardManager = New SmartCardManager(AppDomain.CurrentDomain.BaseDirectory, "WelroVoHost.exe", "WelroVoHost", False)
        Dim posted As String = Nothing
        Dim statuses As New List(Of ServiceStatus)
        Dim onStatus As IServiceManager.StatusChangedEventHandler = Sub(s, status) statuses.Add(status)
        Dim onPost As WebServer.Server.requestHandler = Function(url, body)
                                                             posted = body
                                                             Return "{}"
                                                         End Function
        Dim controller As Object = NewController(Nothing, Nothing, onStatus, Nothing, Nothing, Nothing, onPost, Nothing)
        controller.ToggleNotifications(True)
        Assert.Equal(ServiceStatus.Running, CommonAPIGlobals.NotificationManager.Status)
        Using hc As New HttpClient()
            Dim res = hc.PostAsync("http://localhost:" & AppConfiguration.GetInstance().ServerPort & "/notify", New StringContent("Audit complete", Encoding.UTF8)).Result
            Assert.Equal(HttpStatusCode.OK, res.StatusCode)
        End Using
        Assert.Equal("Audit complete", posted)

        ' asked to start again while running: nothing changes
        controller.ToggleNotifications(True)
        Assert.Equal(ServiceStatus.Running, CommonAPIGlobals.NotificationManager.Status)
        controller.ToggleNotifications(False)
        Assert.Equal("Running,Stopped", String.Join(",", statuses))
    End Sub

    ' The web host (WebCoreHost.exe in WebServicePath) behind the Dashboard's SDC button, which
    ' toggles, and the tray's Start SDC and Stop SDC (MainWindow.OnItemClicked), which ask a later
    ' controller for a state.
    <Fact>
    Public Sub SdcButtonStartsAndStopsTheWebHostAndTheTrayAsksForAState()
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        Dim folder = Path.Combine(Path.GetTempPath(), "webhost-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        For Each f In Directory.GetFiles(bin, "*.dll").Concat({Path.Combine(bin, "WebCoreHost.exe"), Path.Combine(bin, "WebCoreHost.exe.config")})
            File.Copy(f, Path.Combine(folder, Path.GetFileName(f)))
        Next
        Dim cfg = AppConfiguration.GetInstance()
        cfg.WebServicePath = folder
        cfg.ServerAddress = "127.0.0.1"
        cfg.WebServicePort = FreePort()
        cfg.Debugging = False
        CommonAPIGlobals.OwinManager = Nothing
        CommonAPIGlobals.SmartCardManager = New SmartCardManager(bin, "WelroVoHost.exe", "WelroVoHost", False)
        Dim sdcButton = NewController(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Dim host = CommonAPIGlobals.OwinManager
        Try
            sdcButton.ToggleOwinManager()
            Assert.Equal(ServiceStatus.Running, host.Status)
            sdcButton.ToggleOwinManager()
            Assert.Equal(ServiceStatus.Stopped, host.Status)
            Assert.False(host.IsServiceRunning())

            NewController(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing).ToggleOwinManager(True)
            Assert.Equal(ServiceStatus.Running, host.Status)
            Assert.Same(host, CommonAPIGlobals.OwinManager)
            NewController(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing).ToggleOwinManager(False)
            Assert.Equal(ServiceStatus.Stopped, host.Status)
            Assert.False(host.IsServiceRunning())

            ' started with Debugging on, the host runs with the status Debugging: Start SDC leaves it
            ' running, Stop SDC stops it
            cfg.Debugging = True
            NewController(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing).ToggleOwinManager(True)
            Assert.Equal(ServiceStatus.Debugging, host.Status)
            NewController(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing).ToggleOwinManager(True)
            Assert.Equal(ServiceStatus.Debugging, host.Status)
            NewController(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing).ToggleOwinManager(False)
            Assert.Equal(ServiceStatus.Stopped, host.Status)
            Assert.False(host.IsServiceRunning())
        Finally
            cfg.Debugging = False
            If host.IsServiceRunning() Then host.Stop()
            Directory.Delete(folder, True)
        End Try
    End Sub

    ' A config.json beside the program that does not read (cut off while written): the control
    ' panel is still built, on the settings it holds.
    <Fact>
    Public Sub ControllerIsBuiltBesideAConfigFileThatDoesNotRead()
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        Dim file = Path.Combine(bin, "config.json")
        CommonAPIGlobals.SmartCardManager = New SmartCardManager(bin, "WelroVoHost.exe", "WelroVoHost", False)
        AppConfiguration.GetInstance().WebServicePath = "webhost"
        IO.File.WriteAllText(file, "{""UID"": ""A1B2C3D4"", ""WebServicePath"": ")
        Try
            NewController(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Assert.Equal("webhost", AppConfiguration.GetInstance().WebServicePath)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    ' MainWindow starts the watchdog from the control panel's own folder (EnableBackgroundProcess, F6).
    <Fact>
    Public Sub BackgroundWorkerIsBesideTheControlPanel()
        Assert.True(File.Exists(Path.Combine(Path.GetDirectoryName(GetType(CommonAPIGlobals).Assembly.Location), "WelroVo.BackgroundWorker.exe")))
    End Sub
End Class
