Imports CommonAPI.Management

''' <summary>Against the FTP server .ci/run starts: anonymous uploads to ftp://127.0.0.1:2121/files, kept in /srv/welrovo-ftp/files.</summary>
Public Class FtpTests
    Implements IDisposable

    Private Const FtpUrl = "ftp://127.0.0.1:2121/files"
    Private Const FtpFolder = "/srv/welrovo-ftp/files"
    ''' <summary>
    ''' The update server is rooted at the FTP upload folder. Its Files list is what Recorded polls
    ''' for the record of an upload.
    ''' </summary>
    Private ReadOnly server As New UpdateServer.Server With {.FilesRoot = FtpFolder}

    ''' <summary>
    ''' xUnit builds a new instance for each test. Each test therefore starts its own server, points
    ''' the globals at it and signs in, and Dispose stops that server.
    ''' </summary>
    Public Sub New()
        server.AddUser("uploader", "pw")
        server.Start()
        UpdaterGlobals.URL_WEB = server.Url
        GlobalConfiguration.AppState.ftpServerUrl = FtpUrl
        GlobalConfiguration.AppState.saveLogTo = ""
        FTPManager.FtpUserName = "anonymous"
        AppFolder()
        ' Signing in comes before any upload so that the cloud calls made by PackAndUpload are
        ' authorized. "137" is the client code that the record is later checked against.
        SignIn(New CloudManager, "uploader", "pw", "137")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Stop()
    End Sub

    ''' <summary>The cloud's record of the upload, which PackAndUpload sends without waiting for it.</summary>
    Private Function Recorded() As Newtonsoft.Json.Linq.JObject
        ' WaitFor returns quietly after five seconds. If no record came, Single throws on the
        ' empty list and the test fails here.
        WaitFor(Function() server.Files.Count > 0)
        Return server.Files.Single()
    End Function

    <Fact>
    Public Sub PackedProjectIsUploadedByFtpAndListedOnTheCloud()
        Dim project = NewDir()
        ' The random suffix keeps the project name, and so its upload folder, distinct between
        ' runs that share the FTP folder.
        Dim name = "Pos" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim site As New JaltavelSite With {.Name = "PosSite"}
        site.Applications.Add(New JaltavelWebApp With {.Name = "api", .Source = Path.Combine(project, "web")})
        Dim pld As New JaltavelPayload With {.Name = name, .Version = "4.1.0"}
        pld.Sites.Add(site)
        Call New PayloadParser().savePayload(pld, project)
        Directory.CreateDirectory(Path.Combine(project, "web"))
        File.WriteAllText(Path.Combine(project, "web", "index.html"), "<pos/>")
        File.WriteAllText(Path.Combine(project, "web", "trace.log"), "noise")
        ' This is a filter for *.log with an empty path. The assertion below expects it to keep
        ' web\trace.log out of the archive.
        File.WriteAllText(Path.Combine(project, "filters.json"), "[{""name"":""*.log"",""path"":"""",""action"":2}]")

        Call New FTPManager().PackAndUpload(FTPManager.UploadType.Project, "137", project, "upload.zip", "")

        ' The archive lands under the client folder Expo, then the project name, then the Base64
        ' of the UTF-8 version text, then data.zip. For "4.1.0" that folder is "NC4xLjA=".
        Dim uploaded = Path.Combine(FtpFolder, "Expo", name, Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("4.1.0")), "data.zip")
        Using zip = Ionic.Zip.ZipFile.Read(uploaded)
            Assert.Equal("<pos/>", New StreamReader(zip("data/api/index.html").OpenReader()).ReadToEnd())
            ' the project's filters.json leaves out what it excludes
            Assert.False(zip.ContainsEntry("data/api/trace.log"))
            Dim packed = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JaltavelPayload)(New StreamReader(zip("data.json").OpenReader()).ReadToEnd())
            ' The packed data.json rewrites each web app's PhysicalPath as a backslash path inside
            ' the archive, data\<app name>.
            Assert.Equal("data\api", packed.Sites(0).Applications(0).PhysicalPath)
        End Using
        Dim record = Recorded()
        Assert.Equal({"137", name, "4.1.0"}, {CStr(record("ClientCode")), CStr(record("Project")), CStr(record("Version"))})
        ' The recorded Length must equal the size of the final zip on disk.
        Assert.Equal(New FileInfo(uploaded).Length, CLng(record("Length")))
    End Sub

    <Fact>
    Public Sub PackedServiceAppWithASourceRelativeToTheProjectIsUploadedWithItsFiles()
        Dim project = NewDir()
        ' ProjectPath is set so that the relative Source "svc" is resolved against this project
        ' folder.
        GlobalConfiguration.ProjectPath = project
        Dim name = "Pos" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim service As New JaltavelService With {.Name = "PosService"}
        service.Applications.Add(New JaltavelServiceApp With {.Name = "worker", .Source = "svc"})
        Dim pld As New JaltavelPayload With {.Name = name, .Version = "4.1.0"}
        pld.Services.Add(service)
        Call New PayloadParser().savePayload(pld, project)
        Directory.CreateDirectory(Path.Combine(project, "svc"))
        File.WriteAllText(Path.Combine(project, "svc", "worker.exe"), "binary")

        Call New FTPManager().PackAndUpload(FTPManager.UploadType.Project, "137", project, "upload.zip", "")
        ' the cloud stand-in stops only once the record came
        Recorded()

        Using zip = Ionic.Zip.ZipFile.Read(Path.Combine(FtpFolder, "Expo", name, Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("4.1.0")), "data.zip"))
            ' Files of a service app are packed under data/<app name>, just as web apps are.
            Assert.Equal("binary", New StreamReader(zip("data/worker/worker.exe").OpenReader()).ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub CreateFolderMakesTheFolderOnTheServer()
        Dim name = "dir" & Guid.NewGuid().ToString("N").Substring(0, 6)

        ' The random folder name means the Exists check below cannot pass because of an earlier
        ' run.
        Call New FTPManager().CreateFolder(FtpUrl & "/" & name & "/")

        Assert.True(Directory.Exists(Path.Combine(FtpFolder, name)))
    End Sub

End Class
