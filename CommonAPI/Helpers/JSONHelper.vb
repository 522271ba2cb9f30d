' Thin wrappers over Newtonsoft.Json's JsonConvert that turn objects into indented JSON text and
' back, either untyped, into a chosen type, or from a file's whole text.
Imports Newtonsoft.Json
Imports System.Runtime.CompilerServices

Namespace Helpers
Public Class JSONHelper

    Public Shared Function Serialize(ByVal obj As Object) As String
        Return JsonConvert.SerializeObject(obj, Formatting.Indented)
    End Function

    Public Shared Function Deserialize(ByVal data As String) As Object
        Return JsonConvert.DeserializeObject(data)
    End Function

    Public Shared Function Deserialize(Of T)(ByVal data As String) As T
        Return JsonConvert.DeserializeObject(Of T)(data)
    End Function
    Public Shared Function DeserializeFromFile(Of T)(ByVal file As String) As T
        ' A missing file makes the function fall through and return the default of T.
        If IO.File.Exists(file) Then
            Return JsonConvert.DeserializeObject(Of T)(IO.File.ReadAllText(file))
        End If
    End Function

End Class
End Namespace
