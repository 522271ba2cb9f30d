Namespace ErrorsModel
    ''' <summary>
    ''' The answer of api/error: a message, and one entry per failed check.
    ''' </summary>
    Public Class ModelStateDictionary
        Public Property Message As String
        Public Property ModelState As New List(Of ModelStateBase)

        ''' <summary>The property that failed and its error codes.</summary>
        Public Class ModelStateBase
            Public Property [property] As String
            Public Property errors As List(Of String)
        End Class
    End Class
End Namespace
