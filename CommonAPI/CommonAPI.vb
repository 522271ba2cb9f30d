Imports System.Net.Mime.MediaTypeNames
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Reflection
Imports Newtonsoft.Json
Imports System.Web.Script

Public Module Enums

    Public Enum JaltavelServiceType
        WebSite
        WebApp
        Service
        ServiceApp
        DesktopApp
    End Enum

End Module

''' <summary>
''' The service type a CloudService record reports (windows is 1 and web is 2, after com).
''' </summary>
Public Enum AppTypes
    Windows = 1
    Web = 2
End Enum

Public Enum JaltavelServiceStatus
    [Default]
    Running
    Stopped
End Enum

Public Enum JaltavelServiceInstallStatus
    [Default]
    Installed
    Incomplete
    Updated
    Reinstalled
    Removed
End Enum
