Imports Newtonsoft.Json

''' <summary>
''' Contents of a globals file: identifying fields plus a list of name/value pairs. Serialize writes
''' indented JSON, and Deserialize returns Nothing for the JSON text null.
''' </summary>
Public Class JaltavelGlobals
    Property Name As String
    Property Client As String
    Property ClientCode As String
    Property Project As String
    Property Globals As New List(Of JaltavelConfig)

    Function Serialize() As String
        Return JsonConvert.SerializeObject(Me, Formatting.Indented)
    End Function

    Shared Function Deserialize(ByVal e As String) As JaltavelGlobals
        Return JsonConvert.DeserializeObject(Of JaltavelGlobals)(e)
    End Function


End Class

Public Class JaltavelConfig
    Property Name As String
    Property Value As String
End Class
