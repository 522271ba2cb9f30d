''' <summary>
''' Groups a client's named source list and contact mail; each AppSource holds an app's physical
''' path and its update time as text.
''' </summary>
Public Class SourceMap
    Public Class AppSource

        Public Property Name As String
        Public Property PhysicalPath As String
        Public Property UpdatedAt As String
    End Class
    Public Property Name As String
    Public Property Client As String
    Public Property Sources As List(Of AppSource)
    Public Property ContactMail As String
End Class
