Imports System.Net.Sockets

Public Class ServiceManagerTests

    Private ReadOnly bin As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)

    Private Shared Function Watch(m As IServiceManager) As List(Of ServiceStatus)
        Dim seen As New List(Of ServiceStatus)
        AddHandler m.StatusChanged, Sub(sender, status)
                                        SyncLock seen
                                            seen.Add(status)
                                        End SyncLock
                                    End Sub
        Return seen
    End Function

    ' The SDC stand-in listens on 127.0.0.1:5081 and ends on Enter, as the web host does.
    <Fact>
    Public Sub WebHostStartsOnItsPortAndStops()
        Dim cfg = AppConfiguration.GetInstance()
        cfg.ServerAddress = "127.0.0.1"
        cfg.WebServicePort = 5081
        cfg.Debugging = False
        Dim om As New OwinManager(bin, "SdcServer.exe", "WebCoreHost")
        Dim seen = Watch(om)

        Assert.True(om.Toggle())
        Assert.Equal(ServiceStatus.Running, om.Status)
        Assert.True(om.IsServiceRunning())
        Using client As New TcpClient("127.0.0.1", 5081)
            Assert.True(client.Connected)
        End Using

        ' A second host finds the port taken.
        Dim second As New OwinManager(bin, "SdcServer.exe", "WebCoreHost")
        Assert.False(second.Toggle())
        Assert.Equal(ServiceStatus.Error, second.Status)

        Assert.True(om.Toggle())
        Assert.Equal(ServiceStatus.Stopped, om.Status)
        Assert.False(om.IsServiceRunning())
        Assert.Equal(New ServiceStatus() {ServiceStatus.Running, ServiceStatus.Stopped}, seen.Distinct().ToArray())
        Assert.ThrowsAny(Of SocketException)(Function() New TcpClient("127.0.0.1", 5081))
    End Sub

    <Fact>
    Public Sub MissingProgramIsUninstalled()
        Dim om As New OwinManager(bin, "WebCoreHost-missing.exe", "WebCoreHost")
        Assert.False(om.Toggle())
        Assert.Equal(ServiceStatus.UnInstalled, om.Status)
        Dim sm As New ServiceManager(Path.Combine(bin, "nowhere"), "ZaldeVio.exe", "JALTAVEL WelroVo Tray")
        Assert.False(sm.Toggle())
        Assert.Equal(ServiceStatus.UnInstalled, sm.Status)
    End Sub

    ' The audit service under mono-service; without a service control manager its commands are
    ' not delivered.
    <Fact>
    Public Sub AuditServiceRunsStopsAndEndsOnItsOwn()
        Dim sm As New ServiceManager(bin, "ZaldeVio.exe", "JALTAVEL WelroVo Tray")
        Dim seen = Watch(sm)
        Try
            Assert.True(sm.Toggle())
            Assert.Equal(ServiceStatus.Running, sm.Status)
            Assert.True(sm.IsServiceRunning())
            Assert.False(sm.SendCommand(148))

            sm.Toggle()
            Assert.Equal(ServiceStatus.Stopped, sm.Status)
            Assert.False(sm.IsServiceRunning())

            ' Started again, then ended from outside: the manager sees it stop.
            Assert.True(sm.Toggle())
            Dim pid = Process.GetProcesses().First(Function(p) p.Id <> Process.GetCurrentProcess().Id AndAlso IsServiceProcess(p)).Id
            Process.GetProcessById(pid).Kill()
            Dim deadline = Now.AddSeconds(10)
            Do While sm.Status <> ServiceStatus.Stopped AndAlso Now < deadline
                Threading.Thread.Sleep(100)
            Loop
            Assert.Equal(ServiceStatus.Stopped, sm.Status)
            Assert.Equal(New ServiceStatus() {ServiceStatus.Running, ServiceStatus.Stopped, ServiceStatus.Running, ServiceStatus.Stopped}, seen.ToArray())
            ' The lock the killed service left behind does not keep it from starting again.
            Assert.True(sm.Toggle())
        Finally
            If sm.IsServiceRunning() Then sm.Stop()
        End Try
    End Sub

    Private Shared Function IsServiceProcess(p As Process) As Boolean
        Try
            Return IO.File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains("ZaldeVio.exe")
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class

Public Class NotificationManagerTests

    <Fact>
    Public Sub ControlPanelServerAnswersThroughItsHandlers()
        Dim probe As New TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        AppConfiguration.GetInstance().ServerPort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Dim nm As New NotificationManager(AppDomain.CurrentDomain.BaseDirectory, "WelroVoHost.exe", "WelroVo-CP Server")
        Dim requests As New List(Of String)
        AddHandler nm.ws.request, Sub(method, url, body) requests.Add(method & " " & url & " " & body)
        nm.ws._externalHandler = Function(url, body) If(url = "/notify", "{""shown"":" & body & "}", Nothing)
        nm.ws._externalPageHandler = Function(url) "<p>" & url & "</p>"

        Assert.True(nm.Toggle())
        Assert.Equal(ServiceStatus.Running, nm.Status)
        Dim root = "http://localhost:" & AppConfiguration.GetInstance().ServerPort
        Using client As New Net.Http.HttpClient()
            Assert.Equal("{""shown"":1}", client.PostAsync(root & "/notify", New Net.Http.StringContent("1")).Result.Content.ReadAsStringAsync().Result)
            Assert.Equal("<p>/status</p>", client.GetStringAsync(root & "/status").Result)
            Assert.Equal(Net.HttpStatusCode.NotFound, client.PostAsync(root & "/other", New Net.Http.StringContent("")).Result.StatusCode)
        End Using
        Assert.Equal({"POST /notify 1", "GET /status ", "POST /other "}, requests)

        Assert.True(nm.Toggle())
        Assert.Equal(ServiceStatus.Stopped, nm.Status)
        Assert.False(nm.IsServiceRunning())
    End Sub

End Class
