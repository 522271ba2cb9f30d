Imports System.Net.Http

''' <summary>
''' The service's log and its client for the SDC's web service, one instance for the process. Both
''' logs end in CommonAPI's file logs\Debug_&lt;program&gt;_&lt;date&gt;.txt beside the service.
''' </summary>
Public Class NetworkWorker
    Private Shared ReadOnly instance As New NetworkWorker
    Private sdcClient As HttpClient

    Public Shared Function GetInstance() As NetworkWorker
        Return instance
    End Function

    ''' <summary>Writes the line to the log file at once.</summary>
    Public Shared Sub LogToFile(message As String)
        CommonAPI.Debugger.LogToFile(Now.ToString & " >> " & message & Environment.NewLine)
    End Sub

    ''' <summary>Goes through CommonAPI's log, which writes it to the file within five seconds.</summary>
    Public Sub Log(message As String)
        CommonAPI.Debugger.Log(message)
    End Sub

    ''' <summary>A message for the user: a service has no window, so it is logged.</summary>
    Public Sub Notify(message As String)
        Log("Notify: " & message)
    End Sub

    ''' <summary>
    ''' The same client on each call, so callers reset its headers; a new one once the configured
    ''' address of the SDC changes.
    ''' </summary>
    Public Function GetSdcClient() As HttpClient
        Dim address As New Uri(Common.GetSDCUri())
        If sdcClient Is Nothing OrElse sdcClient.BaseAddress <> address Then
            sdcClient = New HttpClient With {.BaseAddress = address}
        End If
        Return sdcClient
    End Function

    ''' <summary>
    ''' Commands reach the service as custom commands (SDCInternalCommands); no other source of
    ''' commands is named, so this only records the check.
    ''' </summary>
    Public Sub GetNotifyCommands()
        Log("No pending notify commands.")
    End Sub
End Class
