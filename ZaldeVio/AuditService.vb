''' <summary>
''' The work of the service "WelroVo.AuditService": a timer that runs the fiscal middleware (when
''' UserSettings.FiscalMiddlewareEnabled) and the audit worker on each tick, and the custom commands
''' of SDCInternalCommands. Ticks and commands run one at a time; a tick that finds work still
''' running is skipped.
''' </summary>
Public Class AuditService
    Private ReadOnly host As AuditServiceMain
    Private ReadOnly gate As New Object
    Private WithEvents timer As New Timers.Timer

    Public Property AuditWorker As AuditWorker
    Public Property FiscalMiddleware As FiscalMiddleware

    ''' <summary>Creates the workers as the configuration says and starts the timer.</summary>
    Public Sub New(host As AuditServiceMain)
        Me.host = host
        NetworkWorker.LogToFile("Audit service starting for " & AppConfiguration.GetInstance.UID)
        CreateWorkers()
        EnableTimer()
    End Sub

    Private Sub CreateWorkers()
        AuditWorker = New AuditWorker(Date.MinValue, Now)
        FiscalMiddleware = If(AppConfiguration.GetInstance.UserSettings.FiscalMiddlewareEnabled, New FiscalMiddleware(AppConfiguration.GetInstance.AuditInterval), Nothing)
    End Sub

    ''' <summary>Ticks every UserSettings.ServiceTimerInterval (TimeSpan text).</summary>
    Public Sub EnableTimer()
        timer.Interval = TimeSpan.Parse(AppConfiguration.GetInstance.UserSettings.ServiceTimerInterval).TotalMilliseconds
        timer.Start()
        NetworkWorker.LogToFile("Timer started: every " & AppConfiguration.GetInstance.UserSettings.ServiceTimerInterval)
    End Sub

    Public Sub DisableTimer()
        timer.Stop()
        NetworkWorker.LogToFile("Timer stopped")
    End Sub

    Private Sub timer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles timer.Elapsed
        If Not Threading.Monitor.TryEnter(gate) Then Return
        Try
            NetworkWorker.LogToFile("Timer tick")
            If FiscalMiddleware IsNot Nothing Then FiscalMiddleware.Work()
            AuditWorker.Work()
        Catch ex As Exception
            NetworkWorker.LogToFile("Error: " & ex.Message)
        Finally
            Threading.Monitor.Exit(gate)
        End Try
    End Sub

    Public Sub OnCustomCommand(command As Integer)
        NetworkWorker.LogToFile("Custom command " & command & ": " & CType(command, SDCInternalCommands).ToString)
        SyncLock gate
            Select Case command
                Case SDCInternalCommands.StopService
                    host.Stop()
                Case SDCInternalCommands.StopTimers
                    DisableTimer()
                Case SDCInternalCommands.StartTimers
                    EnableTimer()
                Case SDCInternalCommands.GetNtpTime
                    NTPHelper.GetAccurateTime()
                Case SDCInternalCommands.EmitVersion
                    NetworkWorker.GetInstance.Log("Audit service version " & GetType(AuditService).Assembly.GetName().Version.ToString)
                Case SDCInternalCommands.UpdateConfiguration, SDCInternalCommands.SetSdcLanguage
                    ReloadConfiguration()
                Case SDCInternalCommands.PostAuditPackages
                    AuditWorker.DataSource.GetDataSource()
                    AuditWorker.Work()
                Case SDCInternalCommands.GetNotifyCommands
                    NetworkWorker.GetInstance.GetNotifyCommands()
                Case SDCInternalCommands.ProofOfAuditRequest
                    If AppConfiguration.GetInstance.IsLocalAudit Then AuditWorker.LocalProof() Else AuditWorker.Proof()
                Case SDCInternalCommands.LaunchDebugger
                    System.Diagnostics.Debugger.Launch()
                Case Else
                    NetworkWorker.LogToFile("Nothing to do for command " & command)
            End Select
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads config.json beside the service again, as the control panel last handed it on, and
    ''' rebuilds the workers and the timer from it.
    ''' </summary>
    Private Sub ReloadConfiguration()
        Dim file = AppDomain.CurrentDomain.BaseDirectory & "\config.json"
        Try
            AppConfiguration.Deserialize(IO.File.ReadAllText(file), False)
            CreateWorkers()
            If timer.Enabled Then EnableTimer()
        Catch ex As Exception
            NetworkWorker.LogToFile("Error while reading " & file & ": " & ex.Message)
        End Try
    End Sub
End Class
