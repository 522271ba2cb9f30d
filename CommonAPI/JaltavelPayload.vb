Imports System.Configuration
Imports Microsoft.Web.Administration
Imports Newtonsoft.Json

Public Class JaltavelPayload
    Public Property Name As String = ""

    ''' <summary> Client Identifier Name </summary>
    Public Property Client As String

    ''' <summary> Client Identifier ID </summary>
    Friend Property ClientId As String

    ''' <summary> Shop Identifier ID on External Marketplace <para> - (Shopify) Shop ID </para></summary>
    Public Property StoreId As String
    ''' <summary> Last updated </summary>
    Public Property UpdatedAt As Date
    ''' <summary> Package Source Remote URL </summary>

    Public Property RemoteUrl As String

    ''' <summary> WebSites and WebServices to Install/Restore on Setup </summary>
    Public Property Sites As New List(Of JaltavelSite)

    ''' <summary> Windows Services to Install/Restore on Setup </summary>
    Public Property Services As New List(Of JaltavelService)

    Public Property Applications As New List(Of JaltavelApp)


    Public Property WindowsApps As New List(Of JaltavelDesktopInstallation)

    ''' <summary> Package validation key[url] </summary>
    Public Property Validator As String = ""

    ''' <summary> Package Validation Author </summary>
    Public Property Author As String = ""

    Public Property Version As String = ""

    Public Property ProjectPath As String = ""

    ''' <summary> [Core] Default initialisation configuration <para> Object containing all necessary stuff </para></summary>
    Public Property Configuration As Dictionary(Of String, List(Of PayloadConfig))

    ''' <summary> Configuration Map </summary>
    Private Property ConfigMaps As New Dictionary(Of String, PayloadConfig)

    ''' <summary> A list containing both Websites and Services. </summary>
    <JsonIgnore> Public ReadOnly Property All As List(Of JaltavelHostEntity)
        Get
            Dim u As New List(Of JaltavelHostEntity)
            u.AddRange(Sites.ToList)
            u.AddRange(Services.ToList)
            Return u
        End Get
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns Nothing when the file is missing. ProjectPath is set after parsing, so the file's
    ''' location replaces any ProjectPath stored in the JSON.
    ''' </summary>
    Public Shared Function Load(ByVal path As String) As JaltavelPayload
        If System.IO.File.Exists(path) Then

            Dim json As String = System.IO.File.ReadAllText(path)
            Dim payload As JaltavelPayload = JsonConvert.DeserializeObject(Of JaltavelPayload)(json)

            payload.ProjectPath = path

            Return payload
        Else
            Return Nothing
        End If
    End Function

    Public Sub New(ProjectPath As String)
        Me.ProjectPath = ProjectPath
    End Sub

    Public Function getProjectPath() As String
        Return ProjectPath
    End Function

    Public Function Serialize() As String
        Return JsonConvert.SerializeObject(Me, Formatting.Indented)
    End Function
    ''' <summary>
    ''' Copies only the listed fields. Name, Applications, WindowsApps, Version, ProjectPath and
    ''' Configuration keep their current values.
    ''' </summary>
    Public Sub Deserialize(ByVal e As String)
        Dim pobj As JaltavelPayload = JsonConvert.DeserializeObject(Of JaltavelPayload)(e)
        Client = pobj.Client
        UpdatedAt = pobj.UpdatedAt
        RemoteUrl = pobj.RemoteUrl
        Sites = pobj.Sites
        Services = pobj.Services
        Validator = pobj.Validator
        Author = pobj.Author
        StoreId = pobj.StoreId
    End Sub

    ''' <summary>
    ''' The counter starts at 1 and runs on over all sites (and all services) and also counts apps
    ''' whose config file is missing. So the third app maps to "web_3" even when the second app had
    ''' no config. Config files are read from ProjectPath, or from its folder when it names the file.
    ''' </summary>
    Public Sub loadConfigMaps()
        ConfigMaps.Clear()
        Dim folder = If(System.IO.File.Exists(ProjectPath), System.IO.Path.GetDirectoryName(ProjectPath), ProjectPath)
        Dim i As Integer = 1
        For Each site In Sites
            For Each AppOnSite In site.Applications
                Dim config As PayloadConfig = AppOnSite.loadConfig(folder)
                If config IsNot Nothing Then
                    ConfigMaps.Add("web_" & i, config)
                End If
                i += 1
            Next
        Next
        Dim a As Integer = 1
        For Each service In Services

            For Each AppOnService In service.Applications
                Dim config As PayloadConfig = AppOnService.loadConfig(folder)
                If config IsNot Nothing Then
                    ConfigMaps.Add("win_" & a, config)
                End If
                a += 1
            Next
        Next
    End Sub
    Public Sub getServiceConfigMap(ByVal appName As String)
        If ConfigMaps.ContainsKey(appName) Then

        End If
    End Sub
    Public Sub getSiteConfigMap(ByVal appName As String)
        If ConfigMaps.ContainsKey(appName) Then

        End If
    End Sub

    ''' <summary>
    ''' Changes services only; sites keep their paths. For example, path "C:\svc" and app "Worker"
    ''' give "C:\svc\Worker".
    ''' </summary>
    Public Sub ForcePhysicalPath(ByVal path As String)
        For Each service In Services
            service.PhysicalPath = path
            For Each app In service.Applications
                app.PhysicalPath = path & "\" & app.Name
                Debugger.Log("Updating physical path for app: " & app.Name)
                Debugger.Log("--- " & path)
            Next
        Next
    End Sub

End Class
