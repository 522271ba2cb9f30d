Imports CommonAPI.FileSystem

Namespace Management
Partial Public Class DesktopManager

    ''' <summary>
    ''' Installs the payload's desktop applications (WindowsApps and Applications): the files of
    ''' each app (all of them, or those named in apps, lowercased) are copied from Source to
    ''' PhysicalPath and its config is mapped with ConfigManager. The cloud is told of each
    ''' installed app of a desktop installation.
    ''' </summary>
    Public Sub InstallService(projectPath As String, pld As JaltavelPayload, Optional apps As String() = Nothing, Optional copyFiles As Boolean = True, Optional configOnly As Boolean = False, Optional CleanDestinationFolder As Boolean = False)
        If pld Is Nothing Then Return
        For Each inst In pld.WindowsApps
            For Each app In inst.Applications
                If InstallApp(projectPath, app, apps, copyFiles, configOnly, CleanDestinationFolder) Then
                    CloudServiceManager.updateDesktopApplicationStatusAsync(pld, inst, app, JaltavelServiceInstallStatus.Installed)
                End If
            Next
        Next
        For Each app In pld.Applications
            InstallApp(projectPath, app, apps, copyFiles, configOnly, CleanDestinationFolder)
        Next
    End Sub

    Private Function InstallApp(projectPath As String, app As JaltavelApp, apps As String(), copyFiles As Boolean, configOnly As Boolean, CleanDestinationFolder As Boolean) As Boolean
        If apps IsNot Nothing AndAlso Not apps.Contains(app.Name.ToLower) Then Return False
        If app.getConfig Is Nothing Then app.loadConfig(projectPath)

        If copyFiles And Not configOnly Then
            Dim fs As New FileServices(app.Source, "filters.json", False, False)
            AddHandler CType(fs, IProgressCounter).ProgressChanged, AddressOf FileServices_ProgressChanged
            fs.copyFolder(app.Source, app.PhysicalPath, False, CleanDestinationFolder)
        End If

        Dim cfg = app.getConfig
        If cfg IsNot Nothing Then
            Dim cfgFile = app.PhysicalPath & "\" & If(String.IsNullOrEmpty(cfg.FileName), app.Executable & ".config", cfg.FileName)
            Dim cm As New ConfigManager
            cm.updateConfig(cfgFile, cfg, cfgFile)
        End If
        Debugger.Log("Installed application " & app.Name & " @ " & app.PhysicalPath)
        Return True
    End Function

End Class
End Namespace
