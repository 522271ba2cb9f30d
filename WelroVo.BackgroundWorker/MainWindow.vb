''' <summary>
''' The worker's window: on load it reads backgroundworker.config, registers the worker to start with
''' the user's session where StartOnBoot is set, starts the programs at the configured locations that
''' are not yet running and, where EnableSmartProcessRestart is set, starts again one that has exited
''' or could not be started.
''' It shows the state of each program.
''' </summary>
Public Class MainWindow
  Inherits Form

  Private ReadOnly Programs As New Dictionary(Of String, Process)
  Private ReadOnly State As New Label With {.Dock = DockStyle.Fill}
  Private WithEvents Watch As New Timer With {.Interval = 1000}

  Sub New()
    Text = "WelroVo Background Worker"
    ClientSize = New Size(480, 90)
    Controls.Add(State)
  End Sub

  Private Sub MainWindow_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    AppConfiguration.GetInstance().Load()
    Dim config = AppConfiguration.GetInstance()
    Dim run = My.Computer.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Run")
    If config.StartOnBoot Then run.SetValue("WelroVo.BackgroundWorker", Application.ExecutablePath) Else run.DeleteValue("WelroVo.BackgroundWorker", False)
    For Each program In {config.WelroVoControlPanelLocation, config.WelroVoAuditServiceLocation, config.WelroVoWebServiceLocation}.Where(Function(l) l <> "")
      Programs(program) = If(Process.GetProcessesByName(Path.GetFileNameWithoutExtension(program)).FirstOrDefault(), Start(program))
    Next
    Watch.Start()
    ShowState()
  End Sub

  Private Sub Watch_Tick(sender As Object, e As EventArgs) Handles Watch.Tick
    If AppConfiguration.GetInstance().EnableSmartProcessRestart Then
      For Each program In Programs.Keys.ToList()
        If If(Programs(program)?.HasExited, True) Then Programs(program) = Start(program)
      Next
    End If
    ShowState()
  End Sub

  Private Sub MainWindow_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
    Watch.Dispose()
  End Sub

  ''' <summary>Nothing, which the window shows as not started, where the program cannot be started.</summary>
  Private Function Start(program As String) As Process
    Try
      Return Process.Start(program)
    Catch ex As Exception
      Debug.WriteLine("Cannot start " & program & ": " & ex.Message)
      Return Nothing
    End Try
  End Function

  Private Sub ShowState()
    State.Text = String.Join(vbCrLf, Programs.Select(Function(p) p.Key & ": " & If(p.Value Is Nothing, "not started", If(p.Value.HasExited, "exited", "running, process " & p.Value.Id))))
  End Sub
End Class
