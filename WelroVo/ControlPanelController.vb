' Sets up the control panel's background services and switches them on and off. The constructor
' copies settings from config.json into the AppConfiguration singleton and builds executable paths
' from them. It then fills each empty manager slot on CommonAPIGlobals and attaches the caller's
' status and HTTP handlers. The Toggle methods act on those shared managers, so the constructor
' must run first. Each Toggle method takes an optional target state and returns early when the
' service already matches it; otherwise it prepares configuration, flips the service and reports
' the outcome through NotificationsController.
Imports System.Windows.Controls
Imports WelroVo.Core
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports WelroVo.WebServer
Imports System.IO

Friend Class ControlPanelController

    ''' <summary>
    ''' Takes one StatusChanged handler per manager plus three web server callbacks. A handler is
    ''' attached only when this call creates its manager, so a second controller built while the
    ''' globals are already set attaches none of its handlers.
    ''' </summary>
    Public Sub New(serviceManagerHandler As IServiceManager.StatusChangedEventHandler, OwinServiceHandler As IServiceManager.StatusChangedEventHandler, NotificationServiceHandler As IServiceManager.StatusChangedEventHandler, DynamicScriptServiceHandler As IServiceManager.StatusChangedEventHandler, SmartCardServiceHandler As IServiceManager.StatusChangedEventHandler, HttpRequestHandler As Server.requestEventHandler, HttpResponseHandler As Server.requestHandler, HttpPageResponseHandler As Server.requestPageHandler)
        CommonAPI.Debugger.Log("Creating control panel...")

        'initialization
        If IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "\config.json") Then
            ' A file that does not read leaves the settings as they are.
            Dim config = If(CommonAPIGlobals.LoadConfig(""), AppConfiguration.GetInstance())

            ' Each setting is copied onto the live singleton instead of replacing the instance, so
            ' code already holding it sees the loaded values; LaunchAsAdmin, read below, is not
            ' among the copied settings.
            AppConfiguration.GetInstance().PIN = config.PIN
            AppConfiguration.GetInstance().ServerAddress = config.ServerAddress
            AppConfiguration.GetInstance().PAC = config.PAC
            AppConfiguration.GetInstance().ServerPort = config.ServerPort
            AppConfiguration.GetInstance().SerialNumber = config.SerialNumber
            AppConfiguration.GetInstance().Debugging = config.Debugging

            AppConfiguration.GetInstance().SerialNumber = config.SerialNumber
            AppConfiguration.GetInstance().Model = config.Model
            AppConfiguration.GetInstance().Manufacturer = config.Manufacturer
            AppConfiguration.GetInstance().WebServicePath = config.WebServicePath
            AppConfiguration.GetInstance().WebServicePort = config.WebServicePort
            AppConfiguration.GetInstance().WinServicePath = config.WinServicePath
            AppConfiguration.GetInstance().WebServiceName = config.WebServiceName

            CommonAPIGlobals.LoadConfig("")
        End If


        ' These paths read WebServicePath and WinServicePath, so they must come after the copy
        ' above; for example, a WinServicePath of C:\Svc gives C:\Svc\ZaldeVio.exe.
        WebHelper.WelroVoControlPanelSourcePath = System.AppDomain.CurrentDomain.BaseDirectory & "\WelroVo-CP.exe"
        WebHelper.WelroVoOwinSourcePath = AppConfiguration.GetInstance().WebServicePath & "\" & GlobalConfig.WebCoreHost & ".exe"
        WebHelper.FoxHoundSourcePath = AppConfiguration.GetInstance().WinServicePath & "\ZaldeVio.exe"
        CommonAPI.GlobalConfiguration.EncryptConfig = False


        ' Admin launches always manage ZaldeVio.exe. Otherwise the Host service executable is used
        ' when it exists in WinServicePath, with ZaldeVio.exe as the fallback.
        If AppConfiguration.GetInstance().LaunchAsAdmin Then
            If CommonAPIGlobals.ServiceManager Is Nothing Then


                CommonAPIGlobals.ServiceManager = New ServiceManager(AppConfiguration.GetInstance().WinServicePath, "ZaldeVio.exe", "JALTAVEL WelroVo Tray")
                AddHandler CommonAPIGlobals.ServiceManager.StatusChanged, serviceManagerHandler

            End If
        Else
            If CommonAPIGlobals.ServiceManager Is Nothing Then

                If File.Exists(AppConfiguration.GetInstance().WinServicePath & "\WelroVo.AuditHostService.exe") = False Then
                    CommonAPIGlobals.ServiceManager = New ServiceManager(AppConfiguration.GetInstance().WinServicePath, "ZaldeVio.exe", "JALTAVEL WelroVo Tray")
                    AddHandler CommonAPIGlobals.ServiceManager.StatusChanged, serviceManagerHandler
                Else
                    CommonAPIGlobals.ServiceManager = New ServiceManager(AppConfiguration.GetInstance().WinServicePath, "WelroVo.AuditHostService.exe", "JALTAVEL WelroVo Host service")
                    AddHandler CommonAPIGlobals.ServiceManager.StatusChanged, serviceManagerHandler
                End If
            End If
        End If

        If CommonAPIGlobals.OwinManager Is Nothing Then
            CommonAPIGlobals.OwinManager = New OwinManager(AppConfiguration.GetInstance().WebServicePath, GlobalConfig.WebCoreHost & ".exe", GlobalConfig.WebCoreHost)
            AddHandler CommonAPIGlobals.OwinManager.StatusChanged, OwinServiceHandler
        End If

        ' The notification manager also carries the embedded web server: its request event goes to
        ' HttpRequestHandler, and response and page requests are delegated through the two
        ' external handler fields.
        If CommonAPIGlobals.NotificationManager Is Nothing Then
            CommonAPIGlobals.NotificationManager = New NotificationManager(System.AppDomain.CurrentDomain.BaseDirectory, "WelroVoHost.exe", "WelroVo-CP Server")
            AddHandler CommonAPIGlobals.NotificationManager.StatusChanged, NotificationServiceHandler
            AddHandler CommonAPIGlobals.NotificationManager.ws.request, HttpRequestHandler
            CommonAPIGlobals.NotificationManager.ws._externalHandler = HttpResponseHandler
            CommonAPIGlobals.NotificationManager.ws._externalPageHandler = HttpPageResponseHandler
        End If

        If CommonAPIGlobals.SmartCardManager Is Nothing Then
            CommonAPIGlobals.SmartCardManager = New SmartCardManager(System.AppDomain.CurrentDomain.BaseDirectory, "WelroVoHost.exe", "WelroVo-CP Server", True)
            AddHandler CommonAPIGlobals.SmartCardManager.StatusChanged, SmartCardServiceHandler
        End If

        If CommonAPIGlobals.DynamicScriptManager Is Nothing Then
            ' Created last because it receives the other four managers, taken as they stand in the
            ' globals, including instances made by an earlier controller.
            CommonAPIGlobals.DynamicScriptManager = New DynamicScriptManager(CommonAPIGlobals.ServiceManager, CommonAPIGlobals.OwinManager, CommonAPIGlobals.SmartCardManager, CommonAPIGlobals.NotificationManager)
            AddHandler CommonAPIGlobals.DynamicScriptManager.StatusChanged, DynamicScriptServiceHandler
        End If
    End Sub

    Public Property Running As Boolean = False
    ''' <summary>
    ''' With state Nothing the call always toggles; True or False skips the work when Started
    ''' already matches. CheckDatabase runs before that test, so it also runs on calls that then
    ''' return early.
    ''' </summary>
    Public Sub ToggleOwinManager(Optional state As Boolean? = Nothing)
        Debug.WriteLine(WebHelper.WelroVoOwinSourcePath)
        FileSystemChecker.CheckDatabase()

        If (state IsNot Nothing) Then
            If state = True AndAlso CommonAPIGlobals.OwinManager.Started Then
                Return
            ElseIf state = False AndAlso Not CommonAPIGlobals.OwinManager.Started Then
                Return
            End If
        End If

        If Not CommonAPIGlobals.OwinManager.Started Then
            BuildProjectLogic.TransformConfiguration()
        End If
        ' Before Toggle, the manager is stopped if its service is running; otherwise only its
        ' Status is set to Stopped. An Error or UnInstalled status at the next check ends the call
        ' with no notification.
        If CommonAPIGlobals.OwinManager.IsServiceRunning Then
            CommonAPIGlobals.OwinManager.Stop()
        Else
            CommonAPIGlobals.OwinManager.Status = ServiceStatus.Stopped
        End If

        If CommonAPIGlobals.OwinManager.Status = ServiceStatus.Error Or CommonAPIGlobals.OwinManager.Status = ServiceStatus.UnInstalled Then Return
        If CommonAPIGlobals.OwinManager.Toggle() = False Then
            NotificationsController.Notify("Error while connecting to SDC. Possible reason: port is already in use", "Warning")
        Else
            If CommonAPIGlobals.OwinManager.Status = ServiceStatus.Running Or CommonAPIGlobals.OwinManager.Status = ServiceStatus.Debugging Then
                NotificationsController.Notify("WelroVo SDC is listening at: " & vbCrLf & "http://" & AppConfiguration.GetInstance().ServerAddress & ":" & AppConfiguration.GetInstance().WebServicePort, "Info")
            ElseIf CommonAPIGlobals.OwinManager.Status = ServiceStatus.Stopped Or CommonAPIGlobals.OwinManager.Status = ServiceStatus.Stopped Then
                NotificationsController.Notify("WelroVo SDC is offline.", "Info")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Same early-return rule as ToggleOwinManager, but tested against Status = Running, so any
    ''' other status, such as Stopped or Error, counts as off.
    ''' </summary>
    Public Sub ToggleNotifications(Optional state As Boolean? = Nothing)
        If (state IsNot Nothing) Then
            If state = True AndAlso CommonAPIGlobals.NotificationManager.Status = ServiceStatus.Running Then
                Return
            ElseIf state = False AndAlso Not CommonAPIGlobals.NotificationManager.Status = ServiceStatus.Running Then
                Return
            End If
        End If


        Dim windowsManager = New CommonAPI.Management.WindowsManager()

        ' The warning does not block anything: Toggle runs afterwards in every case, and any
        ' exception while reading the Owin status is swallowed.
        Try
            If CommonAPIGlobals.OwinManager.Status = ServiceStatus.Running Then
                NotificationsController.Notify("WelroVo SDC is already running.", "Warning")

            End If
        Catch ex As Exception

        End Try
        CommonAPIGlobals.NotificationManager.Toggle()


    End Sub

    Public Sub ToggleWindowsService(Optional state As Boolean? = Nothing)
        If (state IsNot Nothing) Then
            If state = True AndAlso CommonAPIGlobals.ServiceManager.IsServiceRunning Then
                Return
            ElseIf state = False AndAlso Not CommonAPIGlobals.ServiceManager.IsServiceRunning Then
                Return
            End If
        End If


        Try
            BuildProjectLogic.TransformServiceConfiguration()
            ' ServicePath is refreshed from settings on each call, so a path changed since
            ' construction is the one Toggle uses and the one the check below compares against.
            CommonAPIGlobals.ServiceManager.ServicePath = AppConfiguration.GetInstance().WinServicePath
            ' For a non-embedded service, any running ZaldeVio process from another folder
            ' stops the toggle and sets the status to IncorrectPath. Paths are compared as exact
            ' strings.
            If AppConfiguration.GetInstance().IsWinServiceEmbedded = False Then
                Dim processList = Process.GetProcessesByName("ZaldeVio")

                For Each runningProcess In processList
                    Dim expectedPath = System.IO.Path.Combine(AppConfiguration.GetInstance().WinServicePath, "ZaldeVio.exe")
                    ' Reading MainModule of a process this app may not access throws, which drops
                    ' into the Catch below before the check finishes.
                    If Not runningProcess.MainModule.FileName = expectedPath Then
                        NotificationsController.Notify("Windows service is installed in different location. Check settings.", "Warning", NotificationsController.NotificationIcon.Warning)
                        CommonAPIGlobals.ServiceManager.Status = ServiceStatus.IncorrectPath

                        Return
                    End If
                Next

            End If


            CommonAPIGlobals.ServiceManager.Toggle()
        Catch ex As Exception
            NotificationsController.Notify("Error while trying to communicate with Windows service.", "Error")
            CommonAPIGlobals.ServiceManager.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' True only when an expiry date exists and is not earlier than the local Now, time of day
    ''' included. An expiry at 10:00 today checked at 11:00 gives False, and a missing date gives
    ''' False.
    ''' </summary>
    Public Function CheckLicense() As Boolean

        Dim date_ = LicenseHelper.GetLicenseExpiryDate()

        If date_.HasValue Then
            Return date_.Value >= Now
        End If
        Return False
    End Function


End Class
