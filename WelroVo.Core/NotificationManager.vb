Imports WelroVo.WebServer

''' <summary>
''' The control panel's own small web server (ws), on localhost at AppConfiguration.ServerPort,
''' through which the other programs reach the control panel.
''' </summary>
Public Class NotificationManager
    Inherits ManagerBase

    Public ReadOnly Property ws As New Server()

    Public Sub New(path As String, exe As String, name As String)
        MyBase.New(path, exe, name)
    End Sub

    Public Function IsServiceRunning() As Boolean
        Return ws.IsListening
    End Function

    ''' <summary>Stops the running server, else starts it; False, with the status Error, when it cannot listen.</summary>
    Public Function Toggle() As Boolean
        If ws.IsListening Then
            [Stop]()
            Return True
        End If
        Try
            ws.Start("http://localhost:" & AppConfiguration.GetInstance().ServerPort & "/")
            Status = ServiceStatus.Running
            Return True
        Catch ex As Exception
            CommonAPI.Debugger.Log("Error while starting " & DisplayName & ": " & ex.Message)
            Status = ServiceStatus.Error
            Return False
        End Try
    End Function

    Public Sub [Stop]()
        ws.Stop()
        Status = ServiceStatus.Stopped
    End Sub

End Class
