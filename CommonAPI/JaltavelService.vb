''' <summary>
''' Windows-service host entry holding service applications, its list created empty, and always
''' reporting its type as Service.
''' </summary>
Public Class JaltavelService
    Inherits JaltavelHostEntity
    Public Property Applications As List(Of JaltavelServiceApp)
    Public Sub New()
        Applications = New List(Of JaltavelServiceApp)
    End Sub

    Public ReadOnly Property Type As CommonAPI.Enums.JaltavelServiceType
        Get
            Return Enums.JaltavelServiceType.Service
        End Get
    End Property

End Class
