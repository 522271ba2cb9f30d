' testPipes starts the pipe server on a background thread with a SYNC command already queued. msg
' logs each line and, when it gets SYNC, subscribes itself to PipeClient responses and runs the
' client.
Imports System.IO.Pipes
Imports System.Threading

Namespace Debugging

    Public Module Pipes
        Public Sub testPipes()

            Dim t As New Thread(Sub(state)

                                    ' Queued before Main runs, numbered as pushToPipe numbers.
                                    PipeServer.dataToSend.Add(New PipeServer.PipeData(PipeServer.NextID(), "SYNC", PipeServer.Deployment.CommandsEnum.SYNC))

                                    PipeServer.Main()

                                End Sub)
            ' As a background thread, it does not keep the process alive on exit.
            t.IsBackground = True
            t.Start()

        End Sub

        Public Sub msg(ByVal data As String)


            Debug.WriteLine("[SERVER] " & data)
            If data = "SYNC" Then

                Dim syncClient As New PipeClient
                ' serverResponse is a shared event, so every SYNC message adds one more class-wide
                ' subscription.
                AddHandler PipeClient.serverResponse, AddressOf msg
                PipeClient.Main(New String() {"abc"})

            End If

        End Sub

    End Module
End Namespace
