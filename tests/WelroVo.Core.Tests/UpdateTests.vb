Imports CommonAPI
Imports CommonAPI.Management
Imports Ionic.Zip

Public Class UpdateTests

    ' A program's base folder ends with a separator, which CommonAPI's paths build on; the test
    ' runner's does not. So this runs where the program would: in a domain of its own.
    <Fact>
    Public Sub UpdateFoundInTheCloudIsDownloadedRecordedAndInstalled()
        Dim domain = AppDomain.CreateDomain("program", Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"})
        Try
            domain.DoCallBack(Sub()
                                  Try
                                      UpdateIsDownloadedRecordedAndInstalled()
                                  Catch ex As Exception
                                      ' xunit's failures do not cross domains; their text does.
                                      Throw New Exception(ex.ToString())
                                  End Try
                              End Sub)
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    ' A web host release as the cloud keeps it: data.json and the program's files under app\.
    Private Shared Function Package() As Byte()
        Dim payload As New JaltavelPayload With {.Name = "WebCoreHost", .Client = "1", .Version = "1.0.2"}
        payload.Applications.Add(New JaltavelApp With {.Name = "WebCoreHost", .Executable = "WebCoreHost.exe", .Source = "app"})
        Using zip As New ZipFile(), ms As New MemoryStream()
            zip.AddEntry("data.json", Newtonsoft.Json.JsonConvert.SerializeObject(payload))
            zip.AddEntry("app/WebCoreHost.exe.config", "<configuration />")
            zip.Save(ms)
            Return ms.ToArray()
        End Using
    End Function

    Public Shared Sub UpdateIsDownloadedRecordedAndInstalled()
        ' The history an earlier run left beside the tests is not this run's record.
        Dim history = AppDomain.CurrentDomain.BaseDirectory & "files/downloads/history.json"
        If IO.File.Exists(history) Then IO.File.Delete(history)
        Dim cloud As New UpdateServer.Server(Nothing)
        Dim root = cloud.Url & "/updater"
        cloud = New UpdateServer.Server(root & "/")
        cloud.AddUser("admin", "secret")
        cloud.AddFile("1", "WebCoreHost", "1.0.2", "WebCoreHost", "data.zip", Package())
        cloud.Start()
        Try
            Dim cfg = AppConfiguration.GetInstance()
            cfg.CloudService = root
            cfg.WebServicePath = Path.Combine(Path.GetTempPath(), "webhost-" & Guid.NewGuid().ToString("N"))
            UpdaterGlobals.URL_WEB = root
            ' The cloud sign-in of the admin page.
            Dim signedIn As New Threading.ManualResetEventSlim()
            Dim login As New CloudManager()
            AddHandler login.OnAuthorizeComplete, Sub(token, status) signedIn.Set()
            login.Authorize("admin", "secret", "1")
            Assert.True(signedIn.Wait(10000))

            ' UpdatePage_1 lists the releases, UpdatePage_2 downloads the one picked.
            Dim web As New WebHelper(WebHelper.ProjectType.Owin, False)
            Dim found = web.Get(Of List(Of CloudFile))(root.Replace("/updater", ""), "/updater/api/file?clientID=1&project=WebCoreHost&uid=", "")
            Dim release = found.Single()
            Assert.Equal("1.0.2", release.Version)

            Dim d As New DownloadLogic(UpdateInstructions.ApplicationType.OwinApp, found)
            Dim done As New Threading.ManualResetEventSlim()
            Dim result As CloudManager.CloudTransactionStatus = CloudManager.CloudTransactionStatus.Failed
            AddHandler d.DownloadComplete, Sub(status, f)
                                               result = status
                                               done.Set()
                                           End Sub
            d.Sync(release)
            Assert.True(done.Wait(20000))

            Assert.Equal(CloudManager.CloudTransactionStatus.OK, result)
            Assert.Equal("WebCoreHost", DownloadLogic.currentPayload.Name)
            Assert.Contains(DownloadHistoryManager.DownloadedItems("1"), Function(c) c.id = release.id AndAlso c.Version = "1.0.2")
            Assert.Contains("1.0.2", IO.File.ReadAllText(history))

            ' UpdatePage_3 installs it where the web host lives.
            DownloadLogic.InstallSelfHostedApp(False)
            Assert.True(IO.File.Exists(Path.Combine(cfg.WebServicePath, "WebCoreHost.exe.config")))
        Finally
            cloud.Stop()
        End Try
    End Sub

    ' The control panel's own update: DownloadLogic leaves each new file as Name.Update.ext beside
    ' its target, in subfolders too, and the next start (Application_Startup) patches them in.
    <Fact>
    Public Sub ControlPanelUpdateIsPatchedInWithItsSubfolders()
        Dim name = "patch-" & Guid.NewGuid().ToString("N")
        Dim release = Path.Combine(Path.GetTempPath(), name)
        Directory.CreateDirectory(Path.Combine(release, name))
        IO.File.WriteAllText(Path.Combine(release, name & ".txt"), "top")
        IO.File.WriteAllText(Path.Combine(release, name, "theme.xaml"), "nested")
        DownloadLogic.currentPayload = New JaltavelPayload()
        DownloadLogic.currentPayload.Applications.Add(New JaltavelApp With {.Source = release})
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        Try
            DownloadLogic.InstallControlPanel()
            InstallHelper.PatchFiles(bin)
            Assert.Equal("top", IO.File.ReadAllText(Path.Combine(bin, name & ".txt")))
            Assert.Equal("nested", IO.File.ReadAllText(Path.Combine(bin, name, "theme.xaml")))
        Finally
            IO.File.Delete(Path.Combine(bin, name & ".txt"))
            Directory.Delete(Path.Combine(bin, name), True)
            Directory.Delete(release, True)
        End Try
    End Sub

    <Fact>
    Public Sub NoLicenceFromTheCloudMeansExpired()
        Dim cloud As New UpdateServer.Server(Nothing)
        cloud.Start()
        Try
            AppConfiguration.GetInstance().CloudService = cloud.Url & "/updater"
            Dim before = WebHelper.FailedRequestCount
            Assert.Null(LicenseHelper.GetLicenseExpiryDate())
            Assert.Equal(before + 1, WebHelper.FailedRequestCount)
        Finally
            cloud.Stop()
        End Try
    End Sub

End Class
