Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports CommonAPI.Management
Imports Newtonsoft.Json

''' <summary>
''' GET requests to the update cloud for one of the programs. The request carries the cloud
''' session (the given token, else the one CloudManager signed in with) and, as User-Agent, the
''' program's type and the version of its installed executable.
''' </summary>
Public Class WebHelper

    Public Enum ProjectType
        Owin
        WinService
        DesktopApp
        Updater
    End Enum

    ''' <summary>Failed requests of all helpers; the control panel moves to a backup cloud after five.</summary>
    Public Shared Property FailedRequestCount As Integer = 0

    ''' <summary>The installed executables, whose versions the requests name.</summary>
    Public Shared Property WelroVoOwinSourcePath As String = ""
    Public Shared Property WelroVoControlPanelSourcePath As String = ""
    Public Shared Property FoxHoundSourcePath As String = ""

    Public ReadOnly Property Type As ProjectType
    Private ReadOnly logResponses As Boolean

    Public Sub New(type As ProjectType, logResponses As Boolean)
        Me.Type = type
        Me.logResponses = logResponses
    End Sub

    Private Function InstalledVersion() As String
        Dim exe = If(Type = ProjectType.Owin, WelroVoOwinSourcePath, If(Type = ProjectType.WinService, FoxHoundSourcePath, WelroVoControlPanelSourcePath))
        If String.IsNullOrEmpty(exe) OrElse Not IO.File.Exists(exe) Then Return Nothing
        Return FileVersionInfo.GetVersionInfo(exe).FileVersion
    End Function

    ''' <summary>The body of baseUrl + path; Nothing, counted as failed, when the request fails.</summary>
    Public Function GetString(baseUrl As String, path As String, token As String) As String
        Try
            Dim session = If(String.IsNullOrEmpty(token), CloudManager.Token, token)
            Using handler As New HttpClientHandler(), client As New HttpClient(handler)
                If Not String.IsNullOrEmpty(session) Then handler.CookieContainer.Add(New Uri(baseUrl), New Cookie("SessionCode", WebUtility.UrlEncode(session)))
                client.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue(Type.ToString(), InstalledVersion()))
                Using response = client.GetAsync(baseUrl.TrimEnd("/"c) & path).Result
                    Dim body = response.Content.ReadAsStringAsync().Result
                    If logResponses Then CommonAPI.Debugger.Log(path & " " & CInt(response.StatusCode) & ": " & body)
                    If response.IsSuccessStatusCode Then Return body
                    CommonAPI.Debugger.Log("Cloud request " & path & " failed with " & CInt(response.StatusCode))
                End Using
            End Using
        Catch ex As Exception
            CommonAPI.Debugger.Log("Cloud request " & path & " failed: " & ex.Message)
        End Try
        FailedRequestCount += 1
        Return Nothing
    End Function

    ''' <summary>The JSON body as T; Nothing when the request fails or the body is not a T.</summary>
    Public Function [Get](Of T)(baseUrl As String, path As String, token As String) As T
        Dim body = GetString(baseUrl, path, token)
        If body Is Nothing Then Return Nothing
        Try
            Return JsonConvert.DeserializeObject(Of T)(body)
        Catch ex As JsonException
            CommonAPI.Debugger.Log("Cloud answer to " & path & " is not a " & GetType(T).Name)
            Return Nothing
        End Try
    End Function

End Class

Public Class UpdateInstructions

    Public Enum ApplicationType
        OwinApp
        WinService
        DesktopApp
    End Enum

    Public Property UpdateType As ApplicationType
    Public Property UseCachedFiles As Boolean = False
    Public Property AvailableFiles As List(Of CommonAPI.CloudFile)
    Public Property CurrentCloudFile As CommonAPI.CloudFile

    Public Sub New(type As ApplicationType)
        UpdateType = type
    End Sub

End Class

Public Class LicenseHelper
    ''' <summary>
    ''' The latest validTo of this UID's licences that the update cloud lists
    ''' (/updater/api/welrovo/licence); Nothing, so no licence, when the cloud lists none or cannot
    ''' be asked.
    ''' </summary>
    Public Shared Function GetLicenseExpiryDate() As Date?
        Dim config = AppConfiguration.GetInstance()
        If String.IsNullOrEmpty(config.CloudService) Then Return Nothing
        Dim cloud As New Uri(config.CloudService)
        Dim licences = New WebHelper(WebHelper.ProjectType.DesktopApp, False).Get(Of List(Of Dictionary(Of String, Object)))(
            cloud.Scheme & "://" & cloud.Host & ":" & cloud.Port, "/updater/api/welrovo/licence?uid=" & Uri.EscapeDataString(config.UID) & "&clientId=" & config.ClientId, "")
        If licences Is Nothing Then Return Nothing
        Dim dates = licences.Where(Function(l) l.ContainsKey("validTo") AndAlso TypeOf l("validTo") Is Date).Select(Function(l) CDate(l("validTo"))).ToList()
        If dates.Count = 0 Then Return Nothing
        Return dates.Max()
    End Function
End Class
