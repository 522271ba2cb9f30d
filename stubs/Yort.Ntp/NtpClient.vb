' Stand-in for the Yort.Ntp package (not served here), with the members ZaldeVio's NTPHelper calls.
' A small SNTP client: one request over UDP to port 123 of the server, answered by TimeReceived.

''' <summary>What the server answered: its transmit time (UTC) and the local time it arrived.</summary>
Public Class NtpTimeReceivedEventArgs
    Inherits EventArgs
    Public Sub New(currentTime As DateTime, receivedAt As DateTime)
        Me.CurrentTime = currentTime
        Me.ReceivedAt = receivedAt
    End Sub
    Public ReadOnly Property CurrentTime As DateTime
    Public ReadOnly Property ReceivedAt As DateTime
End Class

Public Class NtpClient
    Private ReadOnly server As String

    Public Event TimeReceived As EventHandler(Of NtpTimeReceivedEventArgs)

    Public Sub New(serverAddress As String)
        server = serverAddress
    End Sub

    ''' <summary>Sends the request and returns at once; TimeReceived follows on another thread.
    ''' No answer within 5 seconds, or a failed send, raises nothing.</summary>
    Public Sub BeginRequestTime()
        Dim worker As New Threading.Thread(AddressOf RequestTime) With {.IsBackground = True}
        worker.Start()
    End Sub

    Private Sub RequestTime()
        Try
            Using udp As New UdpClient()
                udp.Client.ReceiveTimeout = 5000
                udp.Connect(server, 123)
                Dim request(47) As Byte
                request(0) = &H1B ' leap indicator 0, version 3, mode 3 (client)
                udp.Send(request, request.Length)
                Dim remote As IPEndPoint = Nothing
                Dim reply = udp.Receive(remote)
                Dim receivedAt = DateTime.Now
                If reply.Length < 48 Then Return
                ' transmit timestamp: seconds since 1900 and a 32-bit fraction, big-endian, at byte 40
                Dim seconds As ULong = 0, fraction As ULong = 0
                For i = 0 To 3
                    seconds = (seconds << 8) Or reply(40 + i)
                    fraction = (fraction << 8) Or reply(44 + i)
                Next
                Dim utc = New DateTime(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(seconds).AddTicks(CLng((fraction * 10000000UL) >> 32))
                RaiseEvent TimeReceived(Me, New NtpTimeReceivedEventArgs(utc, receivedAt))
            End Using
        Catch ex As SocketException
        End Try
    End Sub
End Class
