Imports Microsoft.Win32
Imports Newtonsoft.Json

''' <summary>
''' Each test gets its own folder of shell-script programs and configures MainWindow through
''' backgroundworker.config. It then pumps the message loop and reads two things: the text of the
''' window's first control, and each program's .pids file. Dispose kills every process that was
''' recorded, so none outlive the test.
''' </summary>
Public Class MainWindowTests
  Implements IDisposable

  Const RunKey = "Software\Microsoft\Windows\CurrentVersion\Run"
  ''' <summary>
  ''' The folder name is unique per instance, and xUnit builds a new instance for each test, so
  ''' tests never share .pids files.
  ''' </summary>
  ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "bw-" & Guid.NewGuid().ToString("N"))
  ''' <summary>
  ''' Holds processes a test starts itself; Dispose adds the ones found through the .pids files
  ''' before killing them.
  ''' </summary>
  ReadOnly Others As New List(Of Process)

  Sub New()
    Directory.CreateDirectory(Dir)
  End Sub

  ''' <summary>A small program that notes its process id in &lt;program&gt;.pids, then waits.</summary>
  Private Function Program(name As String) As String
    Dim file = Path.Combine(Dir, name)
    ' Each start appends the shell's pid ($$) to <program>.pids, and exec hands that same pid to
    ' sleep. The line count is therefore the number of starts, and the last line is the running
    ' process.
    IO.File.WriteAllText(file, "#!/bin/sh" & vbLf & "echo $$ >> ""$0.pids""" & vbLf & "exec sleep 600" & vbLf)
    ' Without the execute bit the window could not start the script at all.
    Process.Start("chmod", "+x " & file).WaitForExit()
    Return file
  End Function

  Private Shared Function Pids(program As String) As String()
    ' A program that was never started has no .pids file and gives an empty array, so callers can
    ' test Length = 0 instead of catching an exception.
    Return If(IO.File.Exists(program & ".pids"), IO.File.ReadAllLines(program & ".pids"), {})
  End Function

  ''' <summary>Writes backgroundworker.config beside the assembly and shows the window.</summary>
  Private Shared Function Open(controlPanel As String, audit As String, web As String, restart As Boolean, onBoot As Boolean) As MainWindow
    IO.File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & "\backgroundworker.config", JsonConvert.SerializeObject(New With {
      .StartOnBoot = onBoot, .WelroVoControlPanelLocation = controlPanel, .WelroVoAuditServiceLocation = audit,
      .WelroVoWebServiceLocation = web, .EnableSmartProcessRestart = restart}))
    Dim window As New MainWindow
    window.Show()
    Return window
  End Function

  ''' <summary>
  ''' Keeps the form's queued messages processed on this thread for up to the given seconds,
  ''' returning early once done is true; it polls every 50 ms.
  ''' </summary>
  Private Shared Sub Pump(seconds As Double, Optional done As Func(Of Boolean) = Nothing)
    Dim until = Date.Now.AddSeconds(seconds)
    While Date.Now < until AndAlso (done Is Nothing OrElse Not done())
      Application.DoEvents()
      Threading.Thread.Sleep(50)
    End While
  End Sub

  <Fact>
  Sub StartsTheProgramsPastOneThatCannotStartAndStartsAgainOneThatExitsOrCanStartLater()
    ' Nothing exists at this path yet. The window must report it as not started, then start it
    ' once Program("missing") creates it later in the test.
    Dim missing = Path.Combine(Dir, "missing")
    Dim programs = {Program("cp"), Program("web")}
    Using window = Open(programs(0), missing, programs(1), restart:=True, onBoot:=True)
      Dim run = Registry.CurrentUser.OpenSubKey(RunKey, True)
      ' onBoot:=True must register the executable under the current user's Run key; the value is
      ' deleted at once so the test leaves no startup entry behind.
      Assert.Equal(Application.ExecutablePath, run.GetValue("WelroVo.BackgroundWorker"))
      run.DeleteValue("WelroVo.BackgroundWorker")
      Pump(5, Function() programs.All(Function(p) Pids(p).Length = 1))
      Assert.All(programs, Sub(p) Assert.Single(Pids(p)))
      Assert.Contains(missing & ": not started", window.Controls(0).Text)

      ' Killing the web program with restart on must make the window start it again, which appends
      ' a second pid to its file.
      Process.GetProcessById(CInt(Pids(programs(1))(0))).Kill()
      Pump(5, Function() Pids(programs(1)).Length = 2)
      Assert.Equal(2, Pids(programs(1)).Length)

      ' Creates the script at the path that failed earlier; the window must pick it up while it
      ' stays open.
      Program("missing")
      Pump(5, Function() Pids(missing).Length = 1)
      Assert.Single(Pids(missing))
    End Using
  End Sub

  <Fact>
  Sub LeavesUnsetAndRunningProgramsAloneAndRestartsNoneWhenSmartRestartIsOff()
    Dim web = Program("web")
    ' A copy of sleep under its own name, started before the window opens. This checks that the
    ' window recognises a program already running by its path and reports that process instead of
    ' starting another.
    Dim running = Path.Combine(Dir, "bwsleep")
    IO.File.Copy("/bin/sleep", running)
    Others.Add(Process.Start(running, "600"))
    ' An empty control panel path gets no status line, as the exact text compared below shows.
    Using window = Open("", running, web, restart:=False, onBoot:=False)
      Pump(5, Function() Pids(web).Length = 1)
      ' Status lines are joined by CRLF, audit service first, then web service.
      Assert.Equal(running & ": running, process " & Others(0).Id & vbCrLf & web & ": running, process " & Pids(web)(0), window.Controls(0).Text)
      ' onBoot:=False must leave no Run value.
      Assert.Null(Registry.CurrentUser.OpenSubKey(RunKey).GetValue("WelroVo.BackgroundWorker"))

      Process.GetProcessById(CInt(Pids(web)(0))).Kill()
      ' With smart restart off, three seconds later there is still only one pid and the status
      ' ends with exited.
      Pump(3)
      Assert.Single(Pids(web))
      Assert.EndsWith(web & ": exited", window.Controls(0).Text)
    End Using
  End Sub

  Sub Dispose() Implements IDisposable.Dispose
    ' Collects every pid any script recorded; FirstOrDefault gives Nothing for processes already
    ' gone, and the filter below skips those.
    For Each pid In Directory.GetFiles(Dir, "*.pids").SelectMany(AddressOf IO.File.ReadAllLines)
      Others.Add(Process.GetProcesses().FirstOrDefault(Function(p) p.Id = CInt(pid)))
    Next
    For Each p In Others.Where(Function(o) o IsNot Nothing AndAlso Not o.HasExited)
      p.Kill()
    Next
    ' Removes the scripts and pid files recursively after the kills.
    Directory.Delete(Dir, True)
  End Sub
End Class
