Imports CommonAPI.FileSystem
Imports CommonAPI.Management

Public Class FileTests

    ''' <summary>
    ''' Creates the parent folders first, so nested paths need no setup, and returns the path for
    ''' reuse.
    ''' </summary>
    Private Shared Function Put(file As String, text As String) As String
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, text)
        Return file
    End Function

    <Fact>
    Public Sub PackedProjectExtractsToTheDestinationWithoutWhatItsFilterExcludes()
        Dim project = NewDir()
        Dim pld As New JaltavelPayload With {.Name = "Shop", .Version = "2.0.0"}
        Dim site As New JaltavelSite With {.Name = "ShopSite"}
        ' Source data\api is extracted into dest\api, as the assertions below check.
        site.Applications.Add(New JaltavelWebApp With {.Name = "api", .Source = "data\api"})
        pld.Sites.Add(site)
        Call New PayloadParser().savePayload(pld, project)
        Put(Path.Combine(project, "data", "api", "index.html"), "<html/>")
        Put(Path.Combine(project, "data", "api", "trace.log"), "noise")
        ' A filter of name "*.log" with action 2; the test shows it keeps matching files out of
        ' the extraction.
        Put(Path.Combine(project, "filters.json"), "[{""name"":""*.log"",""path"":"""",""action"":2}]")
        Dim zip = Path.Combine(NewDir(), "data.zip")
        Assert.True(Compression.CompressFolder(project, zip))

        Dim dest = NewDir()
        ' Returns the project loaded from the archive, whose Version is checked below.
        Dim loaded = New Compression().ExtractProjectToFolder(zip, dest, "filters.json")

        Assert.Equal("2.0.0", loaded.Version)
        Assert.Equal("<html/>", IO.File.ReadAllText(Path.Combine(dest, "api", "index.html")))
        Assert.False(IO.File.Exists(Path.Combine(dest, "api", "trace.log")))
    End Sub

    <Fact>
    Public Sub CopyOnlyIfNewerSkipsUnchangedFilesAndCopiesChangedOnes()
        Dim src = NewDir(), dest = NewDir()
        Dim same = Put(Path.Combine(src, "same.txt"), "source")
        Dim changed = Put(Path.Combine(src, "sub", "changed.txt"), "new")
        Dim kept = Put(Path.Combine(src, "sub", "kept.txt"), "source")
        Put(Path.Combine(src, "added.txt"), "added")
        Put(Path.Combine(dest, "same.txt"), "target")
        Put(Path.Combine(dest, "sub", "changed.txt"), "old")
        Put(Path.Combine(dest, "sub", "kept.txt"), "target")
        ' same.txt and kept.txt get equal times on both sides, and the destination changed.txt is
        ' older. Only changed.txt and the new added.txt should copy; same and kept keep "target"
        ' despite different contents, so the decision rests on time, not content.
        For Each f In {same, Path.Combine(dest, "same.txt"), changed, kept, Path.Combine(dest, "sub", "kept.txt")}
            IO.File.SetLastWriteTime(f, New Date(2024, 1, 1))
        Next
        IO.File.SetLastWriteTime(Path.Combine(dest, "sub", "changed.txt"), New Date(2023, 1, 1))

        Dim fs As New FileServices(src, "filters.json")
        fs.copyFolder(src, dest, True)

        Assert.Equal("target", IO.File.ReadAllText(Path.Combine(dest, "same.txt")))
        Assert.Equal("target", IO.File.ReadAllText(Path.Combine(dest, "sub", "kept.txt")))
        Assert.Equal("new", IO.File.ReadAllText(Path.Combine(dest, "sub", "changed.txt")))
        Assert.Equal("added", IO.File.ReadAllText(Path.Combine(dest, "added.txt")))
    End Sub

    <Fact>
    Public Sub DownloadHistoryIsRebuiltFromThePackagesInTheDownloadsFolder()
        ' Rebuild reads client 137, project Till and version 3.1.0 from these folder names.
        Dim pkg = Path.Combine(AppFolder(), "files", "downloads", "137", "Till", "3.1.0", "data.zip")
        Put(pkg, "zip")

        DownloadHistoryManager.Rebuild()

        Dim item = DownloadHistoryManager.DownloadedItems("137").Single(Function(f) f.Project = "Till")
        Assert.Equal("3.1.0", item.Version)
        ' The item's name resolves to the package's full path.
        Assert.Equal(pkg, Path.GetFullPath(item.Name))
        Dim saved = IO.File.ReadAllText(Path.Combine(AppFolder(), "files", "downloads", "history.json"))
        ' The rebuilt history is also written to history.json.
        Assert.Contains("""Till""", saved)
    End Sub

    <Fact>
    Public Sub DownloadPathStaysInsideTheDownloadsFolder()
        AppFolder()
        Dim good = New CloudFile With {.ClientCode = "7", .Project = "Shop", .Version = "1.0", .FileName = "/7/Shop/1.0/data.zip"}
        ' The relative path is built from client, project, version and file name.
        Assert.Equal("files\downloads\7\Shop\1.0\data.zip", Utilities.GetDownloadPath(good))
        ' A project of ..\..\.. would climb out of files\downloads, so it must throw instead of
        ' returning a path.
        Dim climbing = New CloudFile With {.ClientCode = "7", .Project = "..\..\..", .Version = "1.0", .FileName = "data.zip"}
        Assert.Throws(Of UnauthorizedAccessException)(Sub() Utilities.GetDownloadPath(climbing))
    End Sub

    <Fact>
    Public Sub ArchiveWithAnEntryOutsideTheDestinationIsNotExtracted()
        Dim zip = Path.Combine(NewDir(), "evil.zip")
        Using z As New Ionic.Zip.ZipFile()
            z.AddEntry("ok.txt", "fine")
            ' This entry's name climbs one level above the extraction folder.
            z.AddEntry("../escaped.txt", "bad")
            z.Save(zip)
        End Using
        Dim dest = Path.Combine(NewDir(), "out")

        ' The whole archive is refused: the result is False, and even ok.txt is not written, so
        ' the check happens before anything is extracted.
        Assert.False(New NewCompression(zip).DeCompressFolder(zip, dest))
        Assert.False(IO.File.Exists(Path.Combine(dest, "ok.txt")))
        Assert.False(IO.File.Exists(Path.Combine(Path.GetDirectoryName(dest), "escaped.txt")))
    End Sub

    <Fact>
    Public Sub VersionCheckReportsLibrariesMissingOrDifferentInTheSecondFolder()
        Dim a = NewDir(), b = NewDir()
        Dim lib1 = GetType(PayloadParser).Assembly.Location
        For Each d In {a, b}
            ' Identical copies with equal times in both folders; missing.dll exists only in a.
            IO.File.Copy(lib1, Path.Combine(d, "same.dll"))
            IO.File.SetLastWriteTime(Path.Combine(d, "same.dll"), New Date(2024, 1, 1))
        Next
        IO.File.Copy(lib1, Path.Combine(a, "missing.dll"))

        Dim differing As List(Of JaltavelFileVersion) = New FileVersionService().validatePaths(a, b)

        ' Only the file absent from b is reported.
        Assert.Equal("missing.dll", Path.GetFileName(differing.Single().FileName))

        ' The first folder given relative to the current directory.
        Dim cwd = Environment.CurrentDirectory
        ' The first folder is given relative to the parent of a; the original directory is
        ' restored in Finally for the tests that follow.
        Environment.CurrentDirectory = Path.GetDirectoryName(a)
        Try
            differing = New FileVersionService().validatePaths(Path.GetFileName(a), b)
        Finally
            Environment.CurrentDirectory = cwd
        End Try
        Assert.Equal("missing.dll", Path.GetFileName(differing.Single().FileName))
    End Sub

    <Fact>
    Public Sub CopyFromAMissingSourceLeavesTheDestinationAlone()
        Dim dest = NewDir()
        Put(Path.Combine(dest, "kept.txt"), "kept")
        ' Copying from a source that does not exist must leave dest untouched.
        Call New FileServices().copyFolder(Path.Combine(NewDir(), "gone"), dest)
        Assert.True(IO.File.Exists(Path.Combine(dest, "kept.txt")))
    End Sub

    <Fact>
    Public Sub CopyOfASourceItsFilterExcludesCopiesNothing()
        Dim src = Path.Combine(NewDir(), "skipme"), dest = NewDir()
        Put(Path.Combine(src, "a.txt"), "a")
        ' The filter names the source folder itself, skipme, so nothing under it is copied.
        Put(Path.Combine(src, "filters.json"), "[{""name"":""skipme"",""path"":"""",""action"":2}]")
        Call New FileServices(src, "filters.json").copyFolder(src, dest, False, False)
        Assert.False(IO.File.Exists(Path.Combine(dest, "a.txt")))
    End Sub

    <Fact>
    Public Sub FoldersAboveTheSourceAndTheCurrentDirectoryExcludeNothing()
        Dim kit = Path.Combine(NewDir(), "kit"), dest = NewDir()
        Dim src = Path.Combine(kit, "app")
        Put(Path.Combine(src, "top.txt"), "top")
        Put(Path.Combine(src, "sub", "deep.txt"), "deep")
        ' The filter names kit, the source's parent and the current directory. Folders above the
        ' source must not count, so every file still copies.
        Put(Path.Combine(src, "filters.json"), "[{""name"":""kit"",""path"":"""",""action"":2}]")
        Dim cwd = Environment.CurrentDirectory
        Environment.CurrentDirectory = kit
        Try
            Call New FileServices(src, "filters.json").copyFolder(src, dest, False, False)
        Finally
            Environment.CurrentDirectory = cwd
        End Try
        Assert.True(IO.File.Exists(Path.Combine(dest, "top.txt")))
        Assert.True(IO.File.Exists(Path.Combine(dest, "sub", "deep.txt")))
    End Sub

    <Fact>
    Public Sub SettingPermissionsDoesNotWaitForConsoleInput()
        Dim input = Console.In
        ' Queues one line of console input; a setPermissions that read the console would consume
        ' it.
        Console.SetIn(New StringReader("typed" & vbLf))
        Try
            PermissionSetter.setPermissions(NewDir(), "Users", Security.AccessControl.AccessControlType.Allow)
            ' The line is still unread after setPermissions.
            Assert.Equal("typed", Console.In.ReadLine())
        Finally
            ' Restores the original reader for later tests.
            Console.SetIn(input)
        End Try
    End Sub

End Class
