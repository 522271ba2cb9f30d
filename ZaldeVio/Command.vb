''' <summary>
''' Plain data records for commands. Command pairs a CommandsType with a string payload under a
''' Guid. WelroVoCommand holds a fuller record with status, value, result and last update.
''' CommandResult reports success for a command Guid at a given date and time.
''' </summary>
Public Class Command
    Public Property commandId As Guid
    Public Property type As CommandsType
    Public Property payload As String
    Public Property uid As String
End Class

Public Class WelroVoCommand
    Public Property id As Integer
    Public Property uid As String
    Public Property clientId As Integer
    Public Property companyId As String
    Public Property status As Integer
    Public Property payload As String
    Public Property command As String
    Public Property value As String
    Public Property result As String
    Public Property lastUpdate As DateTime
End Class

Public Class CommandResult
    Public Property commandId As Guid
    Public Property success As Boolean
    Public Property dateAndTime As Date
End Class
