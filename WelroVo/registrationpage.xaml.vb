' On load, makes sure a shared SmartCardManager exists, calls its GetInfo(True), then shows the
' name, location, address, city, district and UID from its cardInfo, one per line, in
' secureElementInfo. The back button navigates Host, which must be set first.
Imports System.Windows
Imports System.Windows.Controls
Imports WelroVo.Core.SmartCardManager

Public Class RegistrationPage
    Public Property Host As Frame

    Private Sub btnNext_Copy1_Click(sender As Object, e As RoutedEventArgs) Handles btnNext_Copy1.Click

    End Sub

    Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs) Handles btnBack.Click
        Host.GoBack()
    End Sub

    Private Sub RegistrationPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Creates the manager only when none exists, so later loads reuse it.
        If SmartCardManager Is Nothing Then
            SmartCardManager = New WelroVo.Core.SmartCardManager(False)
        End If
        SmartCardManager.GetInfo(True)
        secureElementInfo.Content = "Name: " & SmartCardManager.cardInfo.Name & vbNewLine &
            "Location: " & SmartCardManager.cardInfo.Location & vbNewLine &
            "Address: " & SmartCardManager.cardInfo.Address & vbNewLine &
            "City: " & SmartCardManager.cardInfo.City & vbNewLine &
            "District: " & SmartCardManager.cardInfo.District & vbNewLine &
            "Uid: " & SmartCardManager.cardInfo.UID & vbNewLine
    End Sub
End Class
