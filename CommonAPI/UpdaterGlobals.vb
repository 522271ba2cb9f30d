' Holds the web and FTP update base addresses as settable module-wide properties.
Imports System

Public Module UpdaterGlobals
    Public Property URL_WEB As String = "https://updates.example/updater"
    Public Property URL_FTP As String = "ftp://updates.example"
End Module
   
