Imports System.Collections.Generic
Imports CommonAPI.FileSystem
Imports System.IO
Imports Newtonsoft.Json

Namespace Management
Public Class ProjectManager
    Inherits Manager
    ''' <summary>
    ''' Settings for the active client and project, persisted to data\lastupdate.json; its
    ''' PreviousUpdate and Version decide which server files count as a match.
    ''' </summary>
    Property CurrentUpdate As New UpdatePayload
    Property Updates As New List(Of UpdatePayload)
    ''' <summary>
    ''' Set by Extract; stays Nothing until a download has been extracted, and Update does nothing
    ''' while it is Nothing.
    ''' </summary>
    Property Current As JaltavelPayload = Nothing
    ''' <summary>
    ''' The file picked by checkComplete or passed to Download; downloadFileComplete extracts this
    ''' file rather than the one the event reports.
    ''' </summary>
    Private Property CurrentCloudFile As CloudFile = Nothing
    Private Property UseNetwork As Boolean = False
    ''' <summary>
    ''' OnError and OnDownloadProgress are bound through Handles clauses below, while the other
    ''' Cloud events are attached in Initialize.
    ''' </summary>
    Dim WithEvents Cloud As New CloudManager


    '
    ' OnProgress This can be used to measure the progress of downloading content from the server
    '
    Public Event OnDownloadProgress(totalFileSize As Long?, totalBytesDownloaded As Long, progressPercentage As Double?)
    Public Event OnExtractProgress(ByVal e As IProgressCounter)
    ''' <summary>
    ''' Raised after every successful check, with Nothing when no file passed the time and version
    ''' tests.
    ''' </summary>
    Public Event OnGotMatch(ByVal file As CloudFile)
    Public Event OnGotUpdate(ByVal files As List(Of CloudFile))
    Public Event OnComplete(ByVal file As CloudFile)
    Public Event OnError(ByVal err As String)
    '
    ' Summary:
    '     ProjectManager A project manager helps in managing your project. Before downloading any files
    '     Projectmanager will let you connect to your cloudmanager to get authorize. From
    '     there you can query the server for a list of files. Once you identify a file it
    '     can be used to start downloading the content. ProjectManager By default assigns
    '     a project something you are working on to the root folder of your application.
    '     Check the Initialize function for more information
    Public Sub New()
        ExportPath = ""
        Initialize(0, "")
        CurrentUpdate.ClientCode = 0
    End Sub

    ''' <summary>
    ''' Project manager region (Allows download from the password protected)
    ''' <example>ProjectManager pm= new ProjectManager(
    ''' </example>
    ''' </summary>
    ''' <param name="Client"></param>
    ''' <param name="Project"></param>
    ''' <param name="DestinationFolder"></param>
    Public Sub New(ByVal Client As String, ByVal Project As String, ByVal DestinationFolder As String)
        ExportPath = ""

        ' Destination is assigned after Initialize because Initialize resets it to an empty string
        ' whenever it creates fresh settings.
        Initialize(Client , Project)
        CurrentUpdate.Destination = DestinationFolder
    End Sub

    ''' <summary>
    ''' Project manager region
    ''' </summary>
    ''' <param name="Client"></param>
    ''' <param name="Project"></param>
    Public Sub New(ByVal Client As String, ByVal Project As String)
        ExportPath = ""
        Initialize(Client, Project)
    End Sub

    '
    ' Summary:
    '     Initialize Initializes project manager to load settings folder for client code. If
    '     you are a software provider you can use Projectmanager to work on updates for
    '     other clients.
    Public Sub Initialize(ByVal client As String, ByVal project As String)
        Dim cd As String = AppDomain.CurrentDomain.BaseDirectory
        ' Each call adds another set of handlers, so calling Initialize again makes every Cloud
        ' event run its handler more than once.
        AddHandler Cloud.checkComplete, New CloudManager.checkCompleteEventHandler(AddressOf checkComplete)
        AddHandler Cloud.downloadFileComplete, New CloudManager.downloadFileCompleteEventHandler(AddressOf downloadFileComplete)
        AddHandler Cloud.downloadGlobalsComplete, New CloudManager.downloadGlobalsCompleteEventHandler(AddressOf downloadGlobalsComplete)
        ' After authorization the check is sent with Nothing as the project, so checkComplete
        ' filters the returned list by project itself.
        AddHandler Cloud.OnAuthorizeComplete, Sub(token As String, status As CloudManager.CloudTransactionStatus)
                                                  Cloud.checkUpdates(CurrentUpdate.ClientCode, Nothing, "")
                                              End Sub
        ' Writing these files requires the data folder under the base directory to exist already.
        If File.Exists(cd & "data\update.json") Then
            Dim strpayload As String = File.ReadAllText(cd & "data\update.json")
            Updates = ProjectManager.Deserialize(strpayload)
        Else
            CurrentUpdate.ClientCode = client
            CurrentUpdate.Destination = ""
            CurrentUpdate.UserName = "updateuser"
            CurrentUpdate.setPasswordSecret("<PASSWORD>")
            CurrentUpdate.Version = "*"
            CurrentUpdate.Project = project
            ' SaveUpdate runs first so that Updates already holds CurrentUpdate when the file is
            ' written on the next line. Its Export writes nothing yet, because update.json does
            ' not exist at this point.
            SaveUpdate()
            File.WriteAllText(cd & "data\update.json", Serialize())
        End If

        ' A stored lastupdate.json replaces CurrentUpdate completely. The arguments are reapplied
        ' below, so the stored client and project never win.
        If File.Exists(cd & "data\lastupdate.json") And Not CurrentUpdate Is Nothing Then
            Dim strpayload As String = File.ReadAllText(cd & "data\lastupdate.json")
            CurrentUpdate = UpdatePayload.Deserialize(strpayload)
        Else
            CurrentUpdate.ClientCode = client
            CurrentUpdate.Destination = ""
            CurrentUpdate.UserName = "updateuser"
            CurrentUpdate.setPasswordSecret("<PASSWORD>")
            CurrentUpdate.Version = "*"
            CurrentUpdate.Project = project
            File.WriteAllText(cd & "data\lastupdate.json", CurrentUpdate.Serialize())
        End If
        If Not CurrentUpdate Is Nothing Then
            CurrentUpdate.Project = project
            CurrentUpdate.ClientCode = client
        End If
    End Sub

    ''' <summary>
    ''' Returns the whole Updates list as indented JSON; Export and Initialize write this text to
    ''' update.json.
    ''' </summary>
    Public Function Serialize()
        Return JsonConvert.SerializeObject(Updates, Newtonsoft.Json.Formatting.Indented)
    End Function

    Public Shared Function Deserialize(ByVal data As String) As List(Of UpdatePayload)
        Try
            ' Any parse failure yields an empty list instead of an exception, so a damaged
            ' update.json starts the list over.
            Return JsonConvert.DeserializeObject(Of List(Of UpdatePayload))(data)
        Catch ex As Exception
            Return New List(Of UpdatePayload)
        End Try
    End Function


    ''' <summary>
    ''' The parameter hides the CurrentCloudFile property, so whichever file the caller passes is
    ''' the one extracted.
    ''' </summary>
    Private Sub Extract(ByVal CurrentCloudFile As CloudFile)
        Dim fl As New FileServices(AppDomain.CurrentDomain.BaseDirectory, CurrentUpdate.Filters, False, False)
        Dim cd As String = AppDomain.CurrentDomain.BaseDirectory
        Dim extractPath As String = cd & "files\extracted\"
        If Not String.IsNullOrEmpty(CurrentUpdate.Destination) Then
            extractPath = CurrentUpdate.Destination
        End If
        Dim pname As String = Path.GetFileName(CurrentCloudFile.FileName)
        ' The archive is read from the download path of the cloud file, taken relative to the base
        ' directory.
        Dim ppath As String = cd & FileSystem.Utilities.GetDownloadPath(CurrentCloudFile)
        ' A destination makes extraction go straight there with CurrentUpdate.Filters, and it also
        ' moves GlobalConfiguration.ProjectPath to the folder of the unpacked project. With no
        ' destination, the project is only extracted and validated.
        If Not String.IsNullOrEmpty(CurrentUpdate.Destination) Then
            Debugger.Log("Using filter: " & CurrentUpdate.Filters)
            Dim zp As New Compression
            Current = zp.ExtractProjectToFolder(ppath, CurrentUpdate.Destination, CurrentUpdate.Filters)
            If Current IsNot Nothing Then GlobalConfiguration.ProjectPath = Path.GetDirectoryName(Current.ProjectPath)
        Else
            Current = Compression.ExtractAndValidateProject(ppath, Nothing, False, False)
        End If
        '
        If Not Current Is Nothing Then
            RaiseEvent OnComplete(CurrentCloudFile)
        Else
            RaiseEvent OnError("Project could not be loaded")
        End If
    End Sub

    Public Sub SaveUpdate()
        Dim found As Boolean = False
        For Each item As UpdatePayload In Updates
            ' Entries are matched on client code plus a case-insensitive project name, so "App"
            ' and "app" update the same entry.
            If (item.ClientCode = CurrentUpdate.ClientCode) And (item.Project.ToLower = CurrentUpdate.Project.ToLower) Then
                ' Only Version and PreviousUpdate are copied. Export then sets
                ' CurrentUpdate.PreviousUpdate to Now, so the list entry keeps the earlier time
                ' while lastupdate.json gets the new one.
                item.Version = CurrentUpdate.Version
                item.PreviousUpdate = CurrentUpdate.PreviousUpdate
                found = True
                Exit For
            End If
        Next
        If Not found Then
            Updates.Add(CurrentUpdate)
        End If
        'Update the manager
        Export()
    End Sub

    Dim _ExportPath As String

    Public Property ExportPath As String
        Get
            Return _ExportPath
        End Get
        Set(value As String)
            _ExportPath = value
        End Set
    End Property

    ''' <summary>
    ''' Writes nothing unless update.json already exists.
    ''' </summary>
    Private Sub Export()
        CurrentUpdate.PreviousUpdate = Now
        Dim cd As String = AppDomain.CurrentDomain.BaseDirectory
        If File.Exists(cd & "data\update.json") Then
            Dim strpayload As String = File.ReadAllText(cd & "data\update.json")
            File.WriteAllText(cd & "data\update.json", Serialize())
            File.WriteAllText(cd & "data\lastupdate.json", CurrentUpdate.Serialize())
        End If
    End Sub

    '


    Sub Update()
        If Current Is Nothing Then
            Return 
        End If
        Dim n As String = Path.GetFileNameWithoutExtension(Current.Name)
        Dim destination As String = CurrentUpdate.Destination
        Dim cd As String = AppDomain.CurrentDomain.BaseDirectory
        Dim fs As New FileServices(cd, "updateFilters.json", True, False)
        ' The three blocks are independent. A project with services, sites and applications copies
        ' each first source into the same destination, one after another.
        If Current.Services.Count > 0 AndAlso Current.Services(0).Applications.Count > 0 Then
            ' Sources are relative to files\extracted\. When UseNetwork is set,
            ' CurrentUpdate.Source replaces this path.
            Dim p As String = "files\extracted\" & Current.Services(0).Applications(0).Source
            If UseNetwork Then
                p = CurrentUpdate.Source
            End If
            p = fs.resolvePath(p, cd)
            fs.copyFolder(p, destination, True, False)
            SaveUpdate()
            Export()
        End If
        If Current.Sites.Count > 0 AndAlso Current.Sites(0).Applications.Count > 0 Then
            Dim p As String = "files\extracted\" & Current.Sites(0).Applications(0).Source
            If UseNetwork Then
                p = CurrentUpdate.Source
            End If
            p = fs.resolvePath(p, cd)
            ' A backup of the current files is taken before they are overwritten. In the
            ' applications block below, a failing backup is ignored and the copy still runs.
            If AppState.settings.CopyBackup Then
                fs.backup(p, Current)
            End If
            fs.copyFolder(p, destination, True, False)
            SaveUpdate()
            Export()
        End If
        If Current.Applications.Count > 0 Then
            If Current.Applications.Count > 0 Then
                Dim p As String = "files\extracted\" & Current.Applications(0).Source
                If UseNetwork Then
                    p = CurrentUpdate.Source
                    End If
                p = fs.resolvePath(p, cd)
                Try
                If AppState.settings.CopyBackup Then
                    fs.backup(p, Current)
                End If
                Catch ex As Exception
                End Try
                fs.copyFolder(p, destination, True, False)
                SaveUpdate()
            End If
            Export()
        End If
    End Sub

    Sub CheckUpdatesNow()
        ' A stored token that still validates skips authorization; otherwise the check starts from
        ' the OnAuthorizeComplete handler set in Initialize.
        If Not CloudManager.Token = "" Then
            If CloudManager.ValidateToken(CloudManager.Token) Then
                Cloud.checkUpdates(CurrentUpdate.ClientCode, CurrentUpdate.Project, "")
                Exit Sub
            End If
        End If
        Cloud.Authorize(CurrentUpdate.UserName, CurrentUpdate.getPassword, CurrentUpdate.ClientCode)
    End Sub

    Private Sub checkComplete(ByVal method As String, ByVal status As CloudManager.CloudTransactionStatus, ByVal e As List(Of CloudFile))
        ' A failed check raises no event here, so OnGotMatch and OnGotUpdate are not raised at
        ' all.
        If status <> CloudManager.CloudTransactionStatus.OK Then
            Exit Sub
        End If
        Dim match As CloudFile = Nothing
        Dim matchTime As Date
        ' A missing CurrentUpdate gets a 2001 start date and the "*" pattern, so any file can pass
        ' the time test.
        If CurrentUpdate Is Nothing Then
            CurrentUpdate = New UpdatePayload
            CurrentUpdate.PreviousUpdate = New Date(2001, 1, 1, 0, 0, 0, 0)
            CurrentUpdate.Version = "*"
        End If
        Dim projectFiles = e.Where(Function(z) z.Project.ToLower = CurrentUpdate.Project.ToLower).OrderBy(Function(i) i.time)
        ' Files are walked newest first. Example: with files at 10:00 and 09:00 and PreviousUpdate
        ' 08:00, the 10:00 file matches and PreviousUpdate becomes the current time (say 11:00).
        ' The 09:00 file then fails the time test, so the newest qualifying file wins.
        For Each item In projectFiles.Reverse().ToList()
            If item.Project.ToLower = CurrentUpdate.Project.ToLower Then
                Dim versionPattern As String = "*"
                If Not String.IsNullOrEmpty(CurrentUpdate.Version) Then
                    versionPattern = CurrentUpdate.Version
                End If
                If (item.time >= CurrentUpdate.PreviousUpdate) And item.Version.[Like](versionPattern) Then
                    ' This time lives only in memory until SaveUpdate or Export writes the
                    ' settings.
                    CurrentUpdate.PreviousUpdate = Now
                    match = item
                    matchTime = item.time
                End If
            End If
        Next
        ' Receives the full unfiltered server list, including files of other projects.
        RaiseEvent OnGotUpdate(e)
        If Not match Is Nothing Then
            CurrentCloudFile = match
            Debugger.Log("Check update completed...")
            RaiseEvent OnGotMatch(match)
        Else
            Debugger.Log("Check update completed...")
            RaiseEvent OnGotMatch(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The file is remembered first, because downloadFileComplete extracts CurrentCloudFile rather
    ''' than the file in its own event.
    ''' </summary>
    Public Sub Download(ByVal e As CloudFile)
        CurrentCloudFile = e
        SyncProject(e)
    End Sub

    Public Sub DownloadGlobals(ByVal e As CloudFile)
        CurrentCloudFile = e
        SyncGlobals(e.ClientCode, e.Project)
    End Sub

    ''' <summary>
    ''' The downloaded globals are not used, and no event is raised when this download finishes.
    ''' </summary>
    Private Sub downloadGlobalsComplete(ByVal status As CloudManager.CloudTransactionStatus, ByVal e As JaltavelGlobals)
    End Sub

    ''' <summary>
    ''' Downloads project configurations stored in rcl.json
    ''' </summary>
    ''' <param name="client"></param>
    ''' <param name="project"></param>
    Private Sub SyncGlobals(ByVal client As String, ByVal project As String)
        Cloud.downloadGlobals(client, project)
    End Sub

    Private Sub SyncProject(ByVal file As CloudFile)
        ' Completion arrives through downloadFileComplete, failures through Cloud_OnError.
        Cloud.SyncProjectEx(file)
    End Sub

    ''' <summary>
    ''' A failed status is dropped here; a download that fails raises OnError through Cloud_OnError.
    ''' </summary>
    Private Sub downloadFileComplete(ByVal status As CloudManager.CloudTransactionStatus, ByVal e As CloudFile)
        If status <> CloudManager.CloudTransactionStatus.OK Then
            Exit Sub
        End If
        Extract(CurrentCloudFile)

    End Sub

    ''' <summary>
    ''' The message and source are logged, and only the message is passed on to listeners of
    ''' OnError.
    ''' </summary>
    Private Sub Cloud_OnError(ByVal err As String, ByVal source As String) Handles Cloud.OnError
        Debugger.LogError("Error: " & err)
        Debugger.LogError("- @" & source)
        RaiseEvent OnError(err)

    End Sub

    Private Sub Cloud_OnDownloadProgress(totalFileSize As Long?, totalBytesDownloaded As Long, progressPercentage As Double?) Handles Cloud.OnDownloadProgress
        RaiseEvent OnDownloadProgress(totalFileSize, totalBytesDownloaded, progressPercentage)
    End Sub
End Class
End Namespace
