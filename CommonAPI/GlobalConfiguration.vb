Imports System.IO
Imports System.Web
Imports Newtonsoft.Json
Imports CommonAPI.JALTAVELClients

Public Class GlobalConfiguration
    Private Shared Property _appState As AppState

    ''' <summary>
    ''' Created on first read. After Nothing is assigned, the next read returns a fresh AppState.
    ''' </summary>
    Public Shared Property AppState As AppState
        Get
            If _appState Is Nothing Then _appState = New AppState()
            Return _appState
        End Get
        Set(value As AppState)
            _appState = value
        End Set
    End Property

    Public Shared Property APP_STATE_FILE = "state.json"
    Public Shared Property ProjectPath As String = "data\LILLYSRB\RclService AM\"
    Public Shared Property ClientCode As ClientCodes = ClientCodes.ALL
    Public Shared Property StateFile As String = "stateDesk.json"
    Public Shared Property EncryptConfig As Boolean = True

    ''' <summary>
    ''' The name is the lowercased app domain name plus the suffix. For example, Updater.exe and
    ''' json give updater.exe.json. It is relative, so it resolves against the current directory.
    ''' </summary>
    Public Shared Sub setStateFileName(e As String)

        Dim configFile As String = AppDomain.CurrentDomain.FriendlyName.ToLower()
        StateFile = configFile + "." + e
        APP_STATE_FILE = StateFile
    End Sub
    Public Shared Function doesStateFileExists()
        If Not File.Exists(APP_STATE_FILE) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The server URLs and client code always come from the globals and replace any loaded values.
    ''' Any exception returns False.
    ''' </summary>
    Public Shared Function saveStateFile()
        Try
            If AppState.settings Is Nothing Then
                AppState.settings = New AppState.InstallSettings()
            End If

            AppState.serverURL = UpdaterGlobals.URL_WEB
            AppState.ftpServerUrl = UpdaterGlobals.URL_FTP
            AppState.clientCode = ClientCode

            Dim json As String = JsonConvert.SerializeObject(AppState, Formatting.Indented)
            System.IO.File.WriteAllText(APP_STATE_FILE, json)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' A missing file is first written with defaults and then read back. That first write is
    ''' outside the Try, so a failure there throws.
    ''' </summary>
    Public Shared Function loadStateFile()

        If Not doesStateFileExists() Then
            AppState.clientCode = ClientCodes.ALL
            AppState.serverURL = UpdaterGlobals.URL_WEB
            Dim json As String = JsonConvert.SerializeObject(AppState, Formatting.Indented)
            System.IO.File.WriteAllText(APP_STATE_FILE, json)
        End If
        If doesStateFileExists() Then
            Try
                Dim json As String = System.IO.File.ReadAllText(APP_STATE_FILE)
                AppState = JsonConvert.DeserializeObject(Of AppState)(json)
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            Debugger.Log("Error creating state.json file. Check folder permissions.")
            Return False
        End If

    End Function

End Class
