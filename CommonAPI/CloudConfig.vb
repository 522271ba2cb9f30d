''' <summary>
''' Holds one configuration entry, that is a section, key and value with its source file and parser,
''' tied to a project, client and computer, and serializes itself to indented JSON.
''' </summary>
Public Class CloudConfig
    Property ID As Integer
    Property Name As String
    Property Section As String
    Property Key As String
    Property Value As String
    Property File As String
    Property Parser As String
    Property Version As String
    Property Project As String
    Property Client As Integer?
    Property computerID As String
    Property Modified As Date

    Public Function Serialize() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, Newtonsoft.Json.Formatting.Indented)
    End Function
End Class
