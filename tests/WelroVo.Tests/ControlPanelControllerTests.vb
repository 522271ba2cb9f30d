Imports System.Net
Imports System.Reflection
Imports System.Net.Http
Imports System.Text

''' <summary>
''' ControlPanelController as the Dashboard creates it: the managers it makes and the toggles the
''' screens' buttons call.
''' </summary>
Public Class ControlPanelControllerTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        If CommonAPIGlobals.NotificationManager IsNot Nothing Then CommonAPIGlobals.NotificationManager.Stop()
        NotificationsController.Dispose()
    End Sub

    Private Shared Function FreePort() As Integer
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    <Fact>
    Public Sub ToggledNotificationsServerHandsPostedMessagesToTheScreen()
        AppConfiguration.GetInstance().ServerPort = FreePort()
        CommonAPIGlobals.NotificationManager = Nothing
        ' as after the card check (Installation_Finished): a manager without the 5-second card monitor
        CommonAPIGlobals.SmartCardManager = New SmartCardManager(AppDomain.CurrentDomain.BaseDirectory, "WelroVoHost.exe", "WelroVoHost", False)
        Dim posted As String = Nothing
        Dim statuses As New List(Of ServiceStatus)
        ' the class is Friend (and a WPF assembly's InternalsVisibleTo aborts Mono), so it is made by reflection
        Dim type = GetType(CommonAPIGlobals).Assembly.GetType("WelroVo.ControlPanelController")
        Dim onStatus As IServiceManager.StatusChangedEventHandler = Sub(s, status) statuses.Add(status)
        Dim onPost As WebServer.Server.requestHandler = Function(url, body)
                                                             posted = body
                                                             Return "{}"
                                                         End Function
        Dim controller As Object = Activator.CreateInstance(type, BindingFlags.Public Or BindingFlags.Instance, Nothing,
                                                            New Object() {Nothing, Nothing, onStatus, Nothing, Nothing, Nothing, onPost, Nothing}, Nothing)
        controller.ToggleNotifications(True)
        Assert.Equal(ServiceStatus.Running, CommonAPIGlobals.NotificationManager.Status)
        Using hc As New HttpClient()
            Dim res = hc.PostAsync("http://localhost:" & AppConfiguration.GetInstance().ServerPort & "/notify", New StringContent("Audit complete", Encoding.UTF8)).Result
            Assert.Equal(HttpStatusCode.OK, res.StatusCode)
        End Using
        Assert.Equal("Audit complete", posted)

        ' asked to start again while running: nothing changes
        controller.ToggleNotifications(True)
        Assert.Equal(ServiceStatus.Running, CommonAPIGlobals.NotificationManager.Status)
        controller.ToggleNotifications(False)
        Assert.Equal("Running,Stopped", String.Join(",", statuses))
    End Sub
End Class
