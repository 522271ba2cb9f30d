' Describes one deployable application: its executable, paths, source, version and the file name
' of its payload configuration. loadConfig parses that file from a given folder through
' PayloadParser and caches the result, which getConfig returns until setConfig or another load
' replaces it.
Imports Newtonsoft.Json

Public Class JaltavelApp
    Public Property Executable As String
    Public Property PhysicalPath As String
    Public Property Name As String
    Public Property Source As String
    Public Property Version As String
    Public Property UpdatedAt As Date
    Public Property Config As String
    <JsonIgnore> Private Property _PayloadConfig As PayloadConfig
    <JsonIgnore> Public Property ShouldInstall As Boolean
    Public Sub New()
        ShouldInstall = True
    End Sub

    Public Function loadConfig(Optional configFolder As String = "") As PayloadConfig
        If System.IO.File.Exists(configFolder & "\" & Config) Then
            Dim oPP As New PayloadParser
            _PayloadConfig = oPP.loadConfig(configFolder & "\" & Config, True)
            Return _PayloadConfig
        Else
            ' A missing file leaves the cached config unchanged.
            Return Nothing
        End If
    End Function

    Public Function getConfig() As PayloadConfig
        Return _PayloadConfig
    End Function

    Public Sub setConfig(ByVal cfg As PayloadConfig)
        _PayloadConfig = cfg
    End Sub
End Class
