''' <summary>
''' PageHelper after the PIN check. GoToControlPanel itself cannot run under Mono: its body uses
''' WindowInteropHelper (PresentationFramework), so Mono refuses to compile the whole method.
''' </summary>
Public Class PageHelperTests
    <Fact>
    Public Sub StartupScriptRunsWithTheMethodsTheProgramSet()
        ' The script lives under the program folder in src\scripts. The test creates the folder
        ' and deletes only the file afterwards.
        Dim file = AppDomain.CurrentDomain.BaseDirectory & "\src\scripts\startup.js"
        IO.Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\src\scripts")
        Try
            IO.File.WriteAllText(file, "started(owinManager.Executable);")
            ' The OwinManager's Executable is "WebCoreHost.exe". That is the value the script
            ' reads through owinManager and passes on to started.
            CommonAPIGlobals.DynamicScriptManager = New DynamicScriptManager(Nothing, New OwinManager(AppDomain.CurrentDomain.BaseDirectory, "WebCoreHost.exe", "WebCoreHost"), Nothing, Nothing)
            Dim got As String = Nothing
            ' The script may call back on another thread, so the test blocks on this event for up
            ' to 10 seconds instead of reading got at once.
            Dim ran As New Threading.ManualResetEventSlim()
            ' "started" is registered before RunStartupScript, so the name already exists when the
            ' script calls it.
            CommonAPIGlobals.DynamicScriptManager.SetMethod("started", New Action(Of String)(Sub(s)
                                                                                                 got = s
                                                                                                 ran.Set()
                                                                                             End Sub))
            PageHelper.RunStartupScript()
            Assert.True(ran.Wait(10000))
            Assert.Equal("WebCoreHost.exe", got)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub
End Class
