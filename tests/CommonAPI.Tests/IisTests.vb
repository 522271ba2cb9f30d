Imports CommonAPI.Helpers
Imports CommonAPI.Management
Imports Microsoft.Web.Administration

Public Class IisTests

    ''' <summary>
    ''' ByRef hands back the site so the test can read its names and paths. The id suffix on the
    ''' site and pool names keeps runs on the same IIS from colliding, since installs persist in the
    ''' server configuration.
    ''' </summary>
    Private Shared Function NewPayload(ByRef site As JaltavelSite) As JaltavelPayload
        Dim id = Guid.NewGuid().ToString("N").Substring(0, 8)
        ' Every folder is a fresh temp folder. Source and PhysicalPath differ so that a copy from
        ' one to the other can be seen.
        site = New JaltavelSite With {.Name = "Shop" & id, .HttpPort = 8081, .HttpsPort = 8443, .PhysicalPath = NewDir()}
        site.Applications.Add(New JaltavelWebApp With {.Name = "api", .Path = "api", .AppPool = "ShopPool" & id, .Source = NewDir(), .PhysicalPath = NewDir()})
        Dim pld As New JaltavelPayload With {.Name = "Shop", .Client = "Expo", .Version = "1.0.0"}
        pld.Sites.Add(site)
        Return pld
    End Function

    <Fact>
    Public Sub PayloadInstallsItsSiteBindingsPoolAndAppsAndUninstallRemovesThem()
        GlobalConfiguration.AppState.saveLogTo = ""
        Dim site As JaltavelSite = Nothing
        Dim pld = NewPayload(site)
        Dim app = site.Applications(0)
        IO.File.WriteAllText(Path.Combine(app.Source, "index.html"), "<html/>")

        ' copyfiles:=True is what must put index.html from Source into PhysicalPath, as checked
        ' below.
        pld.Install(copyfiles:=True)

        ' A new ServerManager reads the committed configuration, so these checks see what Install
        ' saved.
        Dim iis = New ServerManager().Sites(site.Name)
        ' Binding information has the form address:port:host. Here "*" is every address and the
        ' host header is empty.
        Assert.Equal({"http *:8081:", "https *:8443:"}, iis.Bindings.Select(Function(b) b.Protocol & " " & b.BindingInformation).ToArray())
        Dim iisApp = iis.Applications.Single(Function(a) a.Path = "/api")
        Assert.Equal(app.AppPool, iisApp.ApplicationPoolName)
        Assert.Equal(app.PhysicalPath, iisApp.VirtualDirectories(0).PhysicalPath)
        Assert.True(New WebManager().DoesAppPoolExists(app.AppPool))
        Assert.True(IO.File.Exists(Path.Combine(app.PhysicalPath, "index.html")))

        pld.Uninstall(RemoveSite:=True)

        Assert.False(New WebManager().doesSiteExists(site.Name))
    End Sub

    <Fact>
    Public Sub UninstallingOneWebAppRemovesItAndKeepsTheSite()
        GlobalConfiguration.AppState.saveLogTo = ""
        Dim site As JaltavelSite = Nothing
        Dim pld = NewPayload(site)
        pld.Install()

        ' Only the app is removed. Its Uninstall is given the site name to find it under.
        site.Applications(0).Uninstall(site.Name)

        Dim wm As New WebManager
        Assert.False(wm.DoesWebAppExists(site.Name, "api"))
        Assert.True(wm.doesSiteExists(site.Name))
    End Sub

    <Fact>
    Public Sub AddingABindingTheSiteAlreadyHasKeepsIt()
        GlobalConfiguration.AppState.saveLogTo = ""
        Dim site As JaltavelSite = Nothing
        NewPayload(site).Install()
        Dim sm As New ServerManager
        Dim iis = sm.Sites(site.Name)

        ' Install already bound http on 8081. The sorted list below must still hold that binding
        ' exactly once.
        Call New WebManager().AddSiteBinding(iis, "http", "8081")
        sm.CommitChanges()

        Assert.Equal({"http *:8081:", "https *:8443:"}, New ServerManager().Sites(site.Name).Bindings.Select(Function(b) b.Protocol & " " & b.BindingInformation).OrderBy(Function(b) b).ToArray())
    End Sub

    <Fact>
    Public Sub ConfiguringAPoolAgainKeepsOneEntryForEachScheduledRestartTime()
        GlobalConfiguration.AppState.saveLogTo = ""
        Dim site As JaltavelSite = Nothing
        NewPayload(site).Install()
        Dim pool As New JaltavelAppPool With {.Name = site.Applications(0).AppPool, .ScheduledRestart = New List(Of TimeSpan) From {TimeSpan.FromHours(3)}}

        ' Configure runs three times, the middle time through the Shared
        ' WebManager.ApplicationPool.Configure, with 15:00 added before it. The schedule must end
        ' with 3:00 and 15:00 once each, not with repeats.
        pool.Configure()
        pool.ScheduledRestart.Add(TimeSpan.FromHours(15))
        WebManager.ApplicationPool.Configure(pool)
        pool.Configure()

        Dim schedule = New ServerManager().ApplicationPools(pool.Name).Recycling.PeriodicRestart.Schedule
        Assert.Equal({TimeSpan.FromHours(3), TimeSpan.FromHours(15)}, schedule.Select(Function(s) s.Time).ToArray())
    End Sub

End Class
