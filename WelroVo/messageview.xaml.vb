' Shows a message for a command and reports its status via OwinManager: 100 on construction, 200
' on OK, 400 if the timer fires first. Both exits navigate Host back, which must be set
' beforehand.
Imports System.Dynamic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports WelroVo.Core.AppConfiguration
Imports WelroVo.Core.SmartCardManager

Public Class MessageView
    Public Property Host As Frame
    Public Property cmd = Nothing
    Private WithEvents tmr As New DispatcherTimer()

    Public Sub New(cmd)
        InitializeComponent()
        tmr.Interval = TimeSpan.FromSeconds(GetInstance().InlineNotificationTimeout)
        tmr.Start()
        tmr.IsEnabled = True
        Me.cmd = cmd
        OwinManager?.UpdateCPCommandStatus(cmd, 100)
    End Sub

    Sub Tick() Handles tmr.Tick
        OwinManager?.UpdateCPCommandStatus(cmd, 400)
        Host.GoBack()
        tmr.Stop()
        tmr.IsEnabled = False
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ' Stops the timer before navigating so Tick cannot also report 400 for this command.
        tmr.Stop()
        tmr.IsEnabled = False
        OwinManager?.UpdateCPCommandStatus(cmd, 200)
        Host.GoBack()
    End Sub
End Class
