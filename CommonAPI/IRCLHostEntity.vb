Imports System.ServiceProcess

' The following are the minimum requirements for our application management


Public Interface IRCLHostEntity
    Property Name As String
    Property PhysicalPath As String
End Interface
