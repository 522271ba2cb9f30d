' Handles application lifetime events. At startup it patches files in the application's base
' directory. At exit it stops the notification manager, disposes the notifications controller, and
' stops the web and Windows services held in CommonAPIGlobals according to their status. Unhandled
' dispatcher exceptions are always marked handled.
Imports CommonAPI
Imports WelroVo.Core

Class Application
    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        Try


            ' Each global manager is checked against Nothing before it is used, because the exit
            ' path runs whichever managers exist.
            If CommonAPIGlobals.NotificationManager IsNot Nothing Then
                CommonAPIGlobals.NotificationManager.Stop()
            End If

            NotificationsController.Dispose()

            If CommonAPIGlobals.OwinManager IsNot Nothing Then
                ' Web services stay running only when their status is Auto and StopServicesOnExit
                ' is off. For example, Auto with StopServicesOnExit True still stops them.
                If CommonAPIGlobals.OwinManager.Status <> WelroVo.Core.ServiceStatus.Auto Or AppConfiguration.GetInstance.StopServicesOnExit Then
                    Debugger.Log("Stopping web services...")
                    CommonAPIGlobals.OwinManager.Stop()
                End If
            End If

            If CommonAPIGlobals.ServiceManager IsNot Nothing Then
                If CommonAPIGlobals.ServiceManager.IsServiceRunning Then
                    Debugger.Log("Stopping windows services...")

                    CommonAPIGlobals.ServiceManager.Stop()
                End If
                ' A manager whose Status is Auto is stopped here even when IsServiceRunning was
                ' false above.
                If CommonAPIGlobals.ServiceManager.Status = WelroVo.Core.ServiceStatus.Auto Then
                    Debugger.Log("Stopping windows services...")

                    CommonAPIGlobals.ServiceManager.Stop()
                End If
            End If


            Debugger.Log("Quitting application...")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' Marking the exception handled keeps WPF from ending the application after an unhandled
        ' exception on the UI thread.
        e.Handled = True
    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Try
            ' Any failure while patching is discarded, so startup continues.
            InstallHelper.PatchFiles(AppDomain.CurrentDomain.BaseDirectory)

        Catch ex As Exception

        End Try

    End Sub
End Class
