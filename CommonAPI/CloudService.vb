' Describes a deployable service: where it runs, how it is reached, how it is launched and which
' configuration entries belong to it. The read-only Url property returns GetUrl, so the URL is
' rebuilt from the current field values on every read.
Imports Newtonsoft.Json

Public Class CloudService
    Property ID As Integer
    Property Name As String
    Property Source As String
    Property Destination As String
    Property Endpoint As String
    Property Address As String
    Property Site As String
    Property Type As Integer?
    Property Status As Integer?
    Property Version As String
    Property Project As String
    Property Client As Integer?

    Property AppPool As String
    Property AutoStart As Boolean?

    Property Port As Integer?
    Property Protocol As String
    Property computerID As String

    Property Executable As String
    Property CommandLine As String

    'Env
    Property Configuration As New List(Of CloudConfig)

    Property GUID As String

    ReadOnly Property Url As String
        Get
            Return GetUrl()
        End Get
    End Property

    Property Modified As Date
    Public Function GetUrl() As String
        If Not String.IsNullOrEmpty(Protocol) And Port.HasValue And Not String.IsNullOrEmpty(Endpoint) And Not String.IsNullOrEmpty(Address) Then
            Dim Server As String = Address
            If computerID = My.Computer.Name Then
                Server = "localhost"
            End If
            Return Protocol & "://" & Server & ":" & Port & "/" & Endpoint
        End If
        ' Returns an empty string rather than Nothing when any part is missing.
        Return ""
    End Function

    Public Function Serialize() As String
        Return JsonConvert.SerializeObject(Me, Formatting.Indented)
    End Function

    Sub New()

    End Sub
    Sub New(Project As String, Client As String, Name As String, ComputerID As String)
        Me.Project = Project
        ' CInt throws when the client text is not a number.
        Me.Client = CInt(Client)
        Me.Name = Name
        Me.computerID = ComputerID
    End Sub
End Class
