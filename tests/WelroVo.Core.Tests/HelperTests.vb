Imports Ionic.Zip

Public Class HelperTests

    <Fact>
    Public Sub AddressesForTheWebService()
        Assert.Equal("http://localhost:7788", NetworkHelper.GetIpAddress("localhost", 7788, "http"))
        Dim own = CommonAPI.NetworkManager.GetLocalIPAddress()
        ' "*" is replaced by the machine's own local IP address.
        Assert.Equal("https://" & own & ":443", NetworkHelper.GetIpAddress("*", 443, "https"))
    End Sub

    <Fact>
    Public Sub OldRequestLogsGoIntoTheirDaysArchive()
        ' A unique root is set as WebServicePath, so ZipLogFiles only sees logs that this test
        ' wrote.
        Dim root = Path.Combine(Path.GetTempPath(), "weblogs-" & Guid.NewGuid().ToString("N"))
        Dim logs = Path.Combine(root, "Logs")
        Directory.CreateDirectory(logs)
        AppConfiguration.GetInstance().WebServicePath = root
        Dim day = Now.Date.AddDays(-70)
        Dim log = Function(d As Date, kind As String) As String
                      ' The name carries the log's time as Ticks between the UID prefix and
                      ' "_kind". With the 30-day limit, the file from 70 days ago is archived and
                      ' yesterday's file stays.
                      Dim f = Path.Combine(logs, "7379SNFZ-" & d.Ticks & "_" & kind & ".json")
                      IO.File.WriteAllText(f, "{}")
                      Return f
                  End Function
        log(day.AddHours(1), "request")
        Dim recent = log(Now.AddDays(-1), "request")
        ' notes.json does not follow the log naming, and it must be left where it is.
        IO.File.WriteAllText(Path.Combine(logs, "notes.json"), "{}")

        FileSystemHelper.ZipLogFiles(30)
        ' Later logs of the same day are added to its archive.
        log(day.AddHours(2), "response")
        ' The second run must add to the day's existing zip rather than replace it. Both kinds
        ' being listed below proves that.
        FileSystemHelper.ZipLogFiles(30)

        Dim zip = Path.Combine(logs, "backup", day.ToString("yyyy_MM_dd") & ".zip")
        Using z = ZipFile.Read(zip)
            ' Each entry is reduced to the kind after its last underscore, and the kinds are
            ' sorted before comparing.
            Assert.Equal({"request", "response"}, z.Entries.Select(Function(e) Path.GetFileNameWithoutExtension(e.FileName).Split("_"c).Last()).OrderBy(Function(n) n).ToArray())
        End Using
        Assert.Equal({Path.GetFileName(recent), "notes.json"}.OrderBy(Function(n) n), Directory.GetFiles(logs).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n))
        ' No unpacked day folder may be left under backup.
        Assert.False(Directory.Exists(Path.Combine(logs, "backup", day.ToString("yyyy_MM_dd"))))
    End Sub

End Class

Public Class BuildProjectLogicTests

    <Fact>
    Public Sub WebHostAndAuditServiceGetTheConfiguration()
        Dim root = Path.Combine(Path.GetTempPath(), "handon-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(root)
        Dim cfg = AppConfiguration.GetInstance()
        ' Both paths point at one folder, so the host's .exe.config and config.json are both read
        ' from root below.
        cfg.WebServicePath = root
        cfg.WinServicePath = root
        cfg.ServerAddress = "localhost"
        cfg.WebServicePort = 7790
        cfg.UID = "7379SNFZ"
        cfg.Debugging = True
        CommonAPI.GlobalConfiguration.EncryptConfig = False

        Assert.True(BuildProjectLogic.TransformConfiguration())
        Assert.True(BuildProjectLogic.TransformServiceConfiguration())

        Dim settings = XDocument.Load(Path.Combine(root, "WebCoreHost.exe.config")).Descendants("add").ToDictionary(Function(e) e.Attribute("key").Value, Function(e) e.Attribute("value").Value)
        Assert.Equal("http://localhost:7790/", settings("BaseAddress"))
        Assert.Equal("7379SNFZ", settings("UID"))
        Assert.Equal("True", settings("Debugging"))
        ' config.json can be read as plain JSON because EncryptConfig was turned off above.
        Assert.Equal(7790, Newtonsoft.Json.JsonConvert.DeserializeObject(Of AppConfiguration)(IO.File.ReadAllText(Path.Combine(root, "config.json"))).WebServicePort)
    End Sub

End Class
