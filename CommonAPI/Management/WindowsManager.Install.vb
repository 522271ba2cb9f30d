Imports CommonAPI.FileSystem

Namespace Management
Partial Public Class WindowsManager

    ''' <summary>
    ''' Installs the payload's Windows services. Each service app (all of them, or those named in
    ''' apps, lowercased) gets its files copied from Source to PhysicalPath, its config mapped with
    ''' ConfigManager, and, unless configOnly, is registered with the start mode the app names or
    ''' serviceStartMode. The cloud is told of each installed app.
    ''' </summary>
    Sub InstallService(projectPath As String, pld As JaltavelPayload, Optional apps As String() = Nothing, Optional copyFiles As Boolean = True, Optional configOnly As Boolean = False, Optional serviceStartMode As Integer = ServiceProcess.ServiceStartMode.Automatic)
        If pld Is Nothing Then Return
        Dim cm As New ConfigManager
        Total = 0
        Progress = 0
        For Each srv In pld.Services
            Total += srv.Applications.Count * 100
            For Each app In srv.Applications
                If apps IsNot Nothing AndAlso Not apps.Contains(app.Name.ToLower) Then Continue For
                If app.getConfig Is Nothing Then app.loadConfig(projectPath)

                If copyFiles And Not configOnly Then
                    StopService(app.Name)
                    Dim fs As New FileServices(app.Source, "filters.json", False, False)
                    fs.copyFolder(app.Source, app.PhysicalPath, False, True)
                End If
                Progress += 40

                Dim cfg = app.getConfig
                If cfg IsNot Nothing Then
                    Dim cfgFile = app.PhysicalPath & "\" & If(String.IsNullOrEmpty(cfg.FileName), app.Executable & ".config", cfg.FileName)
                    cm.updateConfig(cfgFile, cfg, cfgFile)
                End If
                Progress += 30

                If Not configOnly AndAlso Not CheckIsInstalled(app.Name) Then
                    Debugger.Log("Installing service #" & app.Name & " @ " & app.PhysicalPath & "\" & app.Executable)
                    SrvInstaller.InstallService(app, If(app.ServiceStartMode <> 0, app.ServiceStartMode, serviceStartMode))
                End If
                CloudServiceManager.updateApplicationStatusAsync(pld, srv, app, JaltavelServiceInstallStatus.Installed)
                Progress += 30
            Next
        Next
    End Sub

End Class
End Namespace
