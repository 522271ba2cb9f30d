''' <summary>
''' Application level components, like services, webapps, ...
''' These can be updated and configured.
''' </summary>
Public Interface IJaltavelServiceInstaller

    ''' <summary>
    ''' Installs the service
    ''' </summary>
    ''' <param name="app">Application to be installed as a service</param>
    ''' <param name="StartType">Defines if the service must start on an automated or manual basis</param>
    Overloads Sub InstallService(ByVal app As JaltavelServiceApp, Optional ByVal StartType As ServiceProcess.ServiceStartMode = ServiceProcess.ServiceStartMode.Automatic)
    ''' <summary>
    ''' Uninstalls the service
    ''' </summary>
    ''' <param name="path">which path should be targeted</param>
    ''' <param name="name">optional name, can be empty</param>
    Sub UninstallService(ByVal path As String, Optional ByVal name As String = "")

    ''' <summary>
    ''' Installs a configuration
    ''' </summary>
    ''' <param name="configMap"></param>
    ''' <param name="targetPath"></param>
    Sub installConfiguration(configMap As PayloadConfigMap, targetPath As String)
End Interface
