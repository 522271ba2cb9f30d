' Fetches the time from an NTP server asynchronously. On reply, it sets the machine clock through
' TimeSync and raises OnTimeReceived with the server time and the time of receipt.
Imports Yort.Ntp
Imports System.Threading 'Convert time from UTC to Local time

Class NTPHelper
    Public Delegate Function NtpTimeReceivedHandler() As EventHandler(Of NtpTimeReceivedEventArgs)
    Public Shared Property NTP_Server As String = "0.pool.ntp.org"
    Public Shared Event OnTimeReceived(ByVal currentTime As DateTime, ByVal receivedAt As DateTime)
    Public Shared Sub GetAccurateTime()
        Dim client As New NtpClient(NTP_Server)
        client.BeginRequestTime()
        AddHandler client.TimeReceived, AddressOf OnNtpTimeReceived
    End Sub

    ''' <summary>
    ''' e is typed Object, so currentTime and ReceivedAt resolve late-bound at run time.
    ''' </summary>
    Public Shared Function OnNtpTimeReceived(ByVal sender As Object, ByVal e As Object) As EventHandler(Of NtpTimeReceivedEventArgs)
        Dim dt = CDate(e.currentTime).ToLocalTime
        ' Comparing with Nothing tests against DateTime.MinValue, so an empty reply leaves the
        ' clock unchanged.
        If dt <> Nothing Then
            Dim sync As New TimeSync()
            sync.SetNewTime(dt.Year, dt.Month, dt.DayOfWeek, dt.Day, dt.Hour, dt.Minute, dt.Second, dt.Millisecond)
            RaiseEvent OnTimeReceived(CDate(e.currentTime), CDate(e.ReceivedAt))
        End If
    End Function
End Class
