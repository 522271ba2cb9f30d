''' <summary>
''' The advanced screen: the services as the Dashboard shows them, and the screens that no key
''' opens: updates, user info, the contract and the registration.
''' </summary>
Public Class ControlPanel
    Public Property Host As Frame
    Private ReadOnly services As New Dashboard()

    Public Sub New()
        InitializeComponent()
        servicesFrame.Content = services
    End Sub

    Public Sub ValidateGUI()
        services.Host = Host
        services.ValidateGUI()
    End Sub

    Private Sub btnUpdates_Click(sender As Object, e As RoutedEventArgs) Handles btnUpdates.Click
        Host.Content = New UpdatePage_1() With {.Host = Host}
    End Sub

    Private Sub btnUserInfo_Click(sender As Object, e As RoutedEventArgs) Handles btnUserInfo.Click
        Host.Content = New UserInfoPage(Host)
    End Sub

    Private Sub btnContract_Click(sender As Object, e As RoutedEventArgs) Handles btnContract.Click
        Host.Content = New SLAPage() With {.Host = Host}
    End Sub

    Private Sub btnRegistration_Click(sender As Object, e As RoutedEventArgs) Handles btnRegistration.Click
        Host.Content = New RegistrationPage() With {.Host = Host}
    End Sub
End Class
