#Region ".Imports"
Imports WelroVo.Core
Imports CommonAPI
Imports System.IO
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Navigation
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports System.Threading
#End Region

Public Class MainWindow

    ''' <summary>
    ''' When False, closing the window only hides it and cancels the close. OnExitClicked and the
    ''' admin check set it True first, so MainWindow_Closing takes its shutdown branch and stops the
    ''' managers.
    ''' </summary>
    Public Property forceQuit As Boolean = False

    ''' <summary>
    ''' Helper that steps through update pages from a DispatcherTimer. currentLocation records which
    ''' step has begun: the first Tick runs page1, and with the value then at 1 neither branch in
    ''' tick matches.
    ''' </summary>
    Private Class WelroVoWizard

        Private timer As DispatcherTimer
        Private pages As List(Of Page)
        ''' <summary>
        ''' Step index: 0 means no page has been shown yet. tick sets it to 1 before calling page1.
        ''' </summary>
        Private currentLocation As Integer
        Public Sub New()
            timer = New DispatcherTimer()
            pages = New List(Of Page)
            currentLocation = 0
        End Sub

        ''' <summary>
        ''' The Tick handler is attached on every call, so calling Install twice makes each Tick run
        ''' tick twice.
        ''' </summary>
        Public Sub Install()
            timer.Start()
            timer.IsEnabled = True
            AddHandler timer.Tick, Sub()
                                    tick()
                                End Sub
        End Sub

        Public Sub tick()
            ' currentLocation changes before page1 runs, so a later Tick cannot start the page
            ' sequence a second time.
            If (currentLocation = 0) Then
                currentLocation = 1
                page1()

            ElseIf (currentLocation = 2) Then

            End If
        End Sub

        Public Sub page1()
            ' The background thread only marshals one delegate back through Dispatcher.Invoke,
            ' which waits for it. All the page work below, including each Thread.Sleep, therefore
            ' runs on the dispatcher's own thread.
            Dim th As New Thread(Sub()

                                     Me.timer.Dispatcher.Invoke(Sub()
                                                                 ' Host is set to the main window's Frame1 so the
                                                                 ' page can replace the frame content itself.
                                                                 Dim page As New UpdatePage_1() With {
                                                                     .Host = GlobalGUI._MainWindow.Frame1
                                                                 }
                                                                 GlobalGUI._MainWindow.Frame1.Content = page

                                                                 Thread.Sleep(500)

                                                                 ' The following lines read Host.Content and expect
                                                                 ' it to be an UpdatePage_2 after this call. If the
                                                                 ' frame holds another type, the implicit conversion
                                                                 ' throws InvalidCastException.
                                                                 page.Validate()


                                                                 Dim page2 As UpdatePage_2 = page.Host.Content
                                                                 Thread.Sleep(500)
                                                                 page2.Validate()

                                                                 ' page.Host and GlobalGUI._MainWindow.Frame1 are the
                                                                 ' same frame, so this read depends on page2.Validate
                                                                 ' having put the third page into it.
                                                                 Dim page3 As UpdatePage_3 = GlobalGUI._MainWindow.Frame1.Content
                                                                 Thread.Sleep(500)
                                                                 page3.Validate()
                                                             End Sub)
                                 End Sub)

            th.IsBackground = True
            th.Start()

        End Sub
    End Class
    Public Sub New()
        InitializeComponent()
        Initializer.Initialize()

        ' Publishes this instance through _MainWindow. The keyboard handler and the wizard reach
        ' Frame1 through that member, so it is set before any later step can use it.
        _MainWindow = Me
        ' Runs when admin launch is configured but the process is not elevated. It notifies the
        ' user, sets forceQuit so Closing does not cancel, requests shutdown and leaves the
        ' constructor before any service, folder or page setup.
        If AppConfiguration.GetInstance().LaunchAsAdmin Then
            If Not ServiceHelper.RunningAsAdmin() Then
                Dim owner = New WindowInteropHelper(New Window()).Handle
                NotificationsController.NotifyWithOwner(owner, "Admin privileges required", "WelroVo-CP.exe")
                forceQuit = True
                Application.Current.Shutdown()
                Exit Sub
            End If
        End If

        ' The worker starts only if its executable is in the base directory and no process of that
        ' name is running, so repeated launches do not start a second copy. Any exception is
        ' swallowed.
        If AppConfiguration.GetInstance().EnableBackgroundProcess Then
            Debugger.Log("Trying to run Background Worker...")

            Try
                If File.Exists(AppDomain.CurrentDomain.BaseDirectory() & "\WelroVo.BackgroundWorker.exe") Then
                    If Process.GetProcessesByName("WelroVo.BackgroundWorker").Length = 0 Then
                        Process.Start(AppDomain.CurrentDomain.BaseDirectory() & "\WelroVo.BackgroundWorker.exe")
                    End If
                End If

            Catch ex As Exception

            End Try
        Else
            ' Each running worker is asked to close its main window and is then killed. Because
            ' the Try wraps the whole loop, an exception on one process leaves the remaining
            ' processes untouched.
            Debugger.Log("Trying to stop Background Worker...")

            Try
                For Each proc In Process.GetProcessesByName("WelroVo.BackgroundWorker")
                    proc.CloseMainWindow()
                    proc.Kill()
                    proc.Close()
                Next

            Catch ex As Exception

            End Try
        End If

        Debugger.Log("Checking local folders...")
        ' The inner Catch logs a folder-creation failure, and the Finally runs in every case.
        ' Frame1 therefore always gets Installation_1, and the encryption flags are always set.
        Try
            Try
                Dim folders As List(Of String) = {"src", "files", "logs"}.ToList()
                FileSystemHelper.CreateLocalFolders(folders)
            Catch ex As Exception
                Debugger.Log("Error while creating folders...")
            End Try
        Finally
            Frame1.Content = New Installation_1() With {
                .Host = Frame1
            }

            ' The flag goes onto CommonAPIGlobals first and is then copied to GlobalConfiguration,
            ' so both read False afterwards.
            CommonAPIGlobals.UseConfigEncryption = False

            CommonAPI.GlobalConfiguration.EncryptConfig = CommonAPIGlobals.UseConfigEncryption
        End Try

        Dim owner2 = New WindowInteropHelper(Me).Handle
        NotificationsController.NotifyWithOwner(owner2, "Welcome to WelroVo SDC", "Info")

        Debugger.Log("Checking command line parameters")
        ' Runs last so Frame1 already holds Installation_1 before a PIN argument replaces it with
        ' the control panel.
        CheckCommandLine()
    End Sub

    ''' <summary>
    ''' HookProc is attached to the window's HwndSource, which first exists when this override runs.
    ''' </summary>
    Protected Overrides Sub OnSourceInitialized(ByVal e As EventArgs)
        Dim gui = CType(PresentationSource.FromVisual(Me), System.Windows.Interop.HwndSource)

        gui.AddHook(AddressOf Win32API.Api.HookProc)
        MyBase.OnSourceInitialized(e)

    End Sub

    ''' <summary>
    ''' The Double parameters default to Nothing, which is 0, so passing 0 counts as omitting the
    ''' argument. From always applies, so animations start at From or 0. Animate(0) with Maximum 100
    ''' animates 0→100 over one second. Animate(0, , 50) sets Maximum to 50 and animates to 0,
    ''' because To counts as given whenever max is.
    ''' </summary>
    Public Sub Animate(Optional From As Double = Nothing, Optional [To] As Double = Nothing, Optional max As Double = Nothing)
        Dim NewDoubleAni As DoubleAnimation = New DoubleAnimation()
        NewDoubleAni.From = From
        If max = Nothing AndAlso [To] = Nothing Then
            NewDoubleAni.[To] = Me.ProgressBar1.Maximum
        Else
            NewDoubleAni.[To] = [To]
        End If
        If Not max = Nothing Then
            Me.ProgressBar1.Maximum = max
        End If
        NewDoubleAni.Duration = New Duration(TimeSpan.FromSeconds(1))
        Dim NewStoryboard As Storyboard = New Storyboard()
        NewStoryboard.Children.Add(NewDoubleAni)
        ' The animation targets ProgressBar1.Value. With the default HoldEnd fill it keeps the
        ' final value, so later direct writes to Value do not show while the animation holds.
        Storyboard.SetTarget(NewDoubleAni, Me.ProgressBar1)
        Storyboard.SetTargetProperty(NewDoubleAni, New PropertyPath(ProgressBar.ValueProperty))
        NewStoryboard.Begin()
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' The window is hidden and removed from the taskbar in both branches. Without forceQuit
        ' the close is cancelled, and the window stays reachable through the tray handlers.
        Me.Visibility = Visibility.Hidden
        ShowInTaskbar = False
        If (forceQuit) = False Then
            e.Cancel = True
            Dim owner = New WindowInteropHelper(Me).Handle
            NotificationsController.NotifyWithOwner(owner, "You can find application icon in taskbar.", "Notify")
            Debugger.Log("Switching to taskbar icon mode...")
        Else
            ' During a real quit, each manager is stopped only if it exists. OwinManager is
            ' stopped only when it reports Started.
            If Not CommonAPIGlobals.NotificationManager Is Nothing Then
                CommonAPIGlobals.NotificationManager.Stop()
            End If
            NotificationsController.Dispose()

            If Not CommonAPIGlobals.OwinManager Is Nothing Then
                If CommonAPIGlobals.OwinManager.Started Then
                    CommonAPIGlobals.OwinManager.Stop()

                Else

                End If
            End If

            If Not CommonAPIGlobals.ServiceManager Is Nothing Then
                If CommonAPIGlobals.ServiceManager.IsServiceRunning() Then
                    CommonAPIGlobals.ServiceManager.Stop()
                End If
                If CommonAPIGlobals.ServiceManager.Status = ServiceStatus.Running Then
                    CommonAPIGlobals.ServiceManager.Stop()
                End If
            End If

            Debugger.Log("Quitting...")
        End If
    End Sub

    ''' <summary>
    ''' The tray events are wired here. Each handler wraps its work in Dispatcher.Invoke, so the
    ''' controller may raise them from any thread.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler NotificationsController.BaloonClicked, AddressOf OnBaloonClicked
        AddHandler NotificationsController.IconDoubleClicked, AddressOf OnIconDoubleClicked
        AddHandler NotificationsController.OnExitClicked, AddressOf OnExitClicked
        AddHandler NotificationsController.OnItemClicked, AddressOf OnItemClicked
    End Sub

    ''' <summary>
    ''' An argument equal to "pin" (any case) makes the next argument the uid, and "autostart" sets
    ''' the flag. For arguments exe, pin, ABC, autostart the result is uid "ABC" and autoStart True.
    ''' The check on previousArg runs before the match, so "pin pin" yields uid "pin". A trailing
    ''' "pin" leaves uid empty.
    ''' </summary>
    Public Sub CheckCommandLine()
        Dim previousArg = ""
        Dim uid = ""
        Dim autoStart As Boolean = False

        Debug.WriteLine("Checking command line parameters")
        For Each cmdLine As String In Environment.GetCommandLineArgs
            If (previousArg.ToLower = "pin") Then
                uid = cmdLine.Trim()
                previousArg = ""
            End If

            If (cmdLine.ToLower = "pin") Then
                previousArg = cmdLine
            ElseIf (cmdLine.ToLower = "autostart") Then
                autoStart = True
                previousArg = "autostart"
            End If
        Next

        ' With no uid the method returns here, and autostart is ignored.
        If uid = "" Then
            Exit Sub
        End If

        Try
            ' A theme load failure is ignored so the navigation still happens.
            Initializer.LoadThemeFiles()
        Catch ex As Exception

        End Try

        ' IsAuthenticated is read right after this call, so the state it leaves decides between
        ' the autostart branch and the error notice. Authenticated without autostart matches
        ' neither branch.
        PageHelper.GoToControlPanel(Me.Frame1, uid)

        Debug.WriteLine("Automatically validated defined PIN")
        If (autoStart And CommonAPIGlobals.IsAuthenticated) Then
            Debug.WriteLine("Autostart is true and isAuthenticated is true")
            Application.Current.Resources("isAuthenticated") = True
            CommonAPIGlobals.IsAuthenticated = True

            ' Inside this block OwinManager and ServiceManager are used without their own Nothing
            ' checks, so they must be set whenever NotificationManager is.
            If Not CommonAPIGlobals.NotificationManager Is Nothing Then
                If (CommonAPIGlobals.NotificationManager.Status <> ServiceStatus.Running) Then
                    Debug.WriteLine("Trying to run notification service")
                    CommonAPIGlobals.NotificationManager.Toggle()
                End If

                Debug.WriteLine("Checking if Web service is running")

                ' Status is copied from IsServiceRunning before the comparison below, so a web
                ' service that is already running is not toggled.
                If (CommonAPIGlobals.OwinManager.IsServiceRunning()) Then
                    CommonAPIGlobals.OwinManager.Status = ServiceStatus.Running
                End If

                Debug.WriteLine("Web service status is > " + CommonAPIGlobals.OwinManager.Status.ToString())
                If (CommonAPIGlobals.OwinManager.Status <> ServiceStatus.Running) Then
                    Debug.WriteLine("Trying to run web service")
                    CommonAPIGlobals.OwinManager.Toggle()
                End If

                If (CommonAPIGlobals.ServiceManager.Status <> ServiceStatus.Running) Then
                    Debug.WriteLine("Trying to run windows service")
                    CommonAPIGlobals.ServiceManager.Toggle()
                End If
            End If

        ElseIf Not CommonAPIGlobals.IsAuthenticated Then
            NotificationsController.Notify("PIN validation failed. Please check your config file (UID and PIN) and restart.", "ERROR", NotificationsController.NotificationIcon.[Error])
        End If
    End Sub

    Sub OnItemClicked(icon As String)
        ' Menu item names are compared in lower case. Names not listed are ignored.
        Select Case icon.ToLower()
            Case "start sdc"
                ' A later controller takes the managers the control panel already made.
                Call New ControlPanelController(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing).ToggleOwinManager(True)
            Case "stop sdc"
                Call New ControlPanelController(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing).ToggleOwinManager(False)
            Case "register"
                ' GlobalGUI supplies the control panel frame, and the registration page is hosted
                ' in it.
                Dim frame = GlobalGUI.GetControlPanel()
                frame.Content = New RegistrationPage() With {.Host = frame}
        End Select
    End Sub

    ''' <summary>
    ''' Only LeftCtrl is checked, so RightCtrl combinations fall into the plain-key branches.
    ''' </summary>
    Private Sub MainWindow_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
        System.Diagnostics.Debug.WriteLine(e.Key.ToString)

        If (e.Key = Key.Escape) Then
            ' Escape logs out only when authenticated. It clears the card status if a card manager
            ' exists, sets the shared resource flag to False and returns to Installation_1.
            If CommonAPIGlobals.IsAuthenticated Then
                CommonAPIGlobals.IsAuthenticated = False

                If Not CommonAPIGlobals.SmartCardManager Is Nothing Then
                    CommonAPIGlobals.SmartCardManager.CardStatus = False
                End If

                Application.Current.Resources("isAuthenticated") = False
                _MainWindow.Frame1.Content = New Installation_1() With {
                    .Host = _MainWindow.Frame1
                }
            End If
        ElseIf (e.Key = Key.F4) Then
            _MainWindow.Frame1.Content = New Dashboard() With {
                    .Host = _MainWindow.Frame1
            }
        ElseIf (e.Key = Key.F8 And Not Keyboard.IsKeyDown(Key.LeftCtrl)) Then
            _MainWindow.Frame1.Content = New InvoiceViewer() With {
                    .Host = _MainWindow.Frame1
            }
        ElseIf (e.Key = Key.F6) Then

            ' The scripts folder is created first, so a missing folder does not throw. On a fresh
            ' folder the script file is then simply absent.
            If Not Directory.Exists(AppDomain.CurrentDomain.BaseDirectory & "\src\scripts\") Then Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\src\scripts\")

            ' Developer Purposes
            Try
                Process.Start(AppDomain.CurrentDomain.BaseDirectory() & "\WelroVo.BackgroundWorker.exe")
            Catch ex As Exception
            End Try

            ' The script text is read on the UI thread and run on a background thread. It is
            ' passed to "script" and then "launch" is run. Errors are logged, and the background
            ' thread does not keep the process alive.
            Dim name = "script.js"
            If (File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\src\scripts\" & name)) Then
                Dim val = File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory & "\src\scripts\" & name)

                Try
                    Dim oThread As New Thread(Sub()
                                                  Try
                                                      CommonAPIGlobals.DynamicScriptManager.Execute("script", {val})
                                                      CommonAPIGlobals.DynamicScriptManager.Execute("launch", Nothing)
                                                  Catch ex As Exception
                                                      Debugger.Log(ex.Message)
                                                  End Try
                                              End Sub)
                    oThread.IsBackground = True
                    oThread.Start()
                Catch ex As Exception

                End Try
            End If

        ElseIf (e.Key = Key.R And Keyboard.IsKeyDown(Key.LeftCtrl)) Then
            If AppConfiguration.GetInstance().Reporting Then
                ' Ctrl+R creates a new ReportView only when reporting is enabled and the frame
                ' does not already show one.
                If Not _MainWindow.Frame1.Content.GetType() = GetType(ReportView) Then
                    _MainWindow.Frame1.Content = New ReportView() With {
                    .Host = _MainWindow.Frame1
                    }
                    Debugger.Log("Opening ReportView page...")
                End If
            End If

        ElseIf (e.Key = Key.F5) Then
            ' F5 reruns Initializer.Initialize, and the notice appears only when it returns True.
            If (Initializer.Initialize) Then
                NotificationsController.Notify("Localization.xaml reloaded...", "Info")
            End If

        ElseIf e.Key = Key.Enter Then
            GlobalGUI.TriggerKeyPressEvent(Key.Enter)

        ElseIf (e.Key = Key.F1) Then
            _MainWindow.Frame1.Content = New AboutPage() With {
                    .Host = _MainWindow.Frame1
                }
            Debugger.Log("Opening about page...")

        ElseIf (e.Key = Key.F2 And Keyboard.IsKeyDown(Key.LeftCtrl)) Then

            Debugger.Log("Opening sys admin settings viewer...")

            _MainWindow.Frame1.Content = New DevPage() With {
                    .Host = _MainWindow.Frame1
            }

        ElseIf (e.Key = Key.F3) Then
            ' F3 without LeftCtrl does nothing.
            If Keyboard.IsKeyDown(Key.LeftCtrl) Then

                _MainWindow.Frame1.Content = New ServicePanel() With {
                    .Host = _MainWindow.Frame1
                }

            End If


        ElseIf (e.Key = Key.F8 And Keyboard.IsKeyDown(Key.LeftCtrl)) Then
            ' Ctrl+F8 writes the token back unchanged and shows it. A null or empty token does
            ' nothing.
            Dim token As String = CommonAPIGlobals.OwinManager.GetTokenSafely()
            If (Not String.IsNullOrEmpty(token)) Then

                CommonAPIGlobals.OwinManager.SetTokenSafely(token)

                NotificationsController.Notify("Successfully got token for current UID: " & vbNewLine & token, "SUF")
            End If

        ElseIf (e.Key = Key.F9) Then
            ' F9 reprocesses the same startup arguments, which may navigate and start services
            ' again.
            CheckCommandLine()
        ElseIf (e.Key = Key.F11) Then
            ' F11 starts whichever of the three managers is not running. OwinManager is judged by
            ' Started, the others by Status.
            If Not CommonAPIGlobals.NotificationManager Is Nothing Then
                If (CommonAPIGlobals.NotificationManager.Status <> ServiceStatus.Running) Then
                    CommonAPIGlobals.NotificationManager.Toggle()
                End If
                If Not CommonAPIGlobals.OwinManager.Started Then
                    CommonAPIGlobals.OwinManager.Toggle()
                End If
                If (CommonAPIGlobals.ServiceManager.Status <> ServiceStatus.Running) Then
                    CommonAPIGlobals.ServiceManager.Toggle()
                End If
            End If
        ElseIf (e.Key = Key.F12) Then
            Debugger.Log("Opening log viewer...")
            ' The viewer opens only while LogWindow is Nothing. It is owned by this window,
            ' centred on the screen and kept out of the taskbar.
            If LogWindow Is Nothing Then
                Dim logViewer As New Logger
                logViewer.WindowStartupLocation = WindowStartupLocation.CenterScreen
                logViewer.Owner = Me
                logViewer.ShowInTaskbar = False
                logViewer.Show()
            End If

        ElseIf (e.Key = Key.F11) Then
            Debugger.Log("Opening folder viewer...")

            Dim dialog As Window = New Window()
            dialog.Content = New FileManager()
            dialog.Owner = Me
            dialog.ShowInTaskbar = False
            dialog.Show()
        End If

    End Sub

    Sub OnExitClicked()
        Dispatcher.Invoke(New Action(Sub()
                                         ' forceQuit must be set before Close so that
                                         ' MainWindow_Closing takes the shutdown branch instead of
                                         ' hiding.
                                         forceQuit = True
                                         Me.Close()
                                     End Sub))
    End Sub

    Sub OnIconDoubleClicked()
        Dispatcher.Invoke(New Action(Sub()
                                         ' A double-click on the tray icon toggles the window: a
                                         ' hidden window is shown, restored to Normal and
                                         ' activated, and a visible one is hidden and taken off
                                         ' the taskbar.
                                         If (Me.Visibility = Visibility.Hidden) Then
                                             Me.Visibility = Visibility.Visible
                                             ShowInTaskbar = True
                                             Focus()
                                             Me.WindowState = WindowState.Minimized
                                             Me.BringIntoView()
                                             Focus()
                                             Me.WindowState = WindowState.Normal
                                             Me.Activate()
                                         Else
                                             Me.Visibility = Visibility.Hidden
                                             ShowInTaskbar = False

                                         End If
                                     End Sub))


    End Sub

    Sub OnBaloonClicked(title As String, message As String)
        Dispatcher.Invoke(New Action(Sub()
                                         ' A balloon click always brings a hidden window back
                                         ' first, whatever its title.
                                         If (Me.Visibility = Visibility.Hidden) Then
                                             Me.Visibility = Visibility.Visible
                                             ShowInTaskbar = True
                                             Me.WindowState = WindowState.Normal
                                             Focus()
                                         Else
                                         End If
                                         If title = "UpdateAvailable" Then
                                             ' The URL is the text between the first and second
                                             ' "@", trimmed. A message like "new build @ X @ note"
                                             ' gives X. It is opened only if it parses as an
                                             ' absolute http or https URI, and start failures are
                                             ' ignored.
                                             If message.Contains("@") Then
                                                 Dim url = message.Split("@")(1).Trim()

                                                 Dim target As Uri = Nothing
                                                 If Not String.IsNullOrEmpty(url) AndAlso Uri.TryCreate(url, UriKind.Absolute, target) AndAlso
                                                     (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps) Then
                                                     Try
                                                         Process.Start(target.AbsoluteUri)
                                                     Catch ex As Exception
                                                     End Try
                                                 End If

                                             End If
                                         End If

                                     End Sub))

    End Sub

    Private Sub MainWindow_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus

    End Sub

    Private Sub MainWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Activation while hidden makes the window visible again. The layout is refreshed on every
        ' activation.
        If (Me.Visibility = Visibility.Hidden) Then
            Try
                Me.Visibility = Visibility.Visible
                Me.Activate()
            Catch ex As Exception

            End Try
        End If
        Me.UpdateLayout()
    End Sub

    Private Sub Frame1_Navigated(sender As Object, e As NavigationEventArgs) Handles Frame1.Navigated

    End Sub
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.8.1.0"),
 System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    ''' <summary>
    ''' The single instance is wrapped by ApplicationSettingsBase.Synchronized, and Default returns
    ''' that same wrapped instance every time.
    ''' </summary>
    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

    Public Shared ReadOnly Property [Default] As MySettings
        Get
            Return defaultInstance
        End Get
    End Property
End Class
