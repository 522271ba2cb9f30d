Imports System.Web.Script
Imports Newtonsoft.Json
Imports System.IO
Imports System.IO.Pipes

Class PipeServer

    Class PipeData
        Property ID As Integer
        Property Data As String
        Property Status As Integer
        Sub New(ID As Integer, data As String, status As Integer)
            Me.ID = ID
            Me.Data = data
            Me.Status = status
        End Sub
    End Class

    Class Deployment
        Enum CommandsEnum
            SYNC = 1
            STATUS
        End Enum
    End Class

    Public Shared server As NamedPipeServerStream
    Public Shared dataToSend As New List(Of PipeData)
    Public Shared sentData As New List(Of PipeData)

    ''' <summary>
    ''' The ID for the next queued item: one more than the highest ID still queued, 0 when none is.
    ''' </summary>
    Public Shared Function NextID() As Integer
        Return If(dataToSend.Count = 0, 0, dataToSend.Max(Function(d) d.ID) + 1)
    End Function

    Shared Sub AddDataToSend()

    End Sub

    Sub flushSentData()

    End Sub

    Public Shared Sub Main()
        ' One round of the loop for each client, so serving many adds nothing to the stack.
        Do
            If server Is Nothing Then
                server = New NamedPipeServerStream("Test")
            End If

            Try
                server.WaitForConnection()

                Dim sr As New StreamReader(server)
                Dim sw As New StreamWriter(server)
                ' Send the current time and the sync command to the client process.
                sw.WriteLine(Now.ToString)
                sw.WriteLine("SYNC")
                ' Send line to client
                sw.Flush()
                server.Close()
                Try
                    server.Dispose()
                Catch ex As Exception

                End Try
                server = Nothing
            Catch e As IOException
                Console.WriteLine("[SERVER] Error: {0}", e.Message)
                Exit Do
            End Try
        Loop

        Console.WriteLine("[SERVER] Client quit. Server terminating.")
    End Sub


    Shared Sub close()
    End Sub


End Class
