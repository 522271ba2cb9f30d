' Routes command lookups and status updates through whichever ICommandManager is passed to
' CommandsManager, so callers do not depend on where commands are stored. DBCommandManager
' forwards both calls to a Data.Database built from a connection string, while CloudCommandManager
' authorizes a CloudManager when it is constructed.
Imports CommonAPI.Management

Public Class CommandsManager

  Property iManager As ICommandManager = Nothing

  Sub New(iMgr As ICommandManager)
    ' Both wrapper methods call through iManager, so it must be set before either one is used.
    iManager = iMgr
  End Sub

  Function GetCommands(client As String, project As String, name As String) As List(Of CloudCommand)
    Return iManager.getCommands(client, project, name)
  End Function

  Sub updateStatus(id As Integer, status As Integer)
    iManager.updateStatus(id, status)
  End Sub

End Class


Public Class CloudCommandManager : Implements ICommandManager

  Private Property baseUri As String
  Private Property cm As CloudManager

  Sub New(baseUri As String)
    cm = New CloudManager
    cm.Authorize("USERNAME_PLACEHOLDER", "PASSWORD_PLACEHOLDER", 1)
  End Sub

  Function getCommands(client As String, project As String, name As String) As List(Of CloudCommand) Implements ICommandManager.getCommands

  End Function

  Sub updateStatus(id As Integer, status As Integer) Implements ICommandManager.updateStatus

  End Sub

End Class

Public Class DBCommandManager : Implements ICommandManager
  Private Property db As Data.Database

  Public Sub New(sqlCnn As String)
    ' The database object is created once from the given connection string and reused by both
    ' interface methods.
    db = New Data.Database(sqlCnn)
  End Sub

  Public Function getCommands(client As String, project As String, name As String) As System.Collections.Generic.List(Of CloudCommand) Implements ICommandManager.getCommands
    Return db.Commands.GetCommands(client, project, name)
  End Function

  Public Sub updateStatus(id As Integer, status As Integer) Implements ICommandManager.updateStatus
    db.Commands.updateCommand(id, status)
  End Sub
End Class
