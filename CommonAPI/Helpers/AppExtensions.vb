Imports CommonAPI.FileSystem
Imports CommonAPI.Management
Imports System.Runtime.CompilerServices

Namespace Helpers
Public Module AppExtensions

    ''' <summary>
    ''' Raised again from the WebManager event that Install subscribes to.
    ''' </summary>
    Public Event OnInstallComplete(status As JaltavelServiceInstallStatus, payload As JaltavelPayload)

    ''' <summary>
    ''' Installs under an existing site only; with a Nothing app, an empty name or an empty siteName
    ''' nothing happens, and a missing site is skipped without error.
    ''' </summary>
    <Extension()>
    Public Sub Install(app As JaltavelWebApp, siteName As String)
        If Not app Is Nothing Then
            If Not String.IsNullOrEmpty(app.Name) And Not String.IsNullOrEmpty(siteName) Then
                Dim wm As New WebManager
                If wm.doesSiteExists(siteName) Then
                    wm.InstallWebApp(app.Path, app.AppPool, app.PhysicalPath, siteName)
                End If

                ' The handler is attached whether or not the site existed, and every call adds
                ' another WebManager's event to the same relay.
                AddHandler wm.OnInstallComplete, AddressOf OnInstallCompleteHandler

            End If
        End If
    End Sub

    ''' <summary>
    ''' Forwards WebManager completions to the module event; a module event is shared, so each
    ''' subscriber hears completions from every Install call.
    ''' </summary>
    Public Sub OnInstallCompleteHandler(status As JaltavelServiceInstallStatus, payload As JaltavelPayload)
        RaiseEvent OnInstallComplete(status, payload)
    End Sub

    <Extension()>
    Public Sub Update(payload As JaltavelPayload, Optional targetVersion As String = "*")

        If Not payload Is Nothing Then

            Dim pm As New ProjectManager(payload.Client, payload.Name)
            ' The caller's payload takes the version of the completed file.
            AddHandler pm.OnComplete, Sub(e As CloudFile)
                                          ' Runs when the manager raises OnComplete, writing into
                                          ' the caller's own payload object.
                                          payload.Version = e.Version
                                          Debugger.Log("Completed with version {0}", e.Version)
                                      End Sub
            ' The default "*" is passed through as the version unchanged.
            pm.CurrentUpdate.Version = targetVersion
            pm.CurrentUpdate.Server = UpdaterGlobals.URL_WEB
            pm.CurrentUpdate.UserName = "update-user"
            pm.CurrentUpdate.setPassword("PASSWORD_PLACEHOLDER")
            pm.CurrentUpdate.PreviousUpdate = New Date(2000, 1, 1)
            ' The handler and the update settings are all set before this call, so they are in
            ' place when the check runs.
            pm.CheckUpdatesNow()

        End If

    End Sub

    <Extension()>
    Public Sub Uninstall(app As JaltavelWebApp, siteName As String)
        If Not app Is Nothing Then
            Dim wm As New WebManager
            ' Removal needs both the site and an app of that name inside it; otherwise the call
            ' does nothing.
            If wm.doesSiteExists(siteName) And wm.DoesWebAppExists(siteName, app.Name) Then
                wm.RemoveWebApp(app.Path, app.AppPool, app.PhysicalPath, siteName)
            End If
        End If
    End Sub

    <Extension()>
    Public Sub Install(data As JaltavelServiceApp, path As String)

        ' The exact type is checked, so subclasses of JaltavelServiceApp are not installed.
        If data.GetType() Is GetType(JaltavelServiceApp) Then

            Dim wm As New WindowsManager
            Dim si As New ServiceInstaller

            ' The service is registered with start mode Manual.
            si.InstallService(data, ServiceProcess.ServiceStartMode.Manual)
           
        End If

    End Sub

    ''' <summary>
    ''' Checks by exact type: a service app is looked up by name alone and Site is ignored, while a
    ''' web app is looked up by Site and name.
    ''' </summary>
    <Extension()>
    Function IsInstalled(data As JaltavelApp, Site As String) As Boolean

        If data.GetType() Is GetType(JaltavelServiceApp) Then

            Dim wm As New WindowsManager
            Return wm.CheckIsInstalled(data.Name)

        ElseIf data.GetType() Is GetType(JaltavelWebApp) Then

            Dim wm As New WebManager
            Return wm.DoesWebAppExists(Site, data.Name)

        End If

        ' Any other type, including subclasses of either, reports not installed.
        Return False
    End Function
    
End Module
End Namespace
