Imports System.Threading.Tasks
Imports CommonAPI.FileSystem
Imports CommonAPI.Management

''' <summary>What the update client tells its caller when the cloud refuses, lacks or cannot give what it asks for.</summary>
Partial Public Class CloudTests

    ''' <summary>Downloads a release as ProjectManager's callers do and gives its error, or "complete".</summary>
    Private Shared Function Downloaded(version As String) As String
        ' A fresh destination with no credentials set; client 7 and project Till match the files
        ' the tests put on the server.
        Dim pm As New ProjectManager("7", "Till", NewDir())
        ' OnError and OnComplete both feed this one source; TrySetResult keeps the first outcome,
        ' so a later event cannot throw.
        Dim ended As New TaskCompletionSource(Of String)
        AddHandler pm.OnError, Sub(e) ended.TrySetResult(e)
        AddHandler pm.OnComplete, Sub(f) ended.TrySetResult("complete")
        ' FileName follows the server's /client/project/version/file layout.
        pm.Download(New CloudFile With {.ClientCode = "7", .Project = "Till", .Version = version, .FileName = "/7/Till/" & version & "/data.zip"})
        Return Await(ended)
    End Function

    <Fact>
    Public Sub DownloadOfAReleaseTheServerDoesNotHaveEndsInAnError()
        ' No file was added for 9.0.0, so the download itself fails.
        Assert.Equal("Error while trying to download file", Downloaded("9.0.0"))
    End Sub

    <Fact>
    Public Sub DownloadedPackageWithoutAProjectEndsInAnError()
        ' A zip holding only a readme downloads fine but has no payload, so loading the project is
        ' what fails.
        Dim folder = NewDir()
        File.WriteAllText(Path.Combine(folder, "readme.txt"), "no project here")
        Dim zip = Path.Combine(NewDir(), "data.zip")
        Compression.CompressFolder(folder, zip)
        server.AddFile("7", "Till", "3.0.0", "Till", "data.zip", File.ReadAllBytes(zip))

        Assert.Equal("Project could not be loaded", Downloaded("3.0.0"))
    End Sub

    <Fact>
    Public Sub ListedFileTheServerNoLongerHasEndsInAnErrorAndStaysOutOfTheHistory()
        server.AddFile("7", "Shop", "1.0.0", "Shop", "data.zip", {7})
        ' The catalogue still lists 1.0.0 but its file is gone from FilesRoot, so syncProject
        ' finds it and the download fails.
        File.Delete(Path.Combine(server.FilesRoot, "7", "Shop", "1.0.0", "data.zip"))
        ' The history is shared static state; clearing it lets the Empty check see only this
        ' test's outcome.
        DownloadHistoryManager.DownloadedItems.Clear()
        Dim cloud As New CloudManager
        SignIn(cloud, "updater", "s3cret", "7")
        Dim failed As New TaskCompletionSource(Of String)
        AddHandler cloud.OnError, Sub(e, source) failed.TrySetResult(e)

        cloud.syncProject("7", "Shop")

        Assert.Equal("Error while trying to download file", Await(failed))
        ' A failed download must not be recorded in the history.
        Assert.Empty(DownloadHistoryManager.DownloadedItems)
    End Sub

    <Fact>
    Public Sub CallsToACloudThatNeverAnswersEndInAnErrorOnceTheyTimeOut()
        ' takes connections (the listen queue) and answers none
        Dim silent As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ' Port 0 lets the system pick a free port, read back from LocalEndpoint below.
        silent.Start()
        ' URL_WEB is global; the class constructor sets it back to the server's Url before the
        ' next test.
        UpdaterGlobals.URL_WEB = "http://127.0.0.1:" & CType(silent.LocalEndpoint, Net.IPEndPoint).Port
        Try
            ' Each call runs on a fresh manager, so one call's pending request cannot affect the
            ' next.
            For Each send As Action(Of CloudManager) In {Sub(c) c.AuthorizeEx("updater", "s3cret", "7"), Sub(c) c.checkUpdates("7", "Shop"), Sub(c) c.downloadGlobals("7"), Sub(c) c.Logout(),
                                                         Sub(c) c.syncProject(New CloudFile With {.ClientCode = "7", .Project = "Shop", .Version = "1.0.0", .FileName = "/7/Shop/1.0.0/data.zip"})}
                Dim cloud As New CloudManager
                ' The short client timeout is what must turn the silent listener into an OnError;
                ' Await would still wait up to 30 seconds.
                cloud.Client.Timeout = TimeSpan.FromMilliseconds(300)
                Dim failed As New TaskCompletionSource(Of String)
                AddHandler cloud.OnError, Sub(e, source) failed.TrySetResult(source)

                send(cloud)

                ' The test only checks that OnError fires; the source it carries is not compared.
                Await(failed)
            Next
        Finally
            ' In Finally so the port is released even when an Await fails.
            silent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GlobalsTheServerRefusesAreReportedAsFailed()
        ' No SignIn here, so the token stays as the constructor cleared it.
        Dim g As New JaltavelGlobals With {.ClientCode = "7", .Project = "Shop"}
        ' not signed in: the stand-in answers 401
        For Each send As Action(Of CloudManager) In {Sub(c) c.updateGlobalsEx(g), Sub(c) c.updateGlobals(g), Sub(c) c.deleteGlobals(g)}
            Dim cloud As New CloudManager
            Dim answered As New TaskCompletionSource(Of CloudManager.CloudTransactionStatus)
            ' updateComplete carries the transaction status as its second argument.
            AddHandler cloud.updateComplete, Sub(m, s, e) answered.TrySetResult(s)

            send(cloud)

            ' Each of the three paths must report Failed rather than stay silent or throw.
            Assert.Equal(CloudManager.CloudTransactionStatus.Failed, Await(answered))
        Next
    End Sub

    <Fact>
    Public Sub CachedSignInFromAnEmptyAuthorizationFileFailsAndASignInStillWorks()
        ' A relative path, resolved against the current directory, named after the test AppDomain.
        Dim saved = "data/" & AppDomain.CurrentDomain.FriendlyName & ".authorization"
        ' An empty file: LoadAuthorization must cope with it, leaving no usable token for
        ' AuthorizeCached.
        File.WriteAllText(saved, "")
        Try
            CloudManager.LoadAuthorization()
            Dim cloud As New CloudManager
            Dim answered As New TaskCompletionSource(Of CloudManager.CloudTransactionStatus)
            AddHandler cloud.OnAuthorizeComplete, Sub(t, s) answered.TrySetResult(s)

            cloud.AuthorizeCached()

            Assert.Equal(CloudManager.CloudTransactionStatus.Failed, Await(answered))
            ' A real sign-in afterwards still succeeds, so the empty file left nothing broken
            ' behind.
            Assert.Equal(CloudManager.CloudTransactionStatus.OK, SignIn(New CloudManager, "updater", "s3cret", "7"))
        Finally
            ' Deleted in Finally so later tests never load it.
            File.Delete(saved)
        End Try
    End Sub

    <Fact>
    Public Sub DownloadAndInstallHistoriesStartEmptyOnAFreshInstall()
        ' no downloads folder beside the program yet (the one the other tests made waits aside)
        Dim downloads = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "files", "downloads")
        ' A unique name for the folder moved aside, so it can be moved back in Finally.
        Dim aside = downloads & "-" & Guid.NewGuid().ToString("N")
        If Directory.Exists(downloads) Then Directory.Move(downloads, aside)
        Try
            ' With no downloads folder, Rebuild must create one holding an empty history.json.
            DownloadHistoryManager.Rebuild()

            Assert.Empty(DownloadHistoryManager.DownloadedItems)
            Assert.Equal("[]", File.ReadAllText(Path.Combine(downloads, "history.json")))
        Finally
            ' Removes what Rebuild created, then restores the earlier folder.
            If Directory.Exists(downloads) Then Directory.Delete(downloads, True)
            If Directory.Exists(aside) Then Directory.Move(aside, downloads)
        End Try
        ' a downloads folder, but nothing installed yet
        Environment.CurrentDirectory = NewDir()
        ' Relative to the new current directory, this gives an empty files\downloads there.
        Directory.CreateDirectory(Path.Combine("files", "downloads"))
        ' InstalledItems is static and filled by other tests, so it is cleared first.
        InstallManager.InstalledItems.Clear()

        InstallManager.Load()

        ' Load with nothing saved leaves the list empty instead of failing.
        Assert.Empty(InstallManager.InstalledItems)
    End Sub

End Class
