Imports System.Windows.Threading
Imports WelroVo.Core

''' <summary>
''' The simple screen: each service's state with its toggle. It creates the ControlPanelController,
''' which creates the service managers; with remote control on, it shows the cloud's commands for
''' this control panel.
''' </summary>
Public Class Dashboard
    Public Property Host As Frame
    Private ReadOnly controller As ControlPanelController
    Private Shared commandTimer As DispatcherTimer

    Public Sub New()
        InitializeComponent()
        controller = New ControlPanelController(AddressOf OnStatusChanged, AddressOf OnStatusChanged, AddressOf OnStatusChanged, AddressOf OnStatusChanged, AddressOf OnStatusChanged,
                                                AddressOf OnRequest, AddressOf OnResponse, AddressOf OnPageResponse)
    End Sub

    Public Sub ValidateGUI()
        sdcStatus.Text = CommonAPIGlobals.OwinManager.Status.ToString()
        auditStatus.Text = CommonAPIGlobals.ServiceManager.Status.ToString()
        notificationsStatus.Text = CommonAPIGlobals.NotificationManager.Status.ToString()
        If commandTimer Is Nothing AndAlso AppConfiguration.GetInstance().IsRemoteControlEnabledForCP Then
            commandTimer = New DispatcherTimer With {.Interval = AppConfiguration.GetInstance().CloudSdcCommandTimeSpan}
            AddHandler commandTimer.Tick, Sub() FlowHelper.ExecuteInThread(AddressOf CheckCommands)
            commandTimer.Start()
        End If
    End Sub

    Private Sub Dashboard_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ValidateGUI()
    End Sub

    Private Sub OnStatusChanged()
        Dispatcher.BeginInvoke(New Action(AddressOf ValidateGUI))
    End Sub

    Private Sub OnRequest(method As String, url As String, body As String)
        CommonAPI.Debugger.Log("Control panel server: " & method & " " & url)
    End Sub

    ''' <summary>
    ''' The control panel's own server: a message posted to it is shown in the tray.
    ''' </summary>
    Private Function OnResponse(url As String, body As String) As String
        NotificationsController.Notify(body, "WelroVo")
        Return "{""status"":""ok""}"
    End Function

    ''' <summary>
    ''' A page read from it shows the services' states.
    ''' </summary>
    Private Function OnPageResponse(url As String) As String
        Return "<html><body>SDC: " & CommonAPIGlobals.OwinManager.Status.ToString() & "<br/>Audit service: " & CommonAPIGlobals.ServiceManager.Status.ToString() &
            "<br/>Notifications: " & CommonAPIGlobals.NotificationManager.Status.ToString() & "</body></html>"
    End Function

    Private Sub btnSdc_Click(sender As Object, e As RoutedEventArgs) Handles btnSdc.Click
        controller.ToggleOwinManager()
        ValidateGUI()
    End Sub

    Private Sub btnAudit_Click(sender As Object, e As RoutedEventArgs) Handles btnAudit.Click
        controller.ToggleWindowsService()
        ValidateGUI()
    End Sub

    Private Sub btnNotifications_Click(sender As Object, e As RoutedEventArgs) Handles btnNotifications.Click
        controller.ToggleNotifications()
        ValidateGUI()
    End Sub

    ''' <summary>
    ''' New commands (status 0) are fetched off the UI thread and shown on it, one after another.
    ''' </summary>
    Private Shared Sub CheckCommands()
        For Each cmd As Object In CommonAPIGlobals.OwinManager.GetControlPanelCommands(0)
            Application.Current.Dispatcher.Invoke(Sub() ShowCommand(cmd))
        Next
    End Sub

    ''' <summary>
    ''' A command of type "message" shows its title and content in a MessageView, one of type
    ''' "document" its title and XAML content in a DocumentView, which runs the document scripts.
    ''' Each view reports the command's status back to the cloud.
    ''' </summary>
    Private Shared Sub ShowCommand(cmd As Object)
        Try
            Dim frame As Frame = GlobalGUI.GetControlPanel()
            Select Case CStr(cmd.type).ToLower()
                Case "message"
                    Dim view As New MessageView(cmd) With {.Host = frame}
                    view.disclaimerTitle.Content = cmd.title
                    view.messageText.Text = cmd.content
                    frame.Content = view
                Case "document"
                    Dim view As New DocumentView(cmd) With {.Host = frame}
                    frame.Content = view
                    view.SetContent(cmd.title, cmd.content)
            End Select
        Catch ex As Exception
            CommonAPI.Debugger.Log("Control panel command not shown: " & ex.Message)
        End Try
    End Sub
End Class
