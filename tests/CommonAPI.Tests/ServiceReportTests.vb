Imports System.Threading.Tasks
Imports CommonAPI.Management

Public Class ServiceReportTests
    Implements IDisposable

    Private ReadOnly server As New UpdateServer.Server

    ''' <summary>
    ''' Each test gets its own server and a signed-in session as "monitor" for client 137. URL_WEB
    ''' points the cloud calls at this server, and Dispose stops it.
    ''' </summary>
    Public Sub New()
        server.AddUser("monitor", "pw")
        server.Start()
        UpdaterGlobals.URL_WEB = server.Url
        SignIn(New CloudManager, "monitor", "pw", "137")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Stop()
    End Sub

    <Fact>
    Public Sub WebAppStatusAndConfigReachTheCloudAndComeBackAsAPayload()
        Dim csm As New CloudServiceManager("web")
        Dim reported As New TaskCompletionSource(Of CloudManager.CloudTransactionStatus)
        ' The event carries the status. TrySetResult keeps only the first answer, so later answers
        ' are ignored.
        AddHandler csm.Exporter.ServiceUpdateComplete, Sub(s, e) reported.TrySetResult(s)
        Dim site As New JaltavelSite With {.Name = "ShopSite", .HttpPort = 8081}
        Dim app As New JaltavelWebApp With {.Name = "api", .Path = "api", .AppPool = "ShopPool", .PhysicalPath = "C:\shop\api"}

        ' The status and the config are sent without waiting. Only the status call's answer is
        ' awaited below.
        csm.updateWebApplicationStatus("Expo", "Shop", "1.2.0", site, app, JaltavelServiceInstallStatus.Installed)
        csm.updateConfigMulti("Expo", "Shop", "api", New List(Of PayloadConfigMap) From {New PayloadConfigMap("appSettings", "Mode", "live")}, "Web.config")

        Assert.True(reported.Task.Wait(10000))
        Assert.Equal(CloudManager.CloudTransactionStatus.OK, reported.Task.Result)
        Dim listed As New TaskCompletionSource(Of List(Of CloudService))
        AddHandler csm.Exporter.gotData, Sub(e) listed.TrySetResult(e)
        ' getServices answers through gotData. ConvertListToPayload then rebuilds a payload from
        ' the listed services.
        csm.Exporter.getServices("Shop", "137", "")
        Assert.True(listed.Task.Wait(10000))
        Dim pld As JaltavelPayload = New Converter().ConvertListToPayload(listed.Task.Result)
        Assert.Equal("1.2.0", pld.Version)
        Assert.Equal(8081, pld.Sites.Single().HttpPort)
        Dim back = pld.Sites.Single().Applications.Single()
        Assert.Equal({"api", "ShopPool", "C:\shop\api"}, {back.Path, back.AppPool, back.PhysicalPath})
        ' The config send has no answer awaited here, so the server's Configs list is polled.
        WaitFor(Function() server.Configs.Count = 1)
        Dim cfg = server.Configs.Single()
        ' The client Expo is recorded as code "137", along with the file name passed as the last
        ' argument.
        Assert.Equal({"137", "Mode", "live", "Web.config"}, {CStr(cfg("Client")), CStr(cfg("Key")), CStr(cfg("Value")), CStr(cfg("File"))})
    End Sub

    <Fact>
    Public Sub ServiceAndDesktopAppsAreReportedAsWindowsApps()
        Dim csm As New CloudServiceManager("web")

        csm.updateApplicationStatus("Expo", "Shop", "1.0", New JaltavelService With {.Name = "ShopService"}, New JaltavelServiceApp With {.Name = "worker"}, JaltavelServiceInstallStatus.Installed)
        csm.updateDesktopApplicationStatus("Expo", "Shop", "1.0", New JaltavelDesktopInstallation, New JaltavelApp With {.Name = "till"}, JaltavelServiceInstallStatus.Installed)

        WaitFor(Function() server.Services.Count = 2)
        ' A service app and a desktop app must both be recorded with the type Windows.
        Assert.Equal({CInt(AppTypes.Windows), CInt(AppTypes.Windows)}, server.Services.Select(Function(s) CInt(s("Type"))))
    End Sub

    <Fact>
    Public Sub ConfigIsNotSentWhenTheSettingNamesNoStore()
        Dim was = GlobalConfiguration.AppState.saveLogTo
        ' "NONE" is the setting under which neither config call may send anything. The old value
        ' is restored in Finally because AppState is shared.
        GlobalConfiguration.AppState.saveLogTo = "NONE"
        Try
            Dim csm As New CloudServiceManager

            csm.updateConfig("Expo", "Shop", "api", New PayloadConfigMap("appSettings", "Mode", "live"))
            csm.updateConfigMulti("Expo", "Shop", "api", New List(Of PayloadConfigMap) From {New PayloadConfigMap("appSettings", "Mode", "live")})

            Assert.Empty(server.Configs)
        Finally
            GlobalConfiguration.AppState.saveLogTo = was
        End Try
    End Sub

    <Fact>
    Public Sub StatusAndConfigTheServerRefusesAreReportedAsFailed()
        ' the session is gone: the stand-in answers 401
        CloudManager.Token = ""
        Dim csm As New CloudServiceManager("web")
        ' The BlockingCollection gathers one answer from each call. TryTake waits up to ten
        ' seconds for each.
        Dim answers As New Concurrent.BlockingCollection(Of CloudManager.CloudTransactionStatus)
        AddHandler csm.Exporter.ServiceUpdateComplete, Sub(s, e) answers.Add(s)

        csm.Exporter.updateServiceStatus(New CloudService("Shop", "137", "worker", My.Computer.Name), My.Computer.Name)
        csm.updateConfigMulti("Expo", "Shop", "api", New List(Of PayloadConfigMap) From {New PayloadConfigMap("appSettings", "Mode", "live")})

        For i = 1 To 2
            Dim answer As CloudManager.CloudTransactionStatus
            Assert.True(answers.TryTake(answer, 10000), "no answer")
            ' A refused call must be reported as Failed, not left without an answer.
            Assert.Equal(CloudManager.CloudTransactionStatus.Failed, answer)
        Next
    End Sub

    <Fact>
    Public Sub DeletedServiceIsNoLongerListed()
        Dim csm As New CloudServiceManager("web")
        Dim srv As New CloudService("Shop", "137", "worker", My.Computer.Name) With {.Version = "1.0"}
        Dim done As New TaskCompletionSource(Of Boolean)
        AddHandler csm.Exporter.ServiceUpdateComplete, Sub(s, e) done.TrySetResult(True)
        csm.Exporter.updateServiceStatus(srv, My.Computer.Name)
        Assert.True(done.Task.Wait(10000))
        ' The handler reads done when it fires, since the lambda captures the variable. The
        ' delete's answer therefore completes this new source.
        done = New TaskCompletionSource(Of Boolean)

        csm.Exporter.deleteService(srv)

        Assert.True(done.Task.Wait(10000))
        Assert.Empty(server.Services)
    End Sub

    <Fact>
    Public Sub ConfigRecordsSplitIntoMainMappingsAndParserGroups()
        ' Two records share a section and key, and the first one, "live", is the value kept. The
        ' record with a Parser and File goes to a CustomMappings group named by that parser rather
        ' than to the main maps.
        Dim records As New List(Of CloudConfig) From {
            New CloudConfig With {.Client = 137, .Name = "api", .Section = "appSettings", .Key = "Mode", .Value = "live"},
            New CloudConfig With {.Client = 137, .Name = "api", .Section = "appSettings", .Key = "Mode", .Value = "second"},
            New CloudConfig With {.Client = 137, .Name = "api", .Section = "targets", .Key = "file", .Value = "log.txt", .Parser = "NLogParser", .File = "NLog.config"}}

        Dim cfg = New Converter().ConvertConfig(records)

        Assert.Equal("live", cfg.GetMap("appSettings", "Mode").Value)
        Dim group = cfg.CustomMappings.Single(Function(c) c.Installer = "NLogParser")
        Assert.Equal("NLog.config", group.FileName)
        Assert.Equal("log.txt", group.GetValue("targets", "file"))
    End Sub

End Class
