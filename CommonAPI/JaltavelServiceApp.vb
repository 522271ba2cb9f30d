' Service application adding the Windows service name, description and start mode, numbered 2 to
' 4. GetFileVersion reads the executable's file version.
Imports System.Runtime.Serialization
Public Class JaltavelServiceApp
    Inherits JaltavelApp

    Public Property ServiceName As String
    Public Property ServiceDescription As String
    Public Property ServiceStartMode As StartMode

    Public Sub New()
    End Sub
    Enum StartMode
        <EnumMember(value:="Automatic")> Automatic = 2
        <EnumMember(value:="Manual")> Manual = 3
        <EnumMember(value:="Disabled")> Disabled = 4
    End Enum
    Public Function GetFileVersion() As String
        Dim ofs As New FileSystem.FileVersionService
        ' The folder is Source, or PhysicalPath when Source is empty; a missing file yields an
        ' empty string.
        If System.IO.File.Exists(If(Source = "", PhysicalPath, Source) & "\" & Executable) Then
            Return ofs.getFileVersion(If(Source = "", PhysicalPath, Source) & "\" & Executable).Version

        Else
            Return ""
        End If
    End Function
End Class
