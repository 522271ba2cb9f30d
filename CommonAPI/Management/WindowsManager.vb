' Finds or kills local processes by comparing the full path of their main module, and controls
' Windows services through ServiceController, reporting success as a Boolean. It also installs and
' removes the services described by a payload. Uninstall reads the payload from a file and hands
' it to UninstallPackage. UninstallPackage walks each service and its applications, removes each
' one through the shared ServiceInstaller and reports its Removed status. It drives Progress and
' Total downward so that ProgressChanged listeners can follow the work.
Imports CommonAPI.WindowsServices
Imports System.ServiceProcess
Namespace Management
Partial Public Class WindowsManager
    Inherits Manager
    Implements IProgressCounter

    ''' <summary>
    ''' One installer instance serves every uninstall; UninstallPackage resets its INSTALL_PROGRESS
    ''' to 0 when it finishes.
    ''' </summary>
    Private Property SrvInstaller As New ServiceInstaller

    Function IsProcessRunning(exe As String, Optional path As String = "") As Boolean
        ' Process names come without the extension, so ".exe" is stripped before the lookup; the
        ' match then needs the full path of path & "\" & exe (GetFullPath normalizes its
        ' separators) to equal the module's file name, case included.
        Dim procs() = Process.GetProcessesByName(exe.Replace(".exe", ""))
        Debugger.Log("Checking if executable is running: " & exe)
        For Each proc In procs
            ' Exited processes are skipped before their MainModule is read.
            If proc.HasExited Then
            Else
                ' With path "C:\App" and exe "svc.exe" the candidate is "C:\App\svc.exe"; with the
                ' default empty path it becomes "\svc.exe", which GetFullPath resolves against the
                ' root of the current drive.
                If IO.Path.GetFullPath(path & "\" & exe) = proc.MainModule.FileName Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function
    Function KillProcess(exe As String, Optional path As String = "") As Boolean
        Dim procs() = Process.GetProcessesByName(exe.Replace(".exe", ""))
        For Each proc In procs
            Debug.WriteLine(proc.MainModule.FileName)
            ' Only the first process whose path matches is killed, and the function returns True
            ' right after.
            If IO.Path.GetFullPath(path & "\" & exe) = proc.MainModule.FileName Then
                proc.Kill()
                Return True
            End If
        Next
        Return False
    End Function

    Function SendCustomCommand(serviceName As String, command As String) As Boolean
        Dim s As New ServiceController(serviceName)
        If s IsNot Nothing Then
            Try
                ' The command text goes through CInt, so a non-numeric string throws inside the
                ' Try and yields False.
                s.ExecuteCommand(CInt(command))
            Catch ex As Exception
                Return False
            End Try
            Return True
        End If
        Return False
    End Function

    Function UnpauseService(serviceName As String) As Boolean
        Dim s As New ServiceController(serviceName)
        If s IsNot Nothing Then
            Try
                ' A service that cannot pause and continue is left unchanged, yet the call still
                ' returns True.
                If s.CanPauseAndContinue Then
                    s.Continue()
                End If
            Catch ex As Exception
                Return False
            End Try
            Return True
        End If
        Return False
    End Function
    Function PauseService(serviceName As String) As Boolean
        Dim s As New ServiceController(serviceName)
        If s IsNot Nothing Then
            Try
                If s.CanPauseAndContinue Then
                    s.Pause()
                End If
            Catch ex As Exception
                Return False
            End Try
            Return True
        End If
        Return False
    End Function

    Function RestartService(serviceName As String) As Boolean
        Dim s As New ServiceController(serviceName)
        If s IsNot Nothing Then
            Try
                If s.CanStop Then
                    s.Stop()
                    ' WaitForStatus has no timeout here, so the call blocks until the service
                    ' reports Stopped before Start is issued; a service that cannot stop is not
                    ' touched and True is returned.
                    s.WaitForStatus(ServiceControllerStatus.Stopped)
                    s.Start()
                End If
            Catch ex As Exception
                Return False
            End Try
            Return True
        End If
        Return False
    End Function
    Function StopService(serviceName As String) As Boolean
        Dim s As New ServiceController(serviceName)
        If s IsNot Nothing Then
            Try
                If s.CanStop Then
                    s.Stop()
                End If
            Catch ex As Exception
                Return False
            End Try
            Return True
        End If
        Return False
    End Function
    Sub InstallPackage(pld As JaltavelPayload, Optional copyFiles As Boolean = True, Optional configOnly As Boolean = False, Optional serviceStartMode As Integer = ServiceProcess.ServiceStartMode.Automatic)
        ' Installs from the global project path, passing Nothing as the third argument and
        ' forwarding the start mode as an Integer.
        InstallService(GlobalConfiguration.ProjectPath, pld, Nothing, copyFiles, configOnly, serviceStartMode)

    End Sub
    Function CheckIsInstalled(srvName As String) As Boolean
        Dim s As New ServiceController(srvName)
        If s Is Nothing Then
            Return False
        End If
        Try
            ' The scan matches ServiceName exactly; the debug lines read from the controller s,
            ' and any exception ends in False.
            For Each sd In ServiceController.GetServices()
                If sd.ServiceName = srvName Then
                    Debug.WriteLine("------------")
                    Debug.WriteLine("Service name: " & s.ServiceName.ToString)
                    Debug.WriteLine("Service display name: " & s.DisplayName.ToString)
                    Debug.WriteLine("Service status: " & s.Status.ToString)
                    Debug.WriteLine("------------")
                    Return True
                End If
            Next
        Catch ex As Exception

        End Try
        Return False

    End Function
    Sub UninstallPackage(pld As JaltavelPayload)


        If pld Is Nothing Then Return

        ' Progress counts down from Total. Starting from Uninstall's 100 with two services of one
        ' application each: Total 160, Progress 160. The first service takes it to 140, then 110
        ' and 80, with Total 170. The second takes it to 60, 30 and 0.
        Total += pld.Services.Count * 30

        Progress = Total
        For Each srv In pld.Services
            Progress -= 20
            ' The Progress setter already raises ProgressChanged, so listeners get several events
            ' per step.
            RaiseEvent ProgressChanged(Me)
            Total += srv.Applications.Count * 10

            If srv.Applications.Count > 0 Then

                RaiseEvent ProgressChanged(Me)
                Dim progpart As Single = 50 / srv.Applications.Count

                For Each srvApp In srv.Applications


                    Progress -= 30
                    RaiseEvent ProgressChanged(Me)
                    Dim parsedSrc As String = srvApp.Source
                    Dim parsedDest As String = srvApp.PhysicalPath
                    Dim parsedConfig As String = srvApp.Config


                    Debugger.Log("Uninstalling service #" & srvApp.Name & " @ " & srvApp.PhysicalPath & "\" & srvApp.Executable)
                    ' The service is identified by the full path of its executable together with
                    ' its name.
                    SrvInstaller.UninstallService(srvApp.PhysicalPath & "\" & srvApp.Executable, srvApp.Name)
                    Debugger.Log("Uninstall complete...")

                    Progress -= 30
                    ' Marks the application as Removed for this payload and service once the
                    ' installer call has returned.
                    CloudServiceManager.updateApplicationStatusAsync(pld, srv, srvApp, JaltavelServiceInstallStatus.Removed)
                    RaiseEvent ProgressChanged(Me)

                Next
            End If
        Next
        ' Both counters are reset so that a later run starts from zero.
        SrvInstaller.INSTALL_PROGRESS = 0
        Progress = 0

        RaiseEvent ProgressChanged(Me)
    End Sub
    Sub Uninstall(projectPath As String, data As String)
        Progress = 100
        Total = 100
        RaiseEvent ProgressChanged(Me)
        Dim pld = New JaltavelPayload
        ' The data file is resolved relative to projectPath; if it is missing, listeners only see
        ' the 100 of 100 event.
        If IO.File.Exists(projectPath & "\" & data) Then
            Dim psp As New PayloadParser
            pld = psp.Load(projectPath & "\" & data, True, False)
            UninstallPackage(pld)
        End If
    End Sub

    Public Event ProgressChanged(sender As IProgressCounter) Implements IProgressCounter.ProgressChanged

    Private Property Total As Integer Implements IProgressCounter.Total

    Dim _current As Integer
    Private Property Progress As Integer Implements IProgressCounter.Progress
        Get
            Return _current
        End Get
        Set(value As Integer)
            ' Every assignment notifies listeners, including each decrement inside
            ' UninstallPackage.
            _current = value
            RaiseEvent ProgressChanged(Me)
        End Set
    End Property


    Function StartService(srvName As String) As Boolean
        Dim s As New ServiceController(srvName)
        If s Is Nothing Then
            Return False
        End If
        Try
            ' True only when Start was issued on a service that was not running; an already
            ' running service or a failure gives False.
            If s.Status <> ServiceControllerStatus.Running Then
                s.Start()
                Return True
            End If
        Catch ex As Exception

        End Try
        Return False

    End Function

End Class
End Namespace
