Imports System.Net.Sockets

''' <summary>
''' The local web host of the SDC API (WebCoreHost.exe in ServicePath), listening on
''' AppConfiguration.ServerAddress and WebServicePort. It runs until Enter is pressed on its
''' input, which is how it is stopped.
''' </summary>
Public Class OwinManager
    Inherits ManagerBase

    Public Sub New(path As String, exe As String, name As String)
        MyBase.New(path, exe, name)
    End Sub

    Public Function IsServiceRunning() As Boolean
        Return ProcessAlive OrElse RunningElsewhere()
    End Function

    ''' <summary>Something accepts connections on the web service's port.</summary>
    Private Shared Function PortAnswers() As Boolean
        Dim uri As New Uri(NetworkHelper.GetIpAddress(AppConfiguration.GetInstance().ServerAddress, AppConfiguration.GetInstance().WebServicePort, "http"))
        Try
            Using client As New TcpClient()
                Return client.ConnectAsync(uri.Host, uri.Port).Wait(1000) AndAlso client.Connected
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The status is Running or Debugging: the host was started and not stopped since.</summary>
    Public ReadOnly Property Started As Boolean
        Get
            Return Status = ServiceStatus.Running OrElse Status = ServiceStatus.Debugging
        End Get
    End Property

    ''' <summary>
    ''' Stops the host when its status is Running or Debugging (Stopped after), else starts it and
    ''' waits until it answers on its port. False, with the status Error or UnInstalled, when it
    ''' does not start or the port is taken.
    ''' </summary>
    Public Function Toggle() As Boolean
        If Started Then
            [Stop]()
            Status = ServiceStatus.Stopped
            Return True
        End If
        If Not IO.File.Exists(ExecutablePath) Then
            Status = ServiceStatus.UnInstalled
            Return False
        End If
        If PortAnswers() Then
            CommonAPI.Debugger.Log("Port " & AppConfiguration.GetInstance().WebServicePort & " is already in use.")
            Status = ServiceStatus.Error
            Return False
        End If
        Try
            StartProcess("mono", "", True)
            Dim deadline = Now.AddSeconds(30)
            Do Until PortAnswers() OrElse OwnProcess.HasExited OrElse Now > deadline
                Threading.Thread.Sleep(200)
            Loop
            If OwnProcess.HasExited OrElse Not PortAnswers() Then
                StopProcess(0)
                Status = ServiceStatus.Error
                Return False
            End If
        Catch ex As Exception
            CommonAPI.Debugger.Log("Error while starting " & DisplayName & ": " & ex.Message)
            Status = ServiceStatus.Error
            Return False
        End Try
        Status = If(AppConfiguration.GetInstance().Debugging, ServiceStatus.Debugging, ServiceStatus.Running)
        Return True
    End Function

    ''' <summary>
    ''' Ends the host and leaves the status as it was: ControlPanelController stops a running host,
    ''' then calls Toggle, which reads the status.
    ''' </summary>
    Public Sub [Stop]()
        If ProcessAlive Then
            StopProcess()
        ElseIf RunningElsewhere() Then
            Call New CommonAPI.Management.WindowsManager().KillProcess(Executable, ServicePath)
        End If
    End Sub

End Class
