' Shows the user's contact settings from the shared configuration in text boxes, binds the page to
' the smart card manager's card info, and on save copies the boxes back, persists the
' configuration and navigates the host frame back.
Imports System.Windows.Controls
Imports PCSC
Imports WelroVo.Core
Public Class UserInfoPage
    Public Property Host As Frame = Nothing
    Public Sub New(ByVal hostFrame As Frame)


        ' This call is required by the designer.
        InitializeComponent()
        Me.Host = hostFrame
        Try
#Region "Populate Labels"

            emailBox.Text = AppConfiguration.GetInstance.UserSettings.EmailAddress
            referralBox.Text = AppConfiguration.GetInstance.UserSettings.Referral


            txtFirstName.Text = AppConfiguration.GetInstance.UserSettings.FirstName
            txtLastName.Text = AppConfiguration.GetInstance.UserSettings.LastName
            txtPhone.Text = AppConfiguration.GetInstance.UserSettings.Phone
#End Region

            ' Any exception while reading the settings above skips this binding, because the catch
            ' ends the constructor.
            Me.DataContext = CommonAPIGlobals.SmartCardManager.cardInfo
        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnSave_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnSave.Click
        Try
            AppConfiguration.GetInstance.UserSettings.EmailAddress = emailBox.Text
            AppConfiguration.GetInstance.UserSettings.Referral = referralBox.Text
            AppConfiguration.GetInstance.UserSettings.FirstName = txtFirstName.Text
            AppConfiguration.GetInstance.UserSettings.LastName = txtLastName.Text
            AppConfiguration.GetInstance.UserSettings.Phone = txtPhone.Text

            CommonAPIGlobals.SaveConfig()
            ' Reached only if saving did not throw; otherwise the page stays open.
            Host.GoBack()
        Catch ex As Exception

        End Try
    End Sub


End Class
