Imports System.Net.Sockets

Public Class ServiceManagerTests

    ''' <summary>
    ''' The base folder is handed to each manager without a trailing separator.
    ''' </summary>
    Private ReadOnly bin As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)

    ''' <summary>
    ''' The lock lets the list be filled from whichever thread raises StatusChanged, while the test
    ''' reads it later.
    ''' </summary>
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
        ' Toggle starts the host when it is stopped and stops it when it is running. The same call
        ' does both jobs below.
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
        ' The second program exists, so its failed start is reported as Error, not UnInstalled.
        Assert.False(second.Toggle())
        Assert.Equal(ServiceStatus.Error, second.Status)

        Assert.True(om.Toggle())
        Assert.Equal(ServiceStatus.Stopped, om.Status)
        Assert.False(om.IsServiceRunning())
        ' Distinct allows a status to be raised more than once. Only the order, Running then
        ' Stopped, is checked.
        Assert.Equal(New ServiceStatus() {ServiceStatus.Running, ServiceStatus.Stopped}, seen.Distinct().ToArray())
        ' Nothing listens on the port after the stop, so connecting throws.
        Assert.ThrowsAny(Of SocketException)(Function() New TcpClient("127.0.0.1", 5081))
    End Sub

    <Fact>
    Public Sub MissingProgramIsUninstalled()
        ' A missing executable gives UnInstalled for both kinds of manager, rather than Error.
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
    Public Sub AuditServiceRunsLogsStopsAndEndsOnItsOwn()
        Dim sm As New ServiceManager(bin, "ZaldeVio.exe", "JALTAVEL WelroVo Tray")
        Dim seen = Watch(sm)
        ' The log name contains today's date. Its length at the start is kept so that only growth
        ' during this test counts.
        Dim log As New FileInfo(Path.Combine(bin, "logs", "Debug_ZaldeVio_exe_" & Now.ToString("MM_dd_yyyy") & ".txt"))
        Dim logged = If(log.Exists, log.Length, 0)
        Try
            Assert.True(sm.Toggle())
            Assert.Equal(ServiceStatus.Running, sm.Status)
            Assert.True(sm.IsServiceRunning())
            Assert.False(sm.SendCommand(148))
            ' The service writes CommonAPI's log file beside it as it starts.
            Dim deadline = Now.AddSeconds(10)
            ' The loop polls every 200 ms for up to 10 seconds. On timeout, the assert after the
            ' loop fails.
            Do
                Threading.Thread.Sleep(200)
                log.Refresh()
            Loop Until (log.Exists AndAlso log.Length > logged) OrElse Now > deadline
            Assert.True(log.Exists AndAlso log.Length > logged)

            sm.Toggle()
            Assert.Equal(ServiceStatus.Stopped, sm.Status)
            Assert.False(sm.IsServiceRunning())

            ' Started again, then ended from outside: the manager sees it stop. Its lock names the
            ' process this test started.
            Assert.True(sm.Toggle())
            ' The lock file holds the service's process id as text. Waiting for it means the id
            ' read belongs to this start.
            Dim lockFile = Path.Combine(Path.GetTempPath(), "ZaldeVio.exe.lock")
            deadline = Now.AddSeconds(10)
            Do Until IO.File.Exists(lockFile) OrElse Now > deadline
                Threading.Thread.Sleep(100)
            Loop
            Process.GetProcessById(CInt(IO.File.ReadAllText(lockFile).Trim())).Kill()
            deadline = Now.AddSeconds(10)
            ' The manager must notice the outside kill by itself. The loop polls for Stopped for
            ' up to 10 seconds.
            Do While sm.Status <> ServiceStatus.Stopped AndAlso Now < deadline
                Threading.Thread.Sleep(100)
            Loop
            Assert.Equal(ServiceStatus.Stopped, sm.Status)
            ' This time without Distinct: there must be exactly one Running and Stopped pair per
            ' start, so the kill raises Stopped once.
            Assert.Equal(New ServiceStatus() {ServiceStatus.Running, ServiceStatus.Stopped, ServiceStatus.Running, ServiceStatus.Stopped}, seen.ToArray())
            ' The lock the killed service left behind does not keep it from starting again.
            Assert.True(sm.Toggle())
        Finally
            ' This also stops the restart done at the end, or a run left over from a failed
            ' assert.
            If sm.IsServiceRunning() Then sm.Stop()
        End Try
    End Sub

End Class
