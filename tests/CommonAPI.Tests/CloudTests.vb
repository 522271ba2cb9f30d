Imports System.Globalization
Imports System.Threading.Tasks
Imports CommonAPI.FileSystem
Imports CommonAPI.Management

Partial Public Class CloudTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own server, since xUnit constructs the class once per test.
    ''' </summary>
    Private ReadOnly server As New UpdateServer.Server

    Public Sub New()
        ' The one account the tests sign in with.
        server.AddUser("updater", "s3cret")
        server.Start()
        ' URL_WEB is static, so it is pointed at this server before every test.
        UpdaterGlobals.URL_WEB = server.Url
        ' Clears any token a previous test left, so each test starts signed out.
        CloudManager.Token = ""
        GlobalConfiguration.AppState.saveLogTo = ""
        AppFolder()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops this test's server so its listener is released.
        server.Stop()
    End Sub

    ''' <summary>
    ''' Waits up to 30 seconds for an event's value, failing with "no answer" instead of hanging; a
    ''' source faulted by TrySetException rethrows from Result inside an AggregateException.
    ''' </summary>
    Private Shared Function Await(Of T)(tcs As TaskCompletionSource(Of T)) As T
        Assert.True(tcs.Task.Wait(30000), "no answer")
        Return tcs.Task.Result
    End Function

    ''' <summary>
    ''' Turns the event-based listing into a return value; the tests below show it is Nothing when
    ''' there is no valid session.
    ''' </summary>
    Private Shared Function Listed(cloud As CloudManager) As List(Of CloudFile)
        Dim list As New TaskCompletionSource(Of List(Of CloudFile))
        AddHandler cloud.OnCheckUpdateComplete, Sub(s, e) list.TrySetResult(e)
        cloud.checkUpdates("7", "Shop")
        Return Await(list)
    End Function

    ''' <summary>
    ''' Builds a release zip like a real one: a Till payload at the given version plus
    ''' data\till\till.exe, whose text is that version, so extraction can be checked by reading the
    ''' file.
    ''' </summary>
    Private Shared Function Package(version As String) As Byte()
        Dim project = NewDir()
        Call New PayloadParser().savePayload(New JaltavelPayload With {.Name = "Till", .Version = version}, project)
        Directory.CreateDirectory(Path.Combine(project, "data", "till"))
        File.WriteAllText(Path.Combine(project, "data", "till", "till.exe"), version)
        Dim zip = Path.Combine(NewDir(), "data.zip")
        Compression.CompressFolder(project, zip)
        Return File.ReadAllBytes(zip)
    End Function

    <Fact>
    Public Sub ProjectManagerDownloadsTheNewestPackageAndExtractsItToTheDestination()
        server.AddFile("7", "Till", "1.0.0", "Till", "data.zip", Package("1.0.0"))
        ' A pause between the two uploads; the test expects the later 2.0.0 to be chosen.
        Threading.Thread.Sleep(20)
        server.AddFile("7", "Till", "2.0.0", "Till", "data.zip", Package("2.0.0"))
        ' Deletes the saved update state beside the assembly, so no earlier test's record affects
        ' matching.
        For Each f In {"update.json", "lastupdate.json"}
            File.Delete(AppDomain.CurrentDomain.BaseDirectory & "data\" & f)
        Next
        Dim dest = NewDir()
        Dim pm As New ProjectManager("7", "Till", dest)
        pm.CurrentUpdate.setCredentials("updater", "s3cret")
        ' A previous update far in the past makes both uploaded versions count as newer.
        pm.CurrentUpdate.PreviousUpdate = New Date(2000, 1, 1)
        Dim done As New TaskCompletionSource(Of CloudFile)
        ' Downloading from inside OnGotMatch chains check, download and OnComplete, the way a
        ' caller would.
        AddHandler pm.OnGotMatch, Sub(f) pm.Download(f)
        AddHandler pm.OnComplete, Sub(f) done.TrySetResult(f)
        ' An error faults the task, so Await throws with the message instead of timing out.
        AddHandler pm.OnError, Sub(e) done.TrySetException(New Exception(e))

        pm.CheckUpdatesNow()

        Assert.Equal("2.0.0", Await(done).Version)
        Assert.Equal("2.0.0", pm.Current.Version)
        ' till.exe holding "2.0.0" proves the newer package was extracted into dest under its till
        ' folder.
        Assert.Equal("2.0.0", File.ReadAllText(Path.Combine(dest, "till", "till.exe")))
    End Sub

    <Fact>
    Public Sub AppliedUpdateIsNotMatchedAgainAfterARestart()
        For Each f In {"update.json", "lastupdate.json"}
            File.Delete(AppDomain.CurrentDomain.BaseDirectory & "data\" & f)
        Next
        ' Signs in the given manager, checks for updates and returns the matched file, or Nothing
        ' when none matched.
        Dim matched = Function(pm As ProjectManager)
                          Dim found As New TaskCompletionSource(Of CloudFile)
                          AddHandler pm.OnGotMatch, Sub(f) found.TrySetResult(f)
                          pm.CurrentUpdate.setCredentials("updater", "s3cret")
                          pm.CheckUpdatesNow()
                          Return Await(found)
                      End Function
        Dim first As New ProjectManager("7", "Till", NewDir())
        Threading.Thread.Sleep(20)
        server.AddFile("7", "Till", "1.0.0", "Till", "data.zip", Package("1.0.0"))
        Assert.Equal("1.0.0", matched(first).Version)
        ' kept as Update keeps it once the files are copied
        first.SaveUpdate()

        ' A new manager reads the state SaveUpdate wrote, so 1.0.0 is not offered again and the
        ' match is Nothing.
        Assert.Null(matched(New ProjectManager("7", "Till", NewDir())))
    End Sub

    <Fact>
    Public Sub TokenIsValidOnlyUntilItExpires()
        ' The token is Base64 of UTF-8 "UserName:a,Expires:" followed by the expiry in invariant
        ' month/day/year 12-hour form; the escaped slashes keep "/" literal in any culture. For
        ' example, five minutes ahead is valid and five minutes ago is not.
        Dim token = Function(expires As Date) Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("UserName:a,Expires:" & expires.ToString("MM\/d\/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)))
        Assert.True(CloudManager.ValidateToken(token(Date.Now.AddMinutes(5))))
        Assert.False(CloudManager.ValidateToken(token(Date.Now.AddMinutes(-5))))
    End Sub

    <Fact>
    Public Sub WrongPasswordFailsTheSignInAndListingNeedsOne()
        Dim cloud As New CloudManager
        Assert.Equal(CloudManager.CloudTransactionStatus.Failed, SignIn(cloud, "updater", "wrong", "7"))
        ' A failed sign-in leaves no session, so the listing gives Nothing rather than an empty
        ' list.
        Assert.Null(Listed(cloud))
    End Sub

    <Fact>
    Public Sub FileMarkedForDeleteIsNoLongerListedAndLogoutEndsTheSession()
        Dim kept = server.AddFile("7", "Shop", "1.0.0", "Shop", "data.zip", {1})
        Dim dropped = server.AddFile("7", "Shop", "1.1.0", "Shop", "data.zip", {2})
        Dim cloud As New CloudManager
        SignIn(cloud, "updater", "s3cret", "7")

        ' The row AddFile returned carries the file's server id under "id".
        cloud.markFileForDelete(CInt(dropped("id")))
        ' The delete takes effect asynchronously, so WaitFor polls until exactly one file is
        ' listed.
        WaitFor(Function() Listed(cloud).Count = 1)
        Assert.Equal("1.0.0", Listed(cloud).Single().Version)

        cloud.Logout()
        ' Token is shared by every CloudManager, so after Logout a fresh manager has no session
        ' and its listing becomes Nothing.
        WaitFor(Function() Listed(New CloudManager) Is Nothing)
        Assert.Null(Listed(New CloudManager))
    End Sub

    <Fact>
    Public Sub GlobalsGoUpComeBackIntoTheLocalStoreAndCanBeDeleted()
        ' Resets the local globals store so only the downloaded value can appear in it.
        File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & "data\globals.json", "{}")
        Dim cloud As New CloudManager
        SignIn(cloud, "updater", "s3cret", "7")
        Dim g As New JaltavelGlobals With {.ClientCode = "7", .Project = ""}
        g.Globals.Add(New JaltavelConfig With {.Name = "Shop", .Value = "Main street"})
        Dim uploaded As New TaskCompletionSource(Of CloudManager.CloudTransactionStatus)
        AddHandler cloud.updateComplete, Sub(m, s, e) uploaded.TrySetResult(s)
        cloud.updateGlobals(g)
        Assert.Equal(CloudManager.CloudTransactionStatus.OK, Await(uploaded))

        Dim down As New TaskCompletionSource(Of JaltavelGlobals)
        AddHandler cloud.downloadGlobalsComplete, Sub(s, e) down.TrySetResult(e)
        ' A second manager shares the static token; both handlers feed the same source, and
        ' whichever fires first gives the result.
        Dim other As New CloudManager
        AddHandler other.downloadGlobalsComplete, Sub(s, e) down.TrySetResult(e)
        other.downloadGlobals("7")
        Assert.Equal("Main street", Await(down).Globals.Single().Value)
        ' replaceGlobals fills {{Shop}} from the local store, showing that the download wrote Main
        ' street into it.
        Assert.Equal("X=Main street", New PayloadParser().replaceGlobals("X={{Shop}}"))

        cloud.deleteGlobals(g)
        ' The delete is asynchronous, so the test polls the server's collection until it is empty.
        WaitFor(Function() server.Globals.Count = 0)
        Assert.Empty(server.Globals)
    End Sub

    <Fact>
    Public Sub ListedFileGivenByItsFullAddressIsDownloaded()
        Dim listed = server.AddFile("7", "Shop", "1.0.0", "Shop", "data.zip", {7})
        ' Replaces the listed name with a full URL, so syncProject must accept absolute addresses
        ' as well.
        listed("FileName") = server.Url & "/files/7/Shop/1.0.0/data.zip"
        Dim cloud As New CloudManager
        SignIn(cloud, "updater", "s3cret", "7")
        Dim done As New TaskCompletionSource(Of CloudFile)
        AddHandler cloud.downloadFileComplete, Sub(s, f) done.TrySetResult(f)

        cloud.syncProject("7", "Shop")

        Assert.Equal("1.0.0", Await(done).Version)
        ' The download lands byte for byte under files\downloads\client\project\version beside the
        ' program.
        Assert.Equal({CByte(7)}, File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "files", "downloads", "7", "Shop", "1.0.0", "data.zip")))
    End Sub

    <Fact>
    Public Sub GlobalsRepositoryIsKeptBesideTheProgramFromAnyWorkingFolder()
        Dim gm As New GlobalsManager
        gm.SetGlobal("137", "Shop", "Host", "db.main")
        ' Moving the working directory between SetGlobal and Export checks that Export and Import
        ' still use the repository beside the program.
        Environment.CurrentDirectory = NewDir()

        gm.Export()
        gm.Clear()
        gm.Import()

        ' Lookup ignores case: "shop" and "host" find the value set as "Shop" and "Host".
        Assert.Equal("db.main", gm.GetGlobal("137", "shop", "host"))
    End Sub

    <Fact>
    Public Sub SavedAuthorizationLoadsBackItsToken()
        ' Token is static, so signing in on a throwaway manager sets it.
        SignIn(New CloudManager, "updater", "s3cret", "7")
        Dim token = CloudManager.Token
        ' Saved and then cleared, so only LoadAuthorization can bring the token back.
        CloudManager.SaveAuthorization()
        CloudManager.Token = ""

        CloudManager.LoadAuthorization()

        Assert.Equal(token, CloudManager.Token)
    End Sub

    <Fact>
    Public Sub InstalledAppsAreSavedAndLoadedBack()
        InstallManager.InstalledItems.Clear()
        InstallManager.addItem("7", New JaltavelApp With {.Name = "till", .Version = "2.0.0"}, CloudManager.CloudTransactionStatus.OK)
        ' Saved and then cleared in memory, so Load has to read from disk.
        InstallManager.Save()
        InstallManager.InstalledItems.Clear()

        InstallManager.Load()

        ' Installed items are grouped by client code.
        Assert.Equal("2.0.0", InstallManager.InstalledItems("7").Single().Version)

        ' The history goes to a temporary file rather than its default location.
        Dim historyFile = Path.Combine(NewDir(), "history.json")
        RclInstallerHistory.Installations.Clear()
        RclInstallerHistory.addInstallation(New InstalledService(New JaltavelPayload With {.Name = "Till"}, Nothing, JaltavelServiceInstallStatus.Installed))
        Call New RclInstallerHistory().Save(historyFile)
        RclInstallerHistory.Installations.Clear()

        RclInstallerHistory.Load(historyFile)

        Assert.Equal("Till", RclInstallerHistory.Installations.Single().Name)
    End Sub

End Class
