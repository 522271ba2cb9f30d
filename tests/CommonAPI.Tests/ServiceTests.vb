Imports CommonAPI.Helpers
Imports CommonAPI.Management

Public Class ServiceTests

    ''' <summary>A project folder with the app's files in Source and its config mapping; GlobalConfiguration.ProjectPath points at it.</summary>
    Private Shared Function NewApp(Of T As {JaltavelApp, New})(exe As String) As T
        ' GlobalConfiguration is shared state. Each call repoints ProjectPath at a folder from
        ' NewDir, so Install reads the mapping file written below. The app's PhysicalPath is a
        ' second NewDir folder, and Install copies into it.
        Dim project = NewDir()
        GlobalConfiguration.ProjectPath = project
        GlobalConfiguration.EncryptConfig = False
        GlobalConfiguration.AppState.saveLogTo = ""
        Dim app As New T With {.Name = "till", .Executable = exe, .Source = Path.Combine(project, "src"), .PhysicalPath = NewDir(), .Config = "till.config.json"}
        Directory.CreateDirectory(app.Source)
        File.WriteAllText(Path.Combine(app.Source, exe), "binary")
        ' The source config says Mode=test and the mapping below says live. A copied file that
        ' reads live therefore shows that the mapping ran, not only the copy.
        File.WriteAllText(Path.Combine(app.Source, exe & ".config"), "<?xml version=""1.0""?><configuration><appSettings><add key=""Mode"" value=""test""/></appSettings></configuration>")
        Dim cfg As New PayloadConfig With {.Name = "till", .FileName = exe & ".config"}
        cfg.addMap("appSettings", "Mode", "live")
        ' The mapping is saved under the same name as app.Config, inside the project folder that
        ' ProjectPath now names.
        Call New PayloadParser().saveConfig(cfg, Path.Combine(project, "till.config.json"))
        Return app
    End Function

    Private Shared Function ModeIn(configFile As String) As String
        ' Single throws when the file has no Mode entry or more than one, so a duplicated key also
        ' fails the test.
        Return XDocument.Load(configFile).Descendants("add").Single(Function(a) a.@key = "Mode").@value
    End Function

    <Fact>
    Public Sub DesktopAppIsCopiedToItsFolderWithItsConfigMapped()
        Dim app = NewApp(Of JaltavelApp)("till.exe")
        Dim pld As New JaltavelPayload With {.Name = "Till"}
        pld.Applications.Add(app)

        pld.Install(copyfiles:=True)

        Assert.Equal("binary", File.ReadAllText(Path.Combine(app.PhysicalPath, "till.exe")))
        Assert.Equal("live", ModeIn(Path.Combine(app.PhysicalPath, "till.exe.config")))
    End Sub

    <Fact>
    Public Sub ServicePayloadIsCopiedAndMappedAndWithoutAServiceManagerStaysUnregistered()
        Dim app = NewApp(Of JaltavelServiceApp)("worker.exe")
        app.ServiceName = "Till worker"
        Dim srv As New JaltavelService With {.Name = "Workers"}
        srv.Applications.Add(app)
        Dim pld As New JaltavelPayload With {.Name = "Till"}
        pld.Services.Add(srv)

        pld.Install(copyfiles:=True)

        Assert.Equal("live", ModeIn(Path.Combine(app.PhysicalPath, "worker.exe.config")))
        Dim wm As New WindowsManager
        ' The checks use the app's Name "till", not its ServiceName. All four calls returning
        ' False is how the test shows nothing was registered.
        Assert.False(wm.CheckIsInstalled("till"))
        Assert.False(wm.StartService("till"))
        Assert.False(wm.SendCustomCommand("till", "140"))
        Assert.False(wm.StopService("till"))
    End Sub

    <Fact>
    Public Sub RunningProcessIsFoundByFolderAndNameAndCanBeKilled()
        Dim dir = NewDir()
        Dim exe = Path.Combine(dir, "tillwait")
        ' A renamed copy of sleep gives a process name and folder that belong to this test alone.
        ' chmod makes the copy executable before it starts.
        File.Copy("/bin/sleep", exe)
        Process.Start("chmod", "+x " & exe).WaitForExit()
        Dim proc = Process.Start(exe, "60")
        ' The 300 ms pause lets the process show up before the lookups run.
        Threading.Thread.Sleep(300)
        Dim wm As New WindowsManager
        Try
            Assert.True(wm.IsProcessRunning("tillwait", dir))
            ' The same name in another folder must not match, so the lookup goes by folder as well
            ' as by name.
            Assert.False(wm.IsProcessRunning("tillwait", NewDir()))
            Assert.True(New DesktopManager().IsProcessRunning("tillwait", dir))

            Assert.True(wm.KillProcess("tillwait", dir))
            ' KillProcess returning True is not enough on its own: the process must also really
            ' exit within 5 seconds.
            Assert.True(proc.WaitForExit(5000))
        Finally
            ' If an assert failed first, the 60-second sleeper is killed here so it does not
            ' outlive the test.
            If Not proc.HasExited Then proc.Kill()
        End Try
    End Sub

End Class
