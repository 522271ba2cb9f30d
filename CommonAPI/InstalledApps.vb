' Records installed services and keeps a process-wide history of them that can be written to and
' read back from a JSON file. InstalledService holds one install's name, path, payload, settings
' and status; RclInstallerHistory collects these in a shared list that addInstallation appends to.
' Save and Load move that list through JSON text with Newtonsoft.Json.
Imports Newtonsoft.Json
Public Class InstalledService
    Public Property Name As String = ""
    Public Property GUID As String
    Public Property UpdateTime As Date
    Public Property PayloadPath As String
    Public Property Payload As JaltavelPayload
    Public Property Configs As New List(Of PayloadConfig)
    Public Property Globals As JaltavelGlobals
    Public Property Status As JaltavelServiceInstallStatus

    ''' <summary>
    ''' Json.NET builds instances through this constructor, matching parameters to JSON properties
    ''' by name; properties with no matching parameter, such as PayloadPath and UpdateTime, are then
    ''' set from the JSON afterwards.
    ''' </summary>
    <JsonConstructor>
    Public Sub New(name As String, dataPath As String, guid As String, status As JaltavelServiceInstallStatus)
        Me.Name = name
        PayloadPath = dataPath
        Me.Status = status
        UpdateTime = Now
        Me.GUID = guid
    End Sub

    ''' <summary>
    ''' This constructor leaves GUID unset and Configs empty; UpdateTime is the local time of
    ''' construction.
    ''' </summary>
    Public Sub New(payload As JaltavelPayload, globals As JaltavelGlobals, status As JaltavelServiceInstallStatus)
        Name = payload.Name
        PayloadPath = payload.getProjectPath
        Me.Status = status
        UpdateTime = Now
        Me.Payload = payload
        Me.Globals = globals

    End Sub

    Public Function Serialize() As String
        Return JsonConvert.SerializeObject(Me, Formatting.Indented)
    End Function

End Class
''' <summary>
''' Controls only current session
''' </summary>
Public Class RclInstallerHistory

    ''' <summary>
    ''' Shared, so every caller sees one list for the life of the process. Marked so that Save
    ''' writes it and Load puts the saved list in its place.
    ''' </summary>
    <JsonProperty(ObjectCreationHandling:=ObjectCreationHandling.Replace)>
    Public Shared Installations As New List(Of InstalledService)

    Public Shared Sub addInstallation(app As InstalledService)
        Installations.Add(app)
    End Sub

    Public Function Serialize() As String
        Return JsonConvert.SerializeObject(Me, Formatting.Indented)
    End Function

    Public Sub Save(path As String)
        ' Nothing is written, and no error is raised, when the path is empty or its folder does
        ' not exist.
        If Not String.IsNullOrEmpty(path) AndAlso IO.Directory.Exists(IO.Path.GetDirectoryName(path)) Then IO.File.WriteAllText(path, Serialize)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the file is missing, so callers must check the result before using it.
    ''' </summary>
    Public Shared Function Load(path As String) As RclInstallerHistory
        If IO.File.Exists(path) Then
            Return JsonConvert.DeserializeObject(Of RclInstallerHistory)(IO.File.ReadAllText(path))
        Else
            Return Nothing
        End If
    End Function

End Class
