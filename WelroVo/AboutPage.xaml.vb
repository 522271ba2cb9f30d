''' <summary>
''' The versions of the control panel and of the parts it runs.
''' </summary>
Public Class AboutPage
    Public Property Host As Frame

    Private Sub AboutPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim lines As New List(Of String)
        ' Files missing from the base directory are skipped, so only readable versions are listed,
        ' and none found leaves the text empty.
        For Each file In {"WelroVo-CP.exe", "WelroVo.Core.dll", "CommonAPI.dll"}
            Dim path = AppDomain.CurrentDomain.BaseDirectory & "\" & file
            If IO.File.Exists(path) Then lines.Add(file & ": " & FileVersionInfo.GetVersionInfo(path).FileVersion)
        Next
        versionInfo.Text = String.Join(vbNewLine, lines)
    End Sub

    Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs) Handles btnBack.Click
        ' Host must be set before the click; with no back history the click does nothing.
        If Host.CanGoBack Then Host.GoBack()
    End Sub
End Class
