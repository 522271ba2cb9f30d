''' <summary>
''' Common base of sites and services, so JaltavelPayload.All can hold both in one list.
''' </summary>
Public Class JaltavelHostEntity
    Implements IRCLHostEntity

    Public Sub New()
    End Sub

    Public Property Name As String Implements IRCLHostEntity.Name
    Public Property PhysicalPath As String Implements IRCLHostEntity.PhysicalPath
End Class
