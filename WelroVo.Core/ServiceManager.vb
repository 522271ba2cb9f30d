Imports CommonAPI.Management

''' <summary>
''' The audit service (ZaldeVio.exe in ServicePath). Installed as the Windows service ServiceName,
''' it is run and sent commands through the service control manager; otherwise its program is run
''' here (under Mono with mono-service).
''' </summary>
Public Class ServiceManager
    Inherits ManagerBase

    ''' <summary>The service's name (ZaldeVio's AuditServiceMain.ServiceName).</summary>
    Public Property ServiceName As String = "WelroVo.AuditService"

    Public Sub New(path As String, exe As String, displayName As String)
        MyBase.New(path, exe, displayName)
    End Sub

    Private Function IsInstalled() As Boolean
        Return New WindowsManager().CheckIsInstalled(ServiceName)
    End Function

    Private Function IsInstalledAndRunning() As Boolean
        Try
            Return IsInstalled() AndAlso New ServiceProcess.ServiceController(ServiceName).Status = ServiceProcess.ServiceControllerStatus.Running
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The process that holds mono-service's lock (its id is in the lock file), when it is alive.
    ''' A lock left by a process that was killed is removed, as it would keep the service from
    ''' starting.
    ''' </summary>
    Private Function MonoServiceHolder() As Process
        Dim lockFile = Path.Combine(Path.GetTempPath(), Executable & ".lock")
        If Not OnMono OrElse Not IO.File.Exists(lockFile) Then Return Nothing
        Try
            Dim pid As Integer
            If Integer.TryParse(IO.File.ReadAllText(lockFile).Trim(), pid) Then
                Dim holder = Process.GetProcessById(pid)
                If Not holder.HasExited Then Return holder
            End If
        Catch ex As ArgumentException
            ' No process with that id.
        End Try
        IO.File.Delete(lockFile)
        Return Nothing
    End Function

    Public Function IsServiceRunning() As Boolean
        Return ProcessAlive OrElse IsInstalledAndRunning() OrElse RunningElsewhere() OrElse MonoServiceHolder() IsNot Nothing
    End Function

    ''' <summary>
    ''' Stops the running service, else starts it: False, with the status Error or UnInstalled,
    ''' when it does not start.
    ''' </summary>
    Public Function Toggle() As Boolean
        If IsServiceRunning() Then
            [Stop]()
            Return True
        End If
        If IsInstalled() Then
            Status = If(New WindowsManager().StartService(ServiceName), ServiceStatus.Running, ServiceStatus.Error)
        ElseIf Not IO.File.Exists(ExecutablePath) Then
            Status = ServiceStatus.UnInstalled
        Else
            Try
                ' As the README starts it: the folder as -d: and the bare file name, which names the
                ' service's domain (CommonAPI's log file takes that name).
                StartProcess("mono-service", "--no-daemon -d:""" & ServicePath & """", False, Executable)
                If OwnProcess.WaitForExit(1000) Then OwnProcess = Nothing
                Status = If(OwnProcess Is Nothing, ServiceStatus.Error, ServiceStatus.Running)
            Catch ex As Exception
                CommonAPI.Debugger.Log("Error while starting " & DisplayName & ": " & ex.Message)
                Status = ServiceStatus.Error
            End Try
        End If
        Return Status = ServiceStatus.Running
    End Function

    Public Sub [Stop]()
        If ProcessAlive Then
            StopProcess()
        ElseIf IsInstalledAndRunning() Then
            Call New WindowsManager().StopService(ServiceName)
        ElseIf RunningElsewhere() Then
            Call New WindowsManager().KillProcess(Executable, ServicePath)
        Else
            Dim holder = MonoServiceHolder()
            If holder IsNot Nothing Then Process.Start(New ProcessStartInfo("kill", "-TERM " & holder.Id) With {.UseShellExecute = False}).WaitForExit()
        End If
        Status = ServiceStatus.Stopped
    End Sub

    ''' <summary>
    ''' Sends a custom command (ZaldeVio's SDCInternalCommands, 128-255) through the service control
    ''' manager; False when it cannot be delivered.
    ''' </summary>
    Public Function SendCommand(command As Integer) As Boolean
        Dim sent = New WindowsManager().SendCustomCommand(ServiceName, CStr(command))
        CommonAPI.Debugger.Log("Command " & command & " to " & ServiceName & If(sent, " sent", " not delivered"))
        Return sent
    End Function

End Class
