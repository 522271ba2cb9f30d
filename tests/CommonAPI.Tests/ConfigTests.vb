Imports CommonAPI.Management

Public Class ConfigTests

    <Fact>
    Public Sub AnInstallerThePlugInLacksIsPassedOverAndTheConfigIsStillMappedAndRead()
        ' Static settings shared across tests: the file stays unencrypted, so Web.config can be
        ' read back as XML afterwards.
        GlobalConfiguration.EncryptConfig = False
        GlobalConfiguration.AppState.saveLogTo = ""
        ' The plug-in folder as ConfigManager names it, holding a DLL with no installer types.
        Dim parsers = AppDomain.CurrentDomain.BaseDirectory & "parsers\"
        Dim madeFolder = Not Directory.Exists(parsers)
        Directory.CreateDirectory(parsers)
        Dim plugIn = parsers & "WMSParser.dll"
        ' Any DLL without installer types will do, so the JSON library's assembly is copied in
        ' under the plug-in's name; overwrite is on so a leftover copy does no harm.
        File.Copy(GetType(Newtonsoft.Json.JsonConvert).Assembly.Location, plugIn, True)
        Try
            Dim webConfig = Path.Combine(NewDir(), "Web.config")
            File.WriteAllText(webConfig, "<?xml version=""1.0""?><configuration><appSettings><add key=""Mode"" value=""test""/></appSettings></configuration>")
            Dim cfg As New PayloadConfig With {.Name = "api"}
            cfg.addMap("appSettings", "Mode", "live")
            ' This mapping names an installer the plug-in lacks; updateConfig must pass over it
            ' and still return True.
            cfg.CustomMappings.Add(New CustomMappings With {.Installer = "NoSuchInstaller", .FileName = "settings.xml"})

            Assert.True(New ConfigManager().updateConfig(webConfig, cfg, webConfig))

            ' Mode has changed from test to live in the file itself.
            Assert.Equal("live", XDocument.Load(webConfig).Descendants("add").Single(Function(a) a.@key = "Mode").@value)
            ' Reading the config back through GetConfig also finds Mode mapped to live.
            Assert.Equal("live", ConfigManager.GetConfig("api", webConfig, "NLogParser").Mappings.Single(Function(m) m.Key = "Mode").Value)
        Finally
            File.Delete(plugIn)
            ' The folder is removed only if this test created it.
            If madeFolder Then Directory.Delete(parsers)
        End Try
    End Sub

End Class
