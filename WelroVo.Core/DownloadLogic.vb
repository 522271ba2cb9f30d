Imports CommonAPI
Imports CommonAPI.FileSystem
Imports CommonAPI.Management

''' <summary>
''' Downloads an update from the cloud (UpdaterGlobals.URL_WEB) or takes it from the download
''' cache, extracts it into files\extracted, records it in the download history, and installs
''' the payload it holds into the folder the configuration names for that program.
''' </summary>
Public Class DownloadLogic

    Public Shared Property file As CloudFile
    Public Shared Property files As List(Of CloudFile)
    ''' <summary>The payload of the last update downloaded or taken from the cache.</summary>
    Public Shared Property currentPayload As JaltavelPayload

    Public Event DownloadComplete(status As CloudManager.CloudTransactionStatus, e As CloudFile)
    Public Event DownloadProgress(totalFileSize As Long?, totalBytesDownloaded As Long, progressPercentage As Double?)

    Public ReadOnly Property UpdateType As UpdateInstructions.ApplicationType

    Public Sub New(type As UpdateInstructions.ApplicationType, files As List(Of CloudFile))
        UpdateType = type
        DownloadLogic.files = files
    End Sub

    Private Shared ReadOnly Property BaseDirectory As String
        Get
            Return AppDomain.CurrentDomain.BaseDirectory
        End Get
    End Property

    ''' <summary>Downloads f; DownloadComplete tells when it is extracted, or that it failed.</summary>
    Public Sub Sync(f As CloudFile)
        ' ProjectManager keeps its update state in data\.
        IO.Directory.CreateDirectory(Path.Combine(BaseDirectory, "data"))
        Dim pm As New ProjectManager(f.ClientCode, f.Project)
        AddHandler pm.OnDownloadProgress, Sub(total, done, percent) RaiseEvent DownloadProgress(total, done, percent)
        AddHandler pm.OnComplete, Sub(done)
                                      currentPayload = pm.Current
                                      DownloadHistoryManager.addItem(f.ClientCode, f, CloudManager.CloudTransactionStatus.OK)
                                      DownloadHistoryManager.Save()
                                      RaiseEvent DownloadComplete(CloudManager.CloudTransactionStatus.OK, f)
                                  End Sub
        AddHandler pm.OnError, Sub(err) RaiseEvent DownloadComplete(CloudManager.CloudTransactionStatus.Failed, f)
        pm.Download(f)
    End Sub

    ''' <summary>
    ''' Takes the update from the downloaded package f.FileName; Nothing when that package is not
    ''' there or holds no payload.
    ''' </summary>
    Public Function SyncLocal(f As CloudFile) As JaltavelPayload
        If String.IsNullOrEmpty(f.FileName) OrElse Not IO.File.Exists(f.FileName) Then Return Nothing
        Dim payload = Compression.ExtractAndValidateProject(f.FileName)
        If payload Is Nothing Then Return Nothing
        currentPayload = payload
        RaiseEvent DownloadComplete(CloudManager.CloudTransactionStatus.OK, f)
        Return payload
    End Function

    ''' <summary>Points app at the extracted files and at the folder it is installed to.</summary>
    Private Shared Sub Place(app As JaltavelApp, folder As String)
        If Not Path.IsPathRooted(app.Source) Then app.Source = Path.Combine(BaseDirectory, "files", "extracted", app.Source)
        app.PhysicalPath = folder
    End Sub

    ''' <summary>The audit service as a Windows service in WinServicePath, started when start.</summary>
    Public Shared Sub InstallWindowsService(start As Boolean)
        Dim folder = AppConfiguration.GetInstance().WinServicePath
        For Each srv In currentPayload.Services
            For Each app In srv.Applications
                Place(app, folder)
            Next
        Next
        Call New WindowsManager().InstallService(Path.Combine(BaseDirectory, "files", "extracted"), currentPayload)
        If start Then StartInstalled(currentPayload.Services.SelectMany(Function(s) s.Applications), Function(exe) New ServiceManager(folder, exe, exe).Toggle())
    End Sub

    ''' <summary>
    ''' The control panel's new files beside the running one, each as Name.Update.ext: its next
    ''' start (WelroVo-CP.Update.exe) puts them in place (InstallHelper.PatchFiles).
    ''' </summary>
    Public Shared Sub InstallControlPanel()
        For Each app In currentPayload.Applications
            Place(app, BaseDirectory)
            For Each source In Directory.GetFiles(app.Source, "*", SearchOption.AllDirectories)
                Dim relative = source.Substring(app.Source.TrimEnd("\"c, "/"c).Length + 1)
                Dim target = Path.Combine(BaseDirectory, Path.GetDirectoryName(relative), Path.GetFileNameWithoutExtension(relative) & ".Update" & Path.GetExtension(relative))
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                IO.File.Copy(source, target, True)
            Next
        Next
    End Sub

    ''' <summary>The audit service as a plain program in WinServicePath (no rights to install a service).</summary>
    Public Shared Sub InstallAuditServiceNoAdmin()
        InstallDesktop(AppConfiguration.GetInstance().WinServicePath)
    End Sub

    ''' <summary>The web host in WebServicePath, started when start.</summary>
    Public Shared Sub InstallSelfHostedApp(start As Boolean)
        Dim folder = AppConfiguration.GetInstance().WebServicePath
        InstallDesktop(folder)
        If start Then StartInstalled(currentPayload.Applications, Function(exe) New OwinManager(folder, exe, exe).Toggle())
    End Sub

    Private Shared Sub InstallDesktop(folder As String)
        For Each app In currentPayload.Applications.Concat(currentPayload.WindowsApps.SelectMany(Function(w) w.Applications)).Distinct()
            Place(app, folder)
        Next
        Call New DesktopManager().InstallService(Path.Combine(BaseDirectory, "files", "extracted"), currentPayload)
    End Sub

    Private Shared Sub StartInstalled(apps As IEnumerable(Of JaltavelApp), toggle As Func(Of String, Boolean))
        For Each app In apps.Where(Function(a) Not String.IsNullOrEmpty(a.Executable))
            If Not toggle(app.Executable) Then CommonAPI.Debugger.Log("Installed " & app.Name & " does not start.")
        Next
    End Sub

End Class
