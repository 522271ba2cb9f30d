Public Enum ServiceStatus
    Running
    Stopped
    ''' <summary>Running under the Windows service control manager, not started by this program.</summary>
    Auto
    UnInstalled
    IncorrectPath
    [Error]
    ''' <summary>Running with AppConfiguration.Debugging on.</summary>
    Debugging
End Enum

''' <summary>
''' A part of the program with a state: the services and servers it runs, the smart card and the
''' scripts.
''' </summary>
Public Interface IServiceManager
    Event StatusChanged(sender As IServiceManager, status As ServiceStatus)
    Property Status As ServiceStatus
End Interface

''' <summary>
''' The state, its event and the program (folder, executable, name) that each manager stands for;
''' and the process of that program when the manager started it.
''' </summary>
Public MustInherit Class ManagerBase
    Implements IServiceManager

    Public Event StatusChanged As IServiceManager.StatusChangedEventHandler Implements IServiceManager.StatusChanged

    Public Property ServicePath As String
    Public Property Executable As String
    Public Property DisplayName As String

    Private _status As ServiceStatus = ServiceStatus.Stopped
    ''' <summary>Raises StatusChanged when the value changes.</summary>
    Public Property Status As ServiceStatus Implements IServiceManager.Status
        Get
            Return _status
        End Get
        Set(value As ServiceStatus)
            If value = _status Then Return
            _status = value
            RaiseEvent StatusChanged(Me, value)
        End Set
    End Property

    Protected Sub New(path As String, exe As String, name As String)
        ServicePath = path
        Executable = exe
        DisplayName = name
    End Sub

    Protected Shared ReadOnly OnMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

    Protected ReadOnly Property ExecutablePath As String
        Get
            Return IO.Path.Combine(If(ServicePath, ""), Executable)
        End Get
    End Property

    Protected Property OwnProcess As Process

    Protected ReadOnly Property ProcessAlive As Boolean
        Get
            Return OwnProcess IsNot Nothing AndAlso Not OwnProcess.HasExited
        End Get
    End Property

    ''' <summary>
    ''' Starts the program; under Mono through the runner (mono, mono-service), as Mono runs .exe
    ''' files. When it ends, the status becomes Stopped.
    ''' </summary>
    Protected Sub StartProcess(monoRunner As String, Optional monoOptions As String = "", Optional redirectInput As Boolean = False, Optional monoProgram As String = Nothing)
        Dim info As New ProcessStartInfo With {.UseShellExecute = False, .RedirectStandardInput = redirectInput, .WorkingDirectory = ServicePath}
        If OnMono Then
            info.FileName = monoRunner
            info.Arguments = (monoOptions & " """ & If(monoProgram, ExecutablePath) & """").Trim()
        Else
            info.FileName = ExecutablePath
        End If
        CommonAPI.Debugger.Log("Starting " & DisplayName & ": " & info.FileName & " " & info.Arguments)
        OwnProcess = New Process With {.StartInfo = info, .EnableRaisingEvents = True}
        Dim started = OwnProcess
        AddHandler started.Exited, Sub()
                                       If OwnProcess Is started Then Status = ServiceStatus.Stopped
                                   End Sub
        started.Start()
    End Sub

    ''' <summary>
    ''' Asks the started program to end (SIGTERM under Mono, Enter on its input when redirected),
    ''' and kills it after the wait. The process is let go first, so its end does not set the
    ''' status: the caller does.
    ''' </summary>
    Protected Sub StopProcess(Optional waitMs As Integer = 10000)
        Dim p = OwnProcess
        OwnProcess = Nothing
        If p Is Nothing OrElse p.HasExited Then Return
        Dim asked = False
        Try
            If p.StartInfo.RedirectStandardInput Then
                p.StandardInput.WriteLine()
                asked = True
            ElseIf OnMono Then
                Process.Start(New ProcessStartInfo("kill", "-TERM " & p.Id) With {.UseShellExecute = False}).WaitForExit()
                asked = True
            End If
        Catch ex As Exception
            CommonAPI.Debugger.Log("Error while stopping " & DisplayName & ": " & ex.Message)
        End Try
        If Not asked OrElse Not p.WaitForExit(waitMs) Then p.Kill()
        p.WaitForExit()
    End Sub

    ''' <summary>The program running from ServicePath but not started here (matched by its path).</summary>
    Protected Function RunningElsewhere() As Boolean
        Try
            Return New CommonAPI.Management.WindowsManager().IsProcessRunning(Executable, ServicePath)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
