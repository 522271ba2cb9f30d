' Defines JSON-serializable models for an updater: AppState persists local settings to a file, the
' version classes describe an application and its files, and UpdatePayload carries a request for
' an update server. Newtonsoft.Json handles both directions and writes indented output. AppState
' loads by deserializing a temporary instance and copying selected fields onto itself, so an
' existing instance keeps its identity. UpdatePayload stores its password as Base64 text and has
' helpers to encode and decode it.
Imports Newtonsoft.Json

Public Class AppState

  Property prevFile As String = ""
  Property clientCode As String = ""

  Property history As List(Of String) = New List(Of String)
  Property serverURL As String
  Property ftpServerUrl As String

  Property ftpServerUser As String
  Property ftpServerPass As String

  ReadOnly Property projectPath As String
    Get
      If String.IsNullOrEmpty(prevFile) Then Return ""
      ' This is the directory of the last opened file, so C:\work\site\main.cfg gives
      ' C:\work\site. It is empty when no file is remembered.
      Return System.IO.Path.GetDirectoryName(prevFile)
    End Get
  End Property

  Property saveLogTo As String = "WEB"

  Property logConnectionString As String = ""
  Property cacheAuthorization As Boolean = False

  Property backupFolder As String = "files\backups\"
  Public Class InstallSettings
    Property CopyFilesToFolder As Boolean = False
    Property CustomSettings As List(Of PayloadConfigMap) = New List(Of PayloadConfigMap)
    Property CopyBackup As Boolean = False
  End Class

  Property settings As InstallSettings

  Public Function serialize() As String
    Return JsonConvert.SerializeObject(Me, Formatting.Indented)
  End Function

  Public Sub deserialize(data As String)
    Dim st = JsonConvert.DeserializeObject(Of AppState)(data)
    If Not st Is Nothing Then
      ' Only these seven fields are copied. ftpServerUser, ftpServerPass, logConnectionString,
      ' cacheAuthorization and backupFolder keep their current values.
      prevFile = st.prevFile
      clientCode = st.clientCode
      history = st.history
      serverURL = st.serverURL
      ftpServerUrl = st.ftpServerUrl
      settings = st.settings
      saveLogTo = st.saveLogTo
    End If
  End Sub

  Public Sub deserializeFromFile(path As String)
    If System.IO.File.Exists(path) Then
      Dim content = System.IO.File.ReadAllText(path)
      If Not String.IsNullOrEmpty(content) Then
        Dim st = JsonConvert.DeserializeObject(Of AppState)(content)
        If Not st Is Nothing Then
          prevFile = st.prevFile
          clientCode = st.clientCode
          history = st.history
          serverURL = st.serverURL
          ftpServerUrl = st.ftpServerUrl
          settings = st.settings
          saveLogTo = st.saveLogTo
        End If
      End If
    Else
      ' A missing file is created from the current in-memory state. An existing but empty file
      ' leaves the state unchanged.
      Me.saveToFile(path)
    End If
  End Sub

  Public Function saveToFile(path As String) As Boolean
    Try
      Dim serialized As String = JsonConvert.SerializeObject(Me, Formatting.Indented)
      IO.File.WriteAllText(path, serialized)
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

End Class
''' <summary>
''' Library application version model
''' </summary>
Public Class JaltavelAppVersion
  Property ClientCode As String
  Property Name As String
  Property UpdatedAt As DateTime
  Property Files As New List(Of JaltavelFileVersion)
End Class

''' <summary>
''' Library application file version model
''' </summary>
Public Class JaltavelFileVersion
  Property FileName As String
  Property LastWriteTime As DateTime
  Property Version As String
  Property Build As String
  Property Company As String
  Property Author As String
End Class

''' <summary>
''' Update payload template
''' </summary>
Public Class UpdatePayload
  ''' <summary>
  ''' Only the parameterless and two-argument constructors keep this default; the full constructor
  ''' replaces it.
  ''' </summary>
  Property Server As String = "https://updates.example/updater/"
  ''' <summary>
  ''' Current Client Code value
  ''' </summary>
  Property ClientCode As String
  ''' <summary>
  ''' Date of last modified file
  ''' </summary>
  Property PreviousUpdate As DateTime
  Property Project As String
  Property Version As String
  Property UserName As String
  ''' <summary>
  ''' Because it is private, _pass is left out of the JSON that Serialize writes.
  ''' </summary>
  Private Property _pass As String = ""
  Property Password As String

  Public Function setCredentials(ByVal username As String, ByVal password As String)
    Me.UserName = username
    ' Base64 is a reversible encoding that getPassword undoes, so "abc" is stored as "YWJj".
    Me.Password = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(password))
    Return Nothing
  End Function

  Public Function getPassword() As String
    If Password Is Nothing Then Return ""
    Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(Password))
  End Function

  Sub setPassword(ByVal password As String)
    ' _pass keeps the plain text while Password holds the encoded form. setPasswordSecret stores
    ' the encoded form in both.
    _pass = password
    Me.Password = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(password))
  End Sub

  Sub setPasswordSecret(ByVal password As String)
    _pass = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(password))
    Me.Password = _pass
  End Sub

  Property Source As String
  Property Destination As String
  Property Filters As String

  Sub New()

  End Sub

  Sub New(Server As String, ClientCode As String, Project As String, TargetVersion As String, UserName As String, Password As String, Source As String, Destination As String, Filters As String)
    Me.ClientCode = ClientCode
    Me.Project = Project
    Me.Version = TargetVersion
    Me.Server = Server
    Me.UserName = UserName
    ' Password is stored exactly as passed, without encoding, so callers must supply the already
    ' encoded form.
    Me.Password = Password
    Me.Destination = Destination
    Me.Source = Source
    Me.Filters = Filters
  End Sub

  Sub New(ClientCode As String, Project As String)
    Me.ClientCode = ClientCode
    Me.Project = Project
  End Sub

  Public Function Serialize()
    Return JsonConvert.SerializeObject(Me, Formatting.Indented)
  End Function

  Public Shared Function Deserialize(ByVal e As String) As UpdatePayload
    Dim model = JsonConvert.DeserializeObject(Of UpdatePayload)(e)
    ' Rebuilding through the full constructor keeps Password in its encoded form and restores
    ' every field. PreviousUpdate is set separately because the constructor does not take it.
    Return New UpdatePayload(model.Server,
                             model.ClientCode,
                             model.Project,
                             model.Version,
                             model.UserName,
                             model.Password,
                             model.Source,
                             model.Destination,
                             model.Filters) With {.PreviousUpdate = model.PreviousUpdate}
  End Function

End Class
