''' <summary>
''' The log window: what was logged so far, then each new line as it is logged.
''' </summary>
Public Class Logger

    Private Sub Logger_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        GlobalGUI.LogWindow = Me
        console.Text = String.Join(vbNewLine, CommonAPI.Debugger.publicLog.ToArray())
        AddHandler CommonAPI.Debugger.Logged, AddressOf OnLogged
    End Sub

    Private Sub OnLogged(line As String, channel As String)
        If channel <> "public" Then Return
        Dispatcher.BeginInvoke(Sub()
                                   console.AppendText(vbNewLine & line)
                                   console.ScrollToEnd()
                               End Sub)
    End Sub

    Private Sub Logger_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler CommonAPI.Debugger.Logged, AddressOf OnLogged
        GlobalGUI.LogWindow = Nothing
    End Sub
End Class
