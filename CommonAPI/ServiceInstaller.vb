Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Diagnostics

''' <summary>
''' Registers and removes Windows services through System.Configuration.Install's
''' TransactedInstaller, with each service set to run under LocalSystem.
''' </summary>
Public Class ServiceInstaller
    Implements IJaltavelServiceInstaller

    Public Property INSTALL_PROGRESS As Single = 0

    ''' <summary>
    ''' The service's key is app.Name, while app.ServiceName is only its display name; the install
    ''' that runs is myInstaller's, whose context carries the executable path.
    ''' </summary>
    Sub InstallService(app As JaltavelServiceApp, Optional ByVal StartType As ServiceStartMode = ServiceProcess.ServiceStartMode.Automatic) Implements IJaltavelServiceInstaller.InstallService
        Dim args() As String = {"/LogFile=install.log"}

        'Instantiate installers for process and services.
        Dim spInstaller As New ServiceProcessInstaller
        Dim siInstaller As New System.ServiceProcess.ServiceInstaller

        ' Service will run under system account
        spInstaller.Account = ServiceAccount.LocalSystem

        ' No credentials are needed for the system account
        spInstaller.Password = Nothing
        spInstaller.Username = Nothing

        ' Service description, names and start mode
        siInstaller.Description = app.ServiceDescription
        siInstaller.DisplayName = app.ServiceName
        siInstaller.ServiceName = app.Name
        ' ServiceStartMode 0 is Boot, which applies to drivers, so it is replaced by Automatic.
        siInstaller.StartType = If(StartType = 0, ServiceProcess.ServiceStartMode.Automatic, StartType)

        Dim ti As New TransactedInstaller

        ti.Installers.AddRange(New Installer() {siInstaller, spInstaller})
        Dim savedState As New Dictionary(Of String, String)
        savedState.Add("a", "Test")
        Dim ic As New InstallContext("cmd.txt", New String() {""})
        ti.Context = ic

        Dim commandLineArguments(0) As String
        ' Example: PhysicalPath "C:\svc" and Executable "Worker.exe" give
        ' "/assemblypath=C:\svc\Worker.exe" and the log file "C:\svc\Worker.exe.installlog".
        commandLineArguments(0) = String.Format("/assemblypath={0}", app.PhysicalPath & "\" & app.Executable)
        Dim commandLogFileName As String = String.Format("{0}.installlog", app.PhysicalPath & "\" & app.Executable)
        Dim myInstallContext As New InstallContext(commandLogFileName, commandLineArguments)

        Dim myInstaller As New TransactedInstaller
        myInstaller.Installers.Add(spInstaller)
        myInstaller.Installers.Add(siInstaller)
        myInstaller.Context = myInstallContext

        Try
            ' TransactedInstaller rolls back its installers when one fails, before the exception
            ' reaches this handler.
            myInstaller.Install(New Hashtable())
        Catch ex As Exception
            Debugger.Log(ex.Message)
            ' The caller must not go on as if the service were installed.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The service is found only by name, which becomes the ServiceName to remove; path goes into
    ''' the log message and myInstaller's context.
    ''' </summary>
    Sub UninstallService(ByVal path As String, Optional ByVal name As String = "") Implements IJaltavelServiceInstaller.UninstallService
        Dim args() As String = {"/LogFile=install.log"}

        'Instantiate installers for process and services.
        Dim spInstaller As New ServiceProcessInstaller
        Dim siInstaller As New System.ServiceProcess.ServiceInstaller

        ' Service will run under system account
        spInstaller.Account = ServiceAccount.LocalSystem

        ' No credentials are needed for the system account
        spInstaller.Password = Nothing
        spInstaller.Username = Nothing

        ' Service description, names and start mode
        siInstaller.Description = name
        siInstaller.DisplayName = name
        siInstaller.ServiceName = name
        siInstaller.StartType = ServiceProcess.ServiceStartMode.Automatic

        Dim ti As New TransactedInstaller

        ti.Installers.AddRange(New Installer() {siInstaller, spInstaller})
        Dim savedState As New Dictionary(Of String, String)
        savedState.Add("a", "Test")
        Dim ic As New InstallContext("cmd.txt", New String() {""})
        ti.Context = ic

        Dim commandLineArguments(0) As String
        commandLineArguments(0) = String.Format("/assemblypath={0}", path)
        Dim commandLogFileName As String = String.Format("{0}.installlog", path)
        Dim myInstallContext As New InstallContext(commandLogFileName, commandLineArguments)

        Dim myInstaller As New TransactedInstaller
        myInstaller.Installers.Add(spInstaller)
        myInstaller.Installers.Add(siInstaller)
        myInstaller.Context = myInstallContext

        Try
            ' Runs on ti, whose context is the cmd.txt one set above, with Nothing as saved state.
            ti.Uninstall(Nothing)
            Debugger.Log("Uninstall complete " & path)
        Catch ex As Exception
            ' After logging, sc.exe delete is started with double quotes stripped from name so it
            ' stays one quoted argument; Nothing becomes an empty name, and the process is neither
            ' awaited nor checked.
            Debugger.Log(ex.Message)
            'Remove the service regardless
            Dim cmd As Process = Process.Start("sc.exe", "delete """ & If(name, "").Replace("""", "") & """")
        End Try
    End Sub

    Sub installConfiguration(configMap As PayloadConfigMap, targetPath As String) Implements IJaltavelServiceInstaller.installConfiguration
    End Sub


End Class
