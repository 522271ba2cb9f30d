''' <summary>
''' A JaltavelApp hosted under a web path and application pool; its Type always reports WebApp.
''' </summary>
Public Class JaltavelWebApp
    Inherits JaltavelApp


    Property Path As String

    Property AppPool As String


    Public ReadOnly Property Type As Enums.JaltavelServiceType
        Get
            Return Enums.JaltavelServiceType.WebApp
        End Get
    End Property

End Class
