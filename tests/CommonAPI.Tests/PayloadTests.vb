Imports CommonAPI.Helpers
Imports Newtonsoft.Json

Public Class PayloadTests

    <Fact>
    Public Sub SavedPayloadLoadsBackAsItWas()
        Dim dir = NewDir()
        Dim pld As New JaltavelPayload With {.Name = "Shop", .Client = "Expo", .Version = "1.2.3"}
        Dim site As New JaltavelSite With {.Name = "ShopSite", .HttpPort = 8080}
        site.Applications.Add(New JaltavelWebApp With {.Name = "api", .Path = "api", .AppPool = "ShopPool", .PhysicalPath = "C:\shop\api"})
        pld.Sites.Add(site)
        Dim srv As New JaltavelService With {.Name = "Workers"}
        srv.Applications.Add(New JaltavelServiceApp With {.Name = "Worker", .Executable = "worker.exe", .ServiceStartMode = JaltavelServiceApp.StartMode.Manual})
        pld.Services.Add(srv)

        Dim parser As New PayloadParser
        parser.savePayload(pld, dir)
        ' savePayload writes data.json into the folder, and that file is what Load reads back.
        Dim loaded = parser.Load(Path.Combine(dir, "data.json"), False, True)

        Assert.Equal("Shop", loaded.Name)
        Assert.Equal("Expo", loaded.Client)
        Assert.Equal("1.2.3", loaded.Version)
        Assert.Equal(8080, loaded.Sites.Single().HttpPort)
        Dim app = loaded.Sites.Single().Applications.Single()
        ' Comparing arrays checks all three app fields in one assertion.
        Assert.Equal(New String() {"api", "ShopPool", "C:\shop\api"}, New String() {app.Path, app.AppPool, app.PhysicalPath})
        Dim srvApp = loaded.Services.Single().Applications.Single()
        Assert.Equal("worker.exe", srvApp.Executable)
        Assert.Equal(JaltavelServiceApp.StartMode.Manual, srvApp.ServiceStartMode)
    End Sub

    <Fact>
    Public Sub AMalformedPayloadLoadsAsNothingNotAsThePayloadLoadedBefore()
        Dim good = NewDir()
        Dim parser As New PayloadParser
        parser.savePayload(New JaltavelPayload With {.Name = "Shop"}, good)
        Dim bad = Path.Combine(NewDir(), "data.json")
        File.WriteAllText(bad, "{""Name"": ""Till"", ""Sites"": [")

        ' The good file is loaded first, so a parser that kept its last result would return "Shop"
        ' again. The bad file is cut off inside its Sites array and must load as Nothing.
        Assert.Equal("Shop", parser.Load(Path.Combine(good, "data.json"), False, True).Name)
        Assert.Null(parser.Load(bad, False, True))
    End Sub

    <Fact>
    Public Sub ACloudWebServiceConvertsToAPayloadWithItsSiteAndApp()
        Dim service As New CloudService With {.Name = "api", .Site = "ShopSite", .Port = 8080, .Endpoint = "api", .AppPool = "ShopPool"}

        ' The assertions expect the service's Site and Port to become the site's name and
        ' HttpPort. The single app gets name and path "api" and the pool.
        Dim pld As JaltavelPayload = New Management.Converter().ConvertToSite(service)

        Dim site = pld.Sites.Single()
        Assert.Equal({"ShopSite", "8080"}, {site.Name, site.HttpPort.ToString()})
        Assert.Equal({"api", "api", "ShopPool"}, site.Applications.Select(Function(a) {a.Name, a.Path, a.AppPool}).Single())
    End Sub

    <Fact>
    Public Sub TheRepositoryHoldsEachProjectOfAClientOnceWithItsVersion()
        Dim root = NewDir()
        Dim parser As New PayloadParser
        ' Each entry is "name=version". It is split on '=' into the folder and project name and
        ' the version.
        For Each p In {"Shop=1.0.0", "Till=2.1.0"}
            Dim dir = Path.Combine(root, p.Split("="c)(0))
            Directory.CreateDirectory(dir)
            parser.savePayload(New JaltavelPayload With {.Name = p.Split("="c)(0), .Client = "Teltaza", .Version = p.Split("="c)(1)}, dir)
        Next
        Dim repo As New GlobalConfiguration.ProjectsRepository
        repo.AddProjectArea(root)
        ' The area's Items are keyed by client code, "85" for the client saved here. Each project
        ' name is held in lower case with its version.
        Assert.Equal({"shop=1.0.0", "till=2.1.0"}, repo.ProjectAreas.Single().Items("85").Select(Function(kv) kv.Key & "=" & kv.Value).OrderBy(Function(s) s).ToArray())

        ' A GUID client keeps this test's entries apart from others in the Shared repository, and
        ' they are removed at the end.
        Dim client = "T" & Guid.NewGuid().ToString("N")
        Dim first As New JaltavelPayload With {.Name = "Shop"}
        GlobalConfiguration.ProjectsRepository.AddPayload(client, "Shop", first)
        ' Adding "Shop" again for the same client must leave the first instance in place, which
        ' Assert.Same checks by reference.
        GlobalConfiguration.ProjectsRepository.AddPayload(client, "Shop", New JaltavelPayload With {.Name = "Shop"})
        Assert.Same(first, GlobalConfiguration.ProjectsRepository.Items(client).Values.Single())
        GlobalConfiguration.ProjectsRepository.Items.Remove(client)
    End Sub

    <Fact>
    Public Sub APasswordSetOnAnUpdateIsSentAndReadBack()
        Dim update As New UpdatePayload("Teltaza", "Shop")
        update.setPassword("s3cret")

        ' The password must survive the Serialize and Deserialize round trip and read back through
        ' getPassword.
        Assert.Equal("s3cret", UpdatePayload.Deserialize(update.Serialize()).getPassword())
    End Sub

    ''' <summary>
    ''' The helper builds an unnamed payload at version 2.0.0 with one site "Shop" holding the given
    ''' apps.
    ''' </summary>
    Private Shared Function WebPayload(ParamArray apps As JaltavelWebApp()) As JaltavelPayload
        Dim site As New JaltavelSite With {.Name = "Shop"}
        site.Applications.AddRange(apps)
        Dim pld As New JaltavelPayload With {.Version = "2.0.0"}
        pld.Sites.Add(site)
        Return pld
    End Function

    <Fact>
    Public Sub SourcesAreUpdatedPastAWebAppWithNoPathAndNoMatch()
        Dim src = WebPayload(New JaltavelWebApp With {.Name = "api", .Path = "api", .Source = "api-src"})
        ' dst's first app has no Path and no name in src. The second differs in name but shares
        ' the Path "api".
        Dim dst = WebPayload(New JaltavelWebApp With {.Name = "admin"}, New JaltavelWebApp With {.Name = "shop-api", .Path = "api"})

        src.UpdateSources(dst, "drop")

        ' "shop-api" gets the source "api-src" joined to the drop folder through the shared Path.
        ' "admin" keeps Nothing, and the apps after it are still reached.
        Assert.Equal({Nothing, Path.Combine("drop", "api-src")}, dst.Sites(0).Applications.Select(Function(a) a.Source).ToArray())
    End Sub

    <Fact>
    Public Sub ACopyThatFailsForAWebAppMatchedByNameReachesTheCaller()
        Dim src = WebPayload(New JaltavelWebApp With {.Name = "api", .Path = "api"})
        Dim dst = WebPayload(New JaltavelWebApp With {.Name = "api", .Path = "api", .Source = NewDir()})

        ' Here the apps match by name, and src's app has no Source set. The ArgumentNullException
        ' from that copy must reach the caller.
        Assert.Throws(Of ArgumentNullException)(Sub() src.UpdateSources(dst, NewDir(), "", True))
    End Sub

    Private Shared Sub WriteGlobals(ParamArray pairs As String())
        Dim g As New JaltavelGlobals With {.Name = "globals"}
        ' pairs holds names and values in turn, so its count must be even.
        For i = 0 To pairs.Length - 1 Step 2
            g.Globals.Add(New JaltavelConfig With {.Name = pairs(i), .Value = pairs(i + 1)})
        Next
        ' These paths are relative, so AppFolder must have made the base directory current first.
        ' The encrypted globals.jaltavel is deleted so that the plain JSON just written is what
        ' gets read.
        File.WriteAllText(Path.Combine("data", "globals.json"), g.Serialize())
        File.Delete(Path.Combine("data", "globals.jaltavel"))
    End Sub

    <Fact>
    Public Sub LoadGivesEveryAppItsConfigFromTheProjectFolderWithGlobalsFilledIn()
        AppFolder()
        WriteGlobals("DbHost", "db.local")
        Dim dir = NewDir()
        Dim pld As New JaltavelPayload With {.Name = "Shop"}
        Dim site As New JaltavelSite With {.Name = "ShopSite"}
        site.Applications.Add(New JaltavelWebApp With {.Name = "api", .Config = "api.config.json"})
        pld.Sites.Add(site)
        Dim srv As New JaltavelService With {.Name = "Workers"}
        srv.Applications.Add(New JaltavelServiceApp With {.Name = "Worker", .Config = "worker.config.json"})
        pld.Services.Add(srv)
        Dim parser As New PayloadParser
        parser.savePayload(pld, dir)
        Dim api As New PayloadConfig With {.Name = "api"}
        ' "{{DbHost}}" is a globals placeholder. Loading with True as the second argument is
        ' expected to fill it in from globals.json, giving "db.local".
        api.addMap("db", "host", "{{DbHost}}")
        parser.saveConfig(api, Path.Combine(dir, "api.config.json"))
        Dim worker As New PayloadConfig With {.Name = "worker"}
        worker.addMap("appSettings", "threads", "4")
        parser.saveConfig(worker, Path.Combine(dir, "worker.config.json"))
        Dim common As New PayloadConfig With {.Name = "common"}
        common.addMap("log", "level", "debug")
        common.addMap("db", "host", "common-host")
        ' common.config.json supplies maps to every app. api gets log.level from it, while its own
        ' db.host is kept over "common-host".
        parser.saveConfig(common, Path.Combine(dir, "common.config.json"))

        Dim loaded = parser.Load(Path.Combine(dir, "data.json"), True, True)

        Dim apiCfg = loaded.Sites(0).Applications(0).getConfig()
        Assert.Equal("db.local", apiCfg.GetMap("db", "host").Value)
        Assert.Equal("debug", apiCfg.GetMap("log", "level").Value)
        Assert.Equal("4", loaded.Services(0).Applications(0).getConfig().GetMap("appSettings", "threads").Value)
    End Sub

    <Fact>
    Public Sub ConfigMapsOfAPayloadFileWithTwoSitesAndTwoServicesLoadEveryAppsConfig()
        AppFolder()
        Dim dir = NewDir()
        Dim pld As New JaltavelPayload With {.Name = "Shop"}
        Dim parser As New PayloadParser
        ' Each site and service has one app whose config file and Mode value carry the app's own
        ' name, so a mix-up between apps shows as a wrong value.
        For Each n In {"a", "b"}
            Dim site As New JaltavelSite With {.Name = "Site" & n}
            site.Applications.Add(New JaltavelWebApp With {.Name = "web" & n, .Config = "web" & n & ".config.json"})
            pld.Sites.Add(site)
            Dim srv As New JaltavelService With {.Name = "Workers" & n}
            srv.Applications.Add(New JaltavelServiceApp With {.Name = "win" & n, .Config = "win" & n & ".config.json"})
            pld.Services.Add(srv)
            For Each app In {"web" & n, "win" & n}
                Dim cfg As New PayloadConfig With {.Name = app}
                cfg.addMap("appSettings", "Mode", app)
                parser.saveConfig(cfg, Path.Combine(dir, app & ".config.json"))
            Next
        Next
        parser.savePayload(pld, dir)

        Dim loaded = JaltavelPayload.Load(Path.Combine(dir, "data.json"))
        loaded.loadConfigMaps()

        Dim apps = loaded.Sites.SelectMany(Function(s) s.Applications).Cast(Of JaltavelApp).Concat(loaded.Services.SelectMany(Function(s) s.Applications))
        ' With ?. an app with no config gives Nothing for the whole chain, so a missing config
        ' fails the comparison rather than throwing.
        Assert.Equal({"weba", "webb", "wina", "winb"}, apps.Select(Function(a) a.getConfig()?.GetMap("appSettings", "Mode").Value).ToArray())
    End Sub

    <Fact>
    Public Sub SavedGlobalsAreReadBackFromTheirEncryptedCopyBeforeThePlainFile()
        AppFolder()
        ' The plain file starts with "old", so reading "new" shows that the saved encrypted copy
        ' is read first.
        WriteGlobals("Shop", "old")
        Dim parser As New PayloadParser
        Dim fresh As New JaltavelGlobals
        fresh.Globals.Add(New JaltavelConfig With {.Name = "Shop", .Value = "new"})
        parser.updateGlobals(fresh)
        parser.saveGlobals()

        ' loadGlobals is given the plain file's path, yet the value must still come from the
        ' encrypted copy.
        Dim loaded = parser.loadGlobals(Path.Combine(AppFolder(), "data", "globals.json"), True, True)

        Assert.Equal("new", loaded.Globals.Single().Value)
        ' The encrypted copy must not hold the value as plain text.
        Assert.DoesNotContain("new", File.ReadAllText(Path.Combine("data", "globals.jaltavel")))
        ' replaceGlobals swaps "{{Shop}}" for the value now held.
        Assert.Equal("X=new", parser.replaceGlobals("X={{Shop}}"))
    End Sub

End Class
