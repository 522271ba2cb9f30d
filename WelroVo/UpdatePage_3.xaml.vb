' Final wizard step that installs the payload held in DownloadLogic.currentPayload and then moves
' the host frame to the completion page. Clicking the button disables it and calls Validate. When
' the app is not set to launch as admin, Validate first rewrites a payload that has services into
' a desktop application. It then picks an installer from what the payload contains and from its
' name. For the WelroVo-CP payload it relaunches the updater through LaunchAsAdmin, which ends
' this process.
Imports CommonAPI
Imports WelroVo.Core
Imports Newtonsoft.Json

''' <summary>
'''Логика взаимодействия для UpdatePage_3.xaml
''' </summary>
Public Class UpdatePage_3
    Inherits Page
    ''' <summary>
    ''' Frame that shows this page; it must be set before Validate or Back runs, since both use it.
    ''' </summary>
    Property Host As System.Windows.Controls.Frame


    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        GlobalGUI._MainWindow.Animate(0, 0, 0)

        btnNext.IsEnabled = False
        Validate()

    End Sub
    Public Sub Validate()
        btnNext.IsEnabled = False

        If DownloadLogic.currentPayload IsNot Nothing Then


            ' With LaunchAsAdmin off, the first application of the first service is copied into a
            ' desktop app and wrapped in an installation named "ZaldeVio". Services(0) must hold
            ' at least one application, or the indexing throws.
            If Not AppConfiguration.GetInstance.LaunchAsAdmin Then
                If DownloadLogic.currentPayload.Services.Count > 0 Then
                    Dim desktopApp As New JaltavelDesktopApp
                    desktopApp.PhysicalPath = DownloadLogic.currentPayload.Services(0).Applications(0).PhysicalPath
                    desktopApp.Name = DownloadLogic.currentPayload.Services(0).Applications(0).Name
                    desktopApp.Source = DownloadLogic.currentPayload.Services(0).Applications(0).Source
                    desktopApp.Config = DownloadLogic.currentPayload.Services(0).Applications(0).Config
                    desktopApp.Version = DownloadLogic.currentPayload.Services(0).Applications(0).Version
                    Dim windowsApp As New JaltavelDesktopInstallation
                    windowsApp.Applications.Add(desktopApp)
                    windowsApp.PhysicalPath = desktopApp.PhysicalPath
                    windowsApp.Name = "ZaldeVio"
                    DownloadLogic.currentPayload.WindowsApps.Add(windowsApp)
                    DownloadLogic.currentPayload.Applications.Add(desktopApp)
                    ' Clearing Services makes the Services.Count check below fall through to the
                    ' Applications branch.
                    DownloadLogic.currentPayload.Services.Clear()

                End If
            End If


            ' Services take precedence over applications. Within applications, the payload's own
            ' Name chooses between the control panel, the non-admin audit install and a
            ' self-hosted app.
            If DownloadLogic.currentPayload.Services.Count > 0 Then
                DownloadLogic.InstallWindowsService(checkBox.IsChecked.Value)

            ElseIf DownloadLogic.currentPayload.Applications.Count > 0 Then
                If DownloadLogic.currentPayload.Name = "WelroVo-CP" Then
                    DownloadLogic.InstallControlPanel()
                ElseIf DownloadLogic.currentPayload.Name = "ZaldeVio" Then
                    DownloadLogic.InstallAuditServiceNoAdmin()
                Else
                    DownloadLogic.InstallSelfHostedApp(checkBox.IsChecked.Value)
                End If
            ElseIf DownloadLogic.currentPayload.Sites.Count > 0 Then
            End If


        End If

        ' Navigation to the completion page happens whether or not a payload was present.
        Host.Content = New UpdatePage_Completed With {
                .Host = Host
            }
        If DownloadLogic.currentPayload IsNot Nothing AndAlso DownloadLogic.currentPayload.Applications.Count > 0 Then
            If DownloadLogic.currentPayload.Name = "WelroVo-CP" Then

                Try
                    ' The updater receives the configured PIN and the autostart argument.
                    ' LaunchAsAdmin exits this process after starting it.
                    LaunchAsAdmin(AppDomain.CurrentDomain.BaseDirectory & "\WelroVo-CP.Update.exe", "pin " & AppConfiguration.GetInstance.PIN & " autostart", True)

                Catch ex As Exception

                End Try

            End If
        End If

    End Sub

    ''' <summary>
    ''' Starts FileName with arguments through the shell, using the runas verb only when
    ''' LaunchAsAdmin is configured. It then exits with code 0 whether the start succeeded or threw.
    ''' </summary>
    Public Shared Sub LaunchAsAdmin(ByVal FileName As String, ByVal arguments As String, Optional ShellExecute As Boolean = True)


        Console.WriteLine("Running as admin required!")
        Dim CMD As Diagnostics.ProcessStartInfo = New Diagnostics.ProcessStartInfo
        ' UseShellExecute has to be True for the runas verb to take effect.
        CMD.UseShellExecute = True
        CMD.WorkingDirectory = Environment.CurrentDirectory
        CMD.FileName = FileName
        If AppConfiguration.GetInstance.LaunchAsAdmin Then
            CMD.Verb = "runas"
        End If
        CMD.Arguments = arguments
        CMD.CreateNoWindow = False
        Try

            System.Diagnostics.Process.Start(CMD)
            Environment.Exit(0)

        Catch ex As Exception
            Console.WriteLine("This program must be run as an administrator! " + vbLf + vbLf + ex.ToString)
            System.Environment.Exit(0)
        End Try

    End Sub

    Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs) Handles btnBack.Click
        ' Returns to the previous page in the Host frame's journal.
        Host.GoBack()
    End Sub
End Class
