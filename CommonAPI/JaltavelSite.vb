''' <summary>
''' Website host entry with HTTP and HTTPS ports, a mappings path and web applications, its list
''' created empty; its type is always WebSite.
''' </summary>
Public Class JaltavelSite
    Inherits JaltavelHostEntity
    Public Property HttpPort As Integer
    Public Property HttpsPort As Integer
    Public Property MappingsPath As String

    Public Property Applications As List(Of JaltavelWebApp)
    Public Sub New()
        Applications = New List(Of JaltavelWebApp)
    End Sub

    Public ReadOnly Property Type As CommonAPI.Enums.JaltavelServiceType
        Get
            Return Enums.JaltavelServiceType.WebSite
        End Get
    End Property
End Class
