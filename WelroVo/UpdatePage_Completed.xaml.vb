' Completion page shown after an install. Continue shows the shared control panel, creating it
' once according to the UI mode. Open starts the web or Windows service path, chosen by the
' install type.
Imports WelroVo.Core

''' <summary>
'''Логика взаимодействия для UpdatePage_Completed.xaml
''' </summary>
Public Class UpdatePage_Completed
    Inherits Page
    Property Host As System.Windows.Controls.Frame


    Private Sub btnContinue_Click(sender As Object, e As RoutedEventArgs)
        ' Nothing happens unless the user is authenticated.
        If CommonAPIGlobals.IsAuthenticated Then
            ' GlobalGUI.CPanel is created once and then reused. Simple mode gets a Dashboard; any
            ' other mode gets a ControlPanel.
            If GlobalGUI.CPanel Is Nothing Then
                If AppConfiguration.GetInstance.UserInterfaceMode = AppConfiguration.ui_modes.simple Then
                    GlobalGUI.CPanel = New Dashboard() With {
                        .Host = Host
                    }
                Else
                    GlobalGUI.CPanel = New ControlPanel() With {
                        .Host = Host
                    }
                End If

                Host.Content = GlobalGUI.CPanel
            Else
                Host.Content = GlobalGUI.CPanel
            End If
        End If
    End Sub

    Private Sub btnOpen_Click(sender As Object, e As RoutedEventArgs)
        ' OwinApp installs open WebServicePath, and every other type opens WinServicePath.
        If GlobalGUI.InstallInfo.UpdateType = UpdateInstructions.ApplicationType.OwinApp Then
            Diagnostics.Process.Start(AppConfiguration.GetInstance.WebServicePath)
        Else
            Diagnostics.Process.Start(AppConfiguration.GetInstance.WinServicePath)
        End If
    End Sub
End Class
