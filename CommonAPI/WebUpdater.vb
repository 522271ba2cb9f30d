' Plain data shapes for update records. One describes a stored file's metadata, and one a command
' with a target computer, value and status. A third reuses the file shape unchanged for downloads.
' No methods act on them here.
Imports System

Public Class CloudFile

    Property id As Integer
    Property Name As String
    Property FileName As String
    Property Project As String
    Property ClientCode As String
    Property Version As String
    Property Length As Integer
    Property time As DateTime
    ''' <summary>
    ''' Friend, so code outside this assembly cannot read or set it.
    ''' </summary>
    Friend Property DownloadTime As DateTime
    Property userID As Integer
    Property uid As String
    Property platform As String
    Property status As Byte

End Class
Public Class CloudCommand

    Property ID As Integer
    Property Name As String
    Property Project As String
    Property Client As String
    ''' <summary>
    ''' Nullable, so a command can carry no service ID.
    ''' </summary>
    Property ServiceID As Integer?
    Property ComputerID As String
    Property Command As String
    Property Value As String
    Property Modified As DateTime
    Property Status As Byte

End Class
''' <summary>
''' Adds no members, so it has exactly the CloudFile shape.
''' </summary>
Public Class DownloadedFile
    Inherits CloudFile

End Class
