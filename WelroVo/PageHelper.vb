' Shared navigation and login helpers. NavigateTo moves a page's host frame to the page and then
' tells the page its content changed. GoToControlPanel checks a PIN against the stored
' configuration, saves it, prepares the smart-card layer as Installation_Finished does, and opens
' the control panel or dashboard when the card accepts the PIN. After the card check, a startup
' script runs on a background thread whatever the outcome.
Imports System.Diagnostics
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Interop
Imports Newtonsoft.Json
Imports WelroVo.Core


Public Class PageHelper

    Public Shared Sub NavigateTo(page As IPage)
        ' The old content is captured before Navigate so that Update receives both the previous
        ' and the new value.
        Dim oldContent = page.Host.Content
        Dim newContent = page
        page.Host.NavigationService.Navigate(newContent)
        page.Update(oldContent, newContent)
    End Sub

    Public Shared Sub GoToControlPanel(host As Frame, PIN As String)
        CommonAPIGlobals.LoadConfig("")
        Dim cfg = AppConfiguration.GetInstance()
        If cfg Is Nothing Then Exit Sub

        ' A mismatch with the stored PIN ends here with a failure notification, and the card is
        ' never contacted.
        If cfg.PIN <> PIN Then
            Dim wih As New WindowInteropHelper(GlobalGUI._MainWindow)
            Dim owner As IntPtr = wih.Handle

            NotificationsController.Notify("PIN verification failed...", "PIN", NotificationsController.NotificationIcon.NotOK)
            Exit Sub
        End If

        ' The config is reloaded before the PIN is written, so the saved file holds the latest
        ' loaded state plus this PIN.
        CommonAPIGlobals.LoadConfig("")
        AppConfiguration.GetInstance().PIN = PIN
        CommonAPIGlobals.SaveConfig()

        ESDCFixture.CustomIsoReaderResolver = New ESDCFixture.GetCustomIsoReader(
        Function(context)
            Return New APDUSimulator.IsoReader(context, False)
        End Function
        )


        If (CommonAPIGlobals.SmartCardManager Is Nothing) Then
            CommonAPIGlobals.SmartCardManager = New SmartCardManager(AppDomain.CurrentDomain.BaseDirectory, "WelroVoHost.exe", "WelroVoHost", False)
        End If

        ' The fixture kind depends on whether SmartCardClass is set: an empty class name passes
        ' False.
        Dim fixture As ISDCFixture = FixtureResolver.GetFixture(AppConfiguration.GetInstance().SmartCardClass <> "")

        CommonAPIGlobals.SmartCardManager.CheckSmartCard()
        Dim cardInfo = CommonAPIGlobals.SmartCardManager.GetInfo(True)
        ESDCFixture.IsPINVerificationRequired = True

        ' Success depends on IsAvailable with the stored PIN, now that PIN verification has been
        ' switched on just above.
        If fixture.IsAvailable(AppConfiguration.GetInstance().PIN) Then
            CommonAPIGlobals.IsAuthenticated = True
            Dim wih As New WindowInteropHelper(GlobalGUI._MainWindow)
            Dim owner As IntPtr = wih.Handle
            NotificationsController.NotifyWithOwner(owner, "PIN verification successful...", "PIN")


            GlobalGUI._MainWindow.Animate(0, 0, 0)


            ' The panel is created once and reused on later logins, so the UI mode only matters
            ' the first time.
            If GlobalGUI.CPanel Is Nothing Then
                If AppConfiguration.GetInstance().UserInterfaceMode = AppConfiguration.ui_modes.simple Then
                    GlobalGUI.CPanel = New Dashboard() With {.Host = host}
                Else
                    GlobalGUI.CPanel = New ControlPanel() With {.Host = host}
                End If

                host.Content = GlobalGUI.CPanel
            Else
                host.Content = GlobalGUI.CPanel
            End If

            GlobalGUI.CPanel.ValidateGUI()

            Application.Current.Resources("UID") = AppConfiguration.GetInstance().UID

        Else
            Try
                ' When a PIN record exists for this UID, its last update, status code and fail
                ' count are logged; any error while building the message is ignored.
                If AppConfiguration.GetInstance().SdcPinConfigs.ContainsKey(AppConfiguration.GetInstance().UID) Then CommonAPI.Debugger.Log("*** PIN validation failed. Previous APDU command: " + CStr(AppConfiguration.GetInstance().SdcPinConfigs(AppConfiguration.GetInstance().UID).lastUpdate) + ", got: " + AppConfiguration.GetInstance().SdcPinConfigs(AppConfiguration.GetInstance().UID).StatusCode + " failCount (" + CStr(AppConfiguration.GetInstance().SdcPinConfigs(AppConfiguration.GetInstance().UID).FailCount) + ")")
            Catch ex As Exception

            End Try
            NotificationsController.Notify("PIN verification failed...", "PIN", NotificationsController.NotificationIcon.NotOK)
        End If

        Try
            ' Reached after both a successful and a failed card check; errors from the script
            ' launch are swallowed.
            If Not CommonAPIGlobals.DynamicScriptManager Is Nothing Then
                RunStartupScript()
            End If
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Creates src\scripts if it is missing, then runs startup.js from it when present. The file is
    ''' read on the calling thread but executed on a background thread, so the UI is not blocked and
    ''' the thread does not keep the process alive at exit; script errors are logged with their
    ''' message.
    ''' </summary>
    Public Shared Sub RunStartupScript()
        If Not System.IO.Directory.Exists(System.AppDomain.CurrentDomain.BaseDirectory() + "\src\scripts\") Then
            System.IO.Directory.CreateDirectory(System.AppDomain.CurrentDomain.BaseDirectory() + "\src\scripts\")
        End If

        Dim fileName As String = "startup.js"
        If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory() + "\src\scripts\" + fileName) Then
            Dim src As String = File.ReadAllText(System.AppDomain.CurrentDomain.BaseDirectory() + "\src\scripts\" + fileName)
            Try

                Dim worker As New System.Threading.Thread(
                    Sub()


                        Try
                            CommonAPIGlobals.DynamicScriptManager.Execute("script", src)


                        Catch ex As Exception
                            CommonAPI.Debugger.Log("[ERROR] RunStartupScript() >> " + ex.Message)
                        End Try



                    End Sub)
                worker.IsBackground = True
                worker.Start()

            Catch ex As Exception

            End Try
        End If
    End Sub

End Class
