Public Class PayloadTests

    <Fact>
    Public Sub SavedPayloadLoadsBackAsItWas()
        Dim dir = Path.Combine(Path.GetTempPath(), "payload-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim pld As New JaltavelPayload With {.Name = "Shop", .Client = "Expo", .Version = "1.2.3"}
        Dim site As New JaltavelSite With {.Name = "ShopSite", .HttpPort = 8080}
        site.Applications.Add(New JaltavelWebApp With {.Name = "api", .Path = "api", .AppPool = "ShopPool", .PhysicalPath = "C:\shop\api"})
        pld.Sites.Add(site)
        Dim srv As New JaltavelService With {.Name = "Workers"}
        srv.Applications.Add(New JaltavelServiceApp With {.Name = "Worker", .Executable = "worker.exe", .ServiceStartMode = JaltavelServiceApp.StartMode.Manual})
        pld.Services.Add(srv)

        Dim parser As New PayloadParser
        parser.savePayload(pld, dir)
        Dim loaded = parser.Load(Path.Combine(dir, "data.json"), False, True)

        Assert.Equal("Shop", loaded.Name)
        Assert.Equal("Expo", loaded.Client)
        Assert.Equal("1.2.3", loaded.Version)
        Assert.Equal(8080, loaded.Sites.Single().HttpPort)
        Dim app = loaded.Sites.Single().Applications.Single()
        Assert.Equal(New String() {"api", "ShopPool", "C:\shop\api"}, New String() {app.Path, app.AppPool, app.PhysicalPath})
        Dim srvApp = loaded.Services.Single().Applications.Single()
        Assert.Equal("worker.exe", srvApp.Executable)
        Assert.Equal(JaltavelServiceApp.StartMode.Manual, srvApp.ServiceStartMode)
    End Sub

End Class
