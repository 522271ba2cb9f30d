''' <summary>
''' Models a desktop app, whose version is read from its executable file, and a desktop installation
''' that holds a list of apps; each reports a fixed service type.
''' </summary>
Public Class JaltavelDesktopApp
    Inherits JaltavelApp

    Public ReadOnly Property Type As Enums.JaltavelServiceType
        Get
            Return Enums.JaltavelServiceType.DesktopApp
        End Get
    End Property

    Public Function GetFileVersion() As String
        Dim versionService As New FileSystem.FileVersionService
        ' An empty Source falls back to PhysicalPath; either is taken as the folder that holds
        ' Executable.
        Dim F As String = If(Source = "", PhysicalPath, Source) & "\" & Executable
        If System.IO.File.Exists(F) Then
            Return versionService.getFileVersion(F).Version
        Else
            ' A missing executable gives an empty string rather than Nothing.
            Return ""
        End If
    End Function

End Class

Public Class JaltavelDesktopInstallation
    Inherits JaltavelHostEntity

    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so apps can be added without creating it first.
    ''' </summary>
    Public Property Applications As New List(Of JaltavelApp)

    Public ReadOnly Property Type As Enums.JaltavelServiceType
        Get
            Return Enums.JaltavelServiceType.Service
        End Get
    End Property
End Class
