' Connects to the local named pipe called Test and raises the shared serverResponse event for each
' line it receives. It stops when a line starting with SYNC arrives or the stream ends. Main
' connects only when it is given at least one argument and waits up to three seconds. Either way
' it ends by blocking on console input.
Imports System.IO
Imports System.IO.Pipes
Imports System.Runtime.CompilerServices
Imports System.Threading.Tasks.Task

Namespace Debugging
    Class PipeClient
        Public Shared Event serverResponse(ByVal data As String)
        Public Shared Sub Main(ByVal args As String())
            If args.Length > 0 Then
                Using clientStream As NamedPipeClientStream = New NamedPipeClientStream(".", "Test")

                    Try
                        ' A timeout or connection failure is swallowed here; the IsConnected check
                        ' below ends the run instead.
                        clientStream.Connect(3000)
                    Catch ex As Exception
                    End Try

                    If Not clientStream.IsConnected Then
                        Return
                    End If

                    Using pstream As StreamReader = New StreamReader(clientStream)

                        Dim line As String = Nothing
                        Do
                            Debug.WriteLine("[CLIENT] Wait for sync...")
                            line = pstream.ReadLine()
                            ' The Nothing that marks the end of the stream is raised to listeners
                            ' too.
                            RaiseEvent serverResponse(line)

                        Loop While line IsNot Nothing AndAlso Not line.StartsWith("SYNC")
                        ' Only an exact SYNC is logged as a successful sync. A longer line that
                        ' starts with SYNC also ends the loop, but it is not reported.
                        If line = "SYNC" Then
                            Dim ok As Boolean = True
                            Debug.WriteLine("Sync ok")
                        End If

                    End Using
                End Using
            End If

            Console.Write("[CLIENT] Press Enter to continue...")
            Console.ReadLine()
        End Sub
    End Class
End Namespace
