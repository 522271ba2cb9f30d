' Drives IIS through Microsoft.Web.Administration to create, query, start, stop and remove sites,
' application pools and web applications, and to install or uninstall a JaltavelPayload of sites
' and their apps. Most methods open their own ServerManager, read or change it, and commit through
' that same instance, so each one works on a fresh snapshot of the server configuration.
' InstallPackage and UninstallPackage are the entry points that chain the smaller steps (site
' install, file copy, config update, InstallWebApp, RemoveWebApp, DeleteSite), while GetPayload
' and GetWebApps build a payload from what is already installed. Long-running steps report through
' a shared Progress/Total pair that is exposed only through IProgressCounter and its
' ProgressChanged event.
Imports System.Collections.Generic
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Runtime

Imports Microsoft.Web.Administration


Namespace Management
    ''' <summary>
    ''' Inherits Manager. The progress members below implement IProgressCounter privately, so
    ''' callers can read Progress and Total only through the interface.
    ''' </summary>
    Public Class WebManager
        Inherits Manager
        Implements IProgressCounter

        Public Event ProgressChanged(sender As IProgressCounter) Implements IProgressCounter.ProgressChanged
        ''' <summary>
        ''' Every assignment raises ProgressChanged, including the reset to 0 in resetProgress.
        ''' </summary>
        Private Property Progress As Integer Implements IProgressCounter.Progress
            Get
                Return _current
            End Get
            Set(value As Integer)
                _current = value
                RaiseEvent ProgressChanged(Me)
            End Set
        End Property

        Private _current As Integer
        ''' <summary>
        ''' Denominator for Progress. setProgressMax, IncreaseMax and resetProgress are the only
        ''' places it changes.
        ''' </summary>
        Private Property Total As Integer Implements IProgressCounter.Total

        ''' <summary>
        ''' Each member takes the numeric value of the matching ServerState, so GetSiteState can
        ''' return site.State directly as a SiteStates.
        ''' </summary>
        Public Enum SiteStates As Integer
            Started = ServerState.Started
            Stopped = ServerState.Stopped
            Stopping = ServerState.Stopping
            Starting = ServerState.Starting
        End Enum

#Region "Sites related"
        ''' <summary>
        ''' Raised once by InstallPackage, after every site and app in the payload is processed,
        ''' even when a WebApps filter matched nothing.
        ''' </summary>
        Public Event OnInstallComplete(status As JaltavelServiceInstallStatus, payload As JaltavelPayload)


        Public Function getRemoteSites()

        End Function


        ''' <summary>
        ''' Compares names case-insensitively, with a Nothing name treated as empty. There is no
        ''' declared return type, so the Boolean comes back boxed as Object.
        ''' </summary>
        Public Function DoesAppPoolExists(name As String)
            Dim sm As New ServerManager
            For Each appPool As Microsoft.Web.Administration.ApplicationPool In sm.ApplicationPools
                If appPool.Name.ToLower = If(name Is Nothing, "", name.ToLower) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Does nothing when a site of that name already exists. The http binding and the https
        ''' binding are both staged on one ServerManager and persisted by a single commit.
        ''' </summary>
        Public Sub AddSite(name As String, physicalpath As String, httpPort As Integer, httpsPort As Integer)
            Dim wm = New WebManager
            If wm.doesSiteExists(name) = False Then

                Dim serverManager As New Microsoft.Web.Administration.ServerManager


                ' With httpPort 0 or below, Sites.Add is skipped, so the https step below looks up
                ' a site that was not added in this manager.
                If httpPort > 0 Then
                    ' Binding information has the form "*:port:", meaning all addresses and no
                    ' host header. For example, httpPort 8080 gives "*:8080:".
                    serverManager.Sites.Add(name, "http", "*:" & httpPort & ":", physicalpath)
                End If

                ' An Integer in a condition is true for any nonzero value, so a negative httpsPort
                ' also leads to an https binding.
                If httpsPort Then
                    ' The Site passed in comes from this serverManager, and AddSiteBinding commits
                    ' nothing, so the CommitChanges below is what persists the binding.
                    AddSiteBinding(siteToModify:=serverManager.Sites(name), protocol:="https", port:=httpsPort)
                End If

                serverManager.CommitChanges()
                Debugger.Log("Successfully added site " & name)
            End If
        End Sub

        ''' <summary>
        ''' If adding throws, a binding with the same binding information is replaced by the one
        ''' asked for, so a binding that is already there stays on the site. Nothing is committed
        ''' here. The caller must commit through the ServerManager that owns siteToModify.
        ''' </summary>
        Public Function AddSiteBinding(ByRef siteToModify As Site, protocol As String, port As String) As Site
            Dim serverManager As New Microsoft.Web.Administration.ServerManager
            If siteToModify IsNot Nothing Then
                Dim bindingInfo As String
                ' For example, port "443" gives "*:443:", the same form AddSite uses for http.
                bindingInfo = String.Format("*:{0}:", port)
                Dim position As Integer = -1
                Try
                    siteToModify.Bindings.Add(bindingInfo, protocol)
                Catch
                    ' The protocol is not compared, so a matching "*:port:" binding of any
                    ' protocol is the one replaced. If several match, the last one found wins.
                    For Each binding As Binding In siteToModify.Bindings
                        If binding.BindingInformation = bindingInfo Then
                            position = siteToModify.Bindings.IndexOf(binding)
                        End If
                    Next

                    If Not position = -1 Then
                        siteToModify.Bindings.RemoveAt(position)
                        siteToModify.Bindings.Add(bindingInfo, protocol)
                    End If
                End Try
                Return siteToModify
            Else
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' Removes the first site whose name matches case-insensitively and commits. An unknown
        ''' name only resets progress.
        ''' </summary>
        Public Sub DeleteSite(name As String)
            Dim wm = New WebManager
            resetProgress()

            If wm.doesSiteExists(name) Then
                Dim serverManager As New Microsoft.Web.Administration.ServerManager
                ' Worked trace: with 3 sites and a match on the second, Total starts at 300 and
                ' Progress rises 100 for the first site, then 100 for the match. Adding 50 to
                ' Total and 25+25 to Progress ends the run at 250 of 350.
                setProgressMax(100 * serverManager.Sites.Count)

                For Each site As Site In serverManager.Sites
                    IncreaseProgress(50)
                    If site.Name.ToLower = name.ToLower Then
                        ' Exit For right after Remove keeps the loop from continuing over the
                        ' collection it just changed.
                        serverManager.Sites.Remove(site)
                        Debugger.Log("Successfully removed site " & site.Name)
                        IncreaseProgress(50)
                        Exit For
                    End If
                    IncreaseProgress(50)

                Next
                ' The extra 50 covers the commit step, which is reported in two halves of 25.
                IncreaseMax(50)
                IncreaseProgress(25)
                serverManager.CommitChanges()
                IncreaseProgress(25)

            End If
        End Sub

        ''' <summary>
        ''' Adds and commits a new pool, then returns True. The result is boxed because no return
        ''' type is declared.
        ''' </summary>
        Public Function CreateAppPool(name As String, Optional is32Bit As Boolean = True)
            Dim serverManager As New Microsoft.Web.Administration.ServerManager
            Dim applicationPool = serverManager.ApplicationPools.Add(name)
            ' A PeriodicRestart.Memory of 0 means IIS does not recycle the pool on virtual memory
            ' use.
            applicationPool.Recycling.PeriodicRestart.Memory = 0
            applicationPool.Enable32BitAppOnWin64 = is32Bit
            serverManager.CommitChanges()
            Return True
        End Function

        ''' <summary>
        ''' Uses the first case-insensitive name match. An unknown name also yields Starting, so a
        ''' caller cannot tell a missing site from a starting one.
        ''' </summary>
        Public Function GetSiteState(name As String) As SiteStates
            Dim serverManager As New Microsoft.Web.Administration.ServerManager
            For Each site As Site In serverManager.Sites
                If site.Name.ToLower = name.ToLower Then
                    Try
                        Return site.State
                    Catch ex As Exception
                        'Most likely the site is starting
                        Return SiteStates.Starting
                    End Try
                End If
            Next
            'Most likely the site is starting
            Return SiteStates.Starting
        End Function

        ''' <summary>
        ''' Start and Stop act on the running site immediately, so no CommitChanges is needed. The
        ''' result is False when no name matches or when Stop throws.
        ''' </summary>
        Public Function StopSite(name As String) As Boolean
            Dim serverManager As New Microsoft.Web.Administration.ServerManager
            For Each site As Site In serverManager.Sites
                If site.Name.ToLower = name.ToLower Then
                    Try
                        site.Stop()
                        Return True
                    Catch ex As Exception
                        Return False
                    End Try
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Mirrors StopSite: first case-insensitive match, True on success, False when not found or
        ''' when Start throws.
        ''' </summary>
        Public Function StartSite(name As String) As Boolean
            Dim serverManager As New Microsoft.Web.Administration.ServerManager
            For Each site As Site In serverManager.Sites
                If site.Name.ToLower = name.ToLower Then
                    Try
                        site.Start()
                        Return True
                    Catch ex As Exception
                        Return False
                    End Try
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Checks the name case-insensitively. A Nothing name throws NullReferenceException as soon
        ''' as one site is compared.
        ''' </summary>
        Public Function doesSiteExists(name As String)
            Dim serverManager As New Microsoft.Web.Administration.ServerManager
            For Each site As Site In serverManager.Sites
                If site.Name.ToLower = name.ToLower Then
                    Dim log = site.LogFile
                    Return True
                End If

            Next
            Return False
        End Function


        ''' <summary>
        ''' Plain snapshot of an IIS Request, so the results of GetLongRequests can be kept after
        ''' their ServerManager is gone.
        ''' </summary>
        Public Class RequestInfo
            Property Url As String
            Property ClientIPAddr As String
            Property SiteId As String
            Property TimeElapsed As Integer
            Property ProcessId As Integer
        End Class


        ''' <summary>
        ''' Worker-process view used by GetWorkerProcesses. Only the constructor that takes a
        ''' process id attaches to the operating-system process and receives its Exited event.
        ''' </summary>
        Public Class JaltavelWorkerProcess
            Inherits JaltavelWebApp

            Public Property Requests As List(Of RequestInfo)
            Public Property State As WorkerProcessState
            Public Property ProcessID As Integer
            Private WithEvents Process As System.Diagnostics.Process

            Public Sub New(workerProcessId As Integer)
                Requests = New List(Of RequestInfo)
                ' GetProcessById throws ArgumentException when no process has that id, so this
                ' constructor fails for a worker process that has already exited.
                Process = System.Diagnostics.Process.GetProcessById(workerProcessId)
                If Process IsNot Nothing Then
                    ' Without EnableRaisingEvents, Process.Exited is never raised, and
                    ' Process_Exited would not run.
                    Process.EnableRaisingEvents = True
                    ProcessID = workerProcessId
                End If
            End Sub

            ''' <summary>
            ''' Attaches no OS process, so Process stays Nothing and none of the handlers below ever
            ''' fire.
            ''' </summary>
            Public Sub New()
                Requests = New List(Of RequestInfo)
            End Sub

            ''' <summary>
            ''' Any failure, such as an exited process or denied access, gives 0 instead of an
            ''' exception.
            ''' </summary>
            Public Shared Function GetWorkingMemorySet(processId As Integer) As Long
                Try
                    Dim p As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessById(processId)
                    Return p.WorkingSet64
                Catch ex As Exception
                    Return 0
                End Try
            End Function

            ''' <summary>
            ''' Unlike GetWorkingMemorySet, failures propagate to the caller.
            ''' </summary>
            Public Shared Function GetPrivateMemoryUsage(processId As Integer) As Long
                Try
                    Dim p As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessById(processId)
                    Return p.PrivateMemorySize64
                Catch ex As Exception
                    Throw ex
                End Try
            End Function

            Private Sub Process_ErrorDataReceived(sender As Object, e As DataReceivedEventArgs) Handles Process.ErrorDataReceived
                If e IsNot Nothing Then

                End If
            End Sub

            Private Sub Process_OutputDataReceived(sender As Object, e As DataReceivedEventArgs) Handles Process.OutputDataReceived
                If e IsNot Nothing Then

                End If
            End Sub

            ''' <summary>
            ''' Runs after the watched process ends. Exit code and exit time can be read only once
            ''' the process has exited.
            ''' </summary>
            Private Sub Process_Exited(sender As Object, e As EventArgs) Handles Process.Exited
                Debug.WriteLine("Process exited. " & ProcessID)
                Debug.WriteLine("Process Exit code: " & Process.ExitCode)
                Debug.WriteLine("Process StartTime: " & Process.StartTime)
                Debug.WriteLine("Process EndTime: " & Process.ExitTime)
            End Sub
        End Class


        ''' <summary>
        ''' An empty AppPool selects the worker processes of every pool. With WatchProcess set, each
        ''' result attaches to its OS process so that exits are logged.
        ''' </summary>
        Public Function GetWorkerProcesses(AppPool As String, Optional WatchProcess As Boolean = True) As List(Of JaltavelWorkerProcess)
            Dim ServerManager As New Microsoft.Web.Administration.ServerManager
            Dim WorkerProcesses As New List(Of JaltavelWorkerProcess)

            For Each WorkerProcess As WorkerProcess In ServerManager.WorkerProcesses
                ' Or evaluates both sides, so a Nothing AppPool throws on ToLower before the empty
                ' check is reached.
                If WorkerProcess.AppPoolName.ToLower = AppPool.ToLower Or AppPool = "" Then
                    Dim wp As JaltavelWorkerProcess
                    If WatchProcess Then
                        wp = New JaltavelWorkerProcess(WorkerProcess.ProcessId)
                    Else
                        wp = New JaltavelWorkerProcess
                    End If

                    wp.AppPool = WorkerProcess.AppPoolName
                    wp.Executable = CInt(WorkerProcess.State)
                    wp.State = WorkerProcess.State
                    ' Set here in both branches, because the parameterless constructor leaves
                    ' ProcessID at 0.
                    wp.ProcessID = WorkerProcess.ProcessId


                    ' GetLongRequests collects by pool, not by process. If a pool has two worker
                    ' processes, each entry receives the requests of both.
                    wp.Requests = GetLongRequests(wp.AppPool)
                    If wp.Requests IsNot Nothing Then
                        For Each r As RequestInfo In wp.Requests
                            If r IsNot Nothing Then
                                Debugger.Log("-----")
                                Debugger.Log("Long request >> " & r.Url)
                                Debugger.Log("Long request >> " & r.TimeElapsed)
                                Debugger.Log("-----")
                            End If
                        Next
                    End If

                    WorkerProcesses.Add(wp)
                End If

            Next

            Return WorkerProcesses
        End Function

        ''' <summary>
        ''' Returns copies of the in-flight requests of every running worker process in the named
        ''' pool. An unknown pool gives an empty list.
        ''' </summary>
        Public Function GetLongRequests(AppPool As String) As List(Of RequestInfo)
            Dim ServerManager As New Microsoft.Web.Administration.ServerManager
            Dim requests As New List(Of RequestInfo)

            For Each WorkerProcess As WorkerProcess In ServerManager.WorkerProcesses
                If WorkerProcess.AppPoolName.ToLower = AppPool.ToLower Then
                    If WorkerProcess IsNot Nothing Then
                        ' GetRequests is only called on Running processes. Processes that are
                        ' starting or stopping contribute nothing.
                        If WorkerProcess.State = WorkerProcessState.Running Then
                            ' The argument is the elapsed-time filter in milliseconds, so only
                            ' requests that have been running longer than 100 ms are returned.
                            For Each r As Request In WorkerProcess.GetRequests(100)
                                If r IsNot Nothing Then
                                    Dim rx As New RequestInfo
                                    rx.ClientIPAddr = r.ClientIPAddr
                                    rx.SiteId = r.SiteId
                                    rx.Url = r.Url
                                    rx.TimeElapsed = r.TimeElapsed
                                    rx.ProcessId = r.ProcessId
                                    requests.Add(rx)
                                End If
                            Next

                        End If
                    End If
                End If

            Next

            Return requests
        End Function

        ''' <summary>
        ''' Builds a JaltavelSite from the first case-insensitive match, or returns Nothing when no
        ''' site matches.
        ''' </summary>
        Public Function GetSite(name As String) As JaltavelSite
            Dim serverManager As New Microsoft.Web.Administration.ServerManager
            For Each site As Site In serverManager.Sites
                If site.Name.ToLower = name.ToLower Then
                    Dim s As New JaltavelSite
                    ' Applications(0) and VirtualDirectories(0) are taken as the root application
                    ' and its root directory.
                    s.PhysicalPath = site.Applications(0).VirtualDirectories(0).PhysicalPath

                    ' Strips "*:" and every ":" from the first binding. "*:8080:" becomes 8080,
                    ' but a binding with a host header such as "*:80:shop" leaves "80shop", and
                    ' CInt throws.
                    s.HttpPort = CInt(site.Bindings(0).BindingInformation.Replace("*:", "").Replace(":", ""))
                    s.Name = site.Name
                    Return s
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Lists every site except those whose lowercased name contains "mail", using only the root
        ''' path and the "*:" bindings.
        ''' </summary>
        Public Function GetSites() As List(Of JaltavelSite)
            Dim serverManager As New Microsoft.Web.Administration.ServerManager
            Dim sites As New List(Of JaltavelSite)
            For Each site As Site In serverManager.Sites
                If Not site.Name.ToLower.Contains("mail") Then
                    Dim s As New JaltavelSite
                    s.PhysicalPath = site.Applications(0).VirtualDirectories(0).PhysicalPath

                    ' When several "*:" bindings have numeric ports, the last one wins. Bindings
                    ' "*:80:" then "*:443:" give HttpPort 443.
                    For Each item As Binding In site.Bindings
                        If item.BindingInformation.Contains("*:") Then

                            Dim port = item.BindingInformation.Replace("*:", "").Replace(":", "")
                            If IsNumeric(port) Then
                                s.HttpPort = CInt(port)
                            End If
                            ' Name is set only when some binding contains "*:". A site without
                            ' such a binding is still added, but with Name unset.
                            s.Name = site.Name
                        End If
                    Next
                    sites.Add(s)
                End If
            Next
            Return sites
        End Function

        ''' <summary>
        ''' Returns the applications of the site whose name matches site.Name case-insensitively.
        ''' Paths are trimmed of "/", so "/Shop/" becomes "Shop".
        ''' </summary>
        Public Function GetWebApps(site As JaltavelSite, Optional WebApps As String() = Nothing) As List(Of JaltavelWebApp)
            Dim apps As List(Of JaltavelWebApp) = New List(Of JaltavelWebApp)()

            If site IsNot Nothing Then
                Dim serverManager As Microsoft.Web.Administration.ServerManager = New Microsoft.Web.Administration.ServerManager()

                For Each siteObject As Site In serverManager.Sites

                    ' An empty site name matches no site, so the result is an empty list.
                    If String.IsNullOrEmpty(site.Name) Then

                    ElseIf siteObject.Name.ToLower = site.Name.ToLower Then

                        For Each application As Application In siteObject.Applications
                            Dim isMatch = False
                            If WebApps Is Nothing Then
                                ' With no filter, only the root application is left out, because
                                ' its path "/" trims to nothing.
                                isMatch = If(application.Path.Trim(New Char() {"/"c}) = "", False, True)

                            Else
                                ' The trimmed path is lowercased before Contains, so filter
                                ' entries must be lowercase to match.
                                isMatch = WebApps.Contains(application.Path.Trim(New Char() {"/"c}).ToLower)
                            End If

                            If isMatch Then
                                Dim app As New JaltavelWebApp()
                                With app
                                    .AppPool = application.ApplicationPoolName
                                    ' Path and Name both get the trimmed path. DoesWebAppExists
                                    ' and InstallWebApp put the leading "/" back.
                                    .Path = application.Path.Trim(New Char() {"/"c})
                                    .Name = application.Path.Trim(New Char() {"/"c})
                                    .PhysicalPath = application.VirtualDirectories(0).PhysicalPath
                                End With
                                apps.Add(app)
                            End If
                        Next
                    End If
                Next
            End If

            Return apps
        End Function

        ''' <summary>
        ''' Describes an installed site as a payload: the site, its apps (filtered as in GetWebApps)
        ''' and each app's Web.Config read through ConfigManager. An unknown site gives an empty
        ''' payload.
        ''' </summary>
        Public Function GetPayload(SiteName As String, Optional WebApps As String() = Nothing) As JaltavelPayload
            Dim jaltavelPayload As New JaltavelPayload
            If Me.doesSiteExists(SiteName) Then
                Dim site = Me.GetSite(SiteName)
                ' Replaces whatever Applications GetSite left with the filtered list from
                ' GetWebApps.
                site.Applications = GetWebApps(site, WebApps)
                Dim Config As New Dictionary(Of String, List(Of PayloadConfig))

                For Each app In site.Applications
                    'add web.config of each web application
                    If Not Config.ContainsKey(app.Name.ToLower) Then
                        ' Only the first app with a given lowercased name gets its Config file
                        ' name set. Later apps with that name add to the same list.
                        app.Config = app.Name.ToLower & ".config.json"
                        Config.Add(app.Name.ToLower, New List(Of PayloadConfig))
                    End If
                    ' Config is keyed by the lowercased app name, so apps whose names differ only
                    ' by case share one list.
                    Config(app.Name.ToLower).Add(ConfigManager.GetConfig(app.Name, app.PhysicalPath & "\Web.Config", "NLogParser"))
                Next

                jaltavelPayload.Sites.Add(site)
                jaltavelPayload.Configuration = Config


                Dim JaltavelPayLoadJson As String = Newtonsoft.Json.JsonConvert.SerializeObject(jaltavelPayload, Newtonsoft.Json.Formatting.Indented)
                Dim ConfigJson As String = Newtonsoft.Json.JsonConvert.SerializeObject(Config, Newtonsoft.Json.Formatting.Indented)
            End If

            Return jaltavelPayload
        End Function


        ''' <summary>
        ''' This nested class shadows Microsoft.Web.Administration.ApplicationPool inside
        ''' WebManager. That is why pool loops name the library type in full.
        ''' </summary>
        Class ApplicationPool
            ''' <summary>
            ''' Same lookup as WebManager.DoesAppPoolExists, usable without a WebManager instance.
            ''' </summary>
            Public Shared Function DoesAppPoolExists(name As String)
                Dim sm As New ServerManager
                For Each appPool As Microsoft.Web.Administration.ApplicationPool In sm.ApplicationPools
                    If appPool.Name.ToLower = If(name Is Nothing, "", name.ToLower) Then
                        Return True
                    End If
                Next
                Return False
            End Function

            ''' <summary>
            ''' An unknown pool returns an empty JaltavelAppPool, not Nothing.
            ''' </summary>
            Public Shared Function GetAppPool(poolName As String) As JaltavelAppPool
                Dim appPoolData = New JaltavelAppPool
                Dim serverManager As New ServerManager
                For Each appPool As Microsoft.Web.Administration.ApplicationPool In serverManager.ApplicationPools
                    If appPool.Name.ToLower = poolName.ToLower Then
                        ' If several pools match case-insensitively, the fields of the last one
                        ' overwrite the earlier ones.
                        appPoolData.Name = appPool.Name
                        appPoolData.ManagedRuntimeVersion = appPool.ManagedRuntimeVersion
                        appPoolData.ManagedPipelineMode = appPool.ManagedPipelineMode
                        appPoolData.QueueLength = appPool.QueueLength
                        appPoolData.AutoStart = appPool.AutoStart
                        appPoolData.IdleTimeout = appPool.ProcessModel.IdleTimeout
                        appPoolData.Is32Bit = appPool.Enable32BitAppOnWin64
                        appPoolData.MemoryLimit = appPool.Recycling.PeriodicRestart.Memory
                        appPoolData.PrivateMemory = appPool.Recycling.PeriodicRestart.PrivateMemory
                        appPoolData.RequestsLimit = appPool.Recycling.PeriodicRestart.Requests
                        If appPool.Recycling.PeriodicRestart IsNot Nothing Then
                            For Each s In appPool.Recycling.PeriodicRestart.Schedule
                                appPoolData.PeriodicRestartTime.Add(s.Time)
                            Next
                        End If
                        ' Nothing for a TimeSpan is TimeSpan.Zero, so only a nonzero periodic
                        ' restart interval is copied.
                        If appPool.Recycling.PeriodicRestart.Time <> Nothing Then
                            appPoolData.RestartAfterInterval = appPool.Recycling.PeriodicRestart.Time
                        End If

                    End If
                Next
                Return appPoolData
            End Function
            ''' <summary>
            ''' Recycle acts on the running pool, so nothing is committed here.
            ''' </summary>
            Public Shared Sub Recycle(name As String, Optional is32Bit As Boolean = True)
                Dim serverManager As New Microsoft.Web.Administration.ServerManager
                Dim applicationPool = serverManager.ApplicationPools(name)
                If applicationPool IsNot Nothing Then
                    applicationPool.Recycle()
                End If

            End Sub

            ''' <summary>
            ''' Adds a pool with every setting taken from pool, commits, and returns boxed True.
            ''' </summary>
            Public Shared Function Create(pool As JaltavelAppPool)
                Dim serverManager As New Microsoft.Web.Administration.ServerManager
                Dim applicationPool = serverManager.ApplicationPools.Add(pool.Name)
                applicationPool.ManagedRuntimeVersion = pool.ManagedRuntimeVersion
                applicationPool.ManagedPipelineMode = pool.ManagedPipelineMode
                applicationPool.QueueLength = pool.QueueLength
                applicationPool.AutoStart = pool.AutoStart
                applicationPool.ProcessModel.IdleTimeout = pool.IdleTimeout
                applicationPool.Enable32BitAppOnWin64 = pool.Is32Bit
                applicationPool.Recycling.PeriodicRestart.Memory = pool.MemoryLimit
                applicationPool.Recycling.PeriodicRestart.PrivateMemory = pool.PrivateMemory
                applicationPool.Recycling.PeriodicRestart.Requests = pool.RequestsLimit
                If pool.ScheduledRestart IsNot Nothing Then
                    For Each r In pool.ScheduledRestart
                        applicationPool.Recycling.PeriodicRestart.Schedule.Add(r)
                    Next
                End If

                ' A zero RestartAfterInterval (Nothing) leaves the new pool's restart interval at
                ' its default.
                If pool.RestartAfterInterval <> Nothing Then
                    applicationPool.Recycling.PeriodicRestart.Time = pool.RestartAfterInterval
                End If

                serverManager.CommitChanges()

                Return True

            End Function
            ''' <summary>
            ''' Optional Long parameters default to Nothing, which is 0, so unset memory, private
            ''' memory and request limits are written as 0.
            ''' </summary>
            Public Shared Function Create(name As String, Optional is32Bit As Boolean = True, Optional periodicRestartTime As TimeSpan = Nothing, Optional memoryLimit As Long = Nothing,
                                  Optional privateMemoryLimit As Long = Nothing, Optional requestsLimit As Long = Nothing, Optional restartAfterInterval As TimeSpan = Nothing,
                                  Optional scheduledRestart As List(Of TimeSpan) = Nothing)
                Dim serverManager As New Microsoft.Web.Administration.ServerManager
                Dim applicationPool = serverManager.ApplicationPools.Add(name)

                applicationPool.Enable32BitAppOnWin64 = is32Bit

                ' These three limits are always written, even when the caller left them at 0.
                applicationPool.Recycling.PeriodicRestart.Memory = memoryLimit
                applicationPool.Recycling.PeriodicRestart.PrivateMemory = privateMemoryLimit
                applicationPool.Recycling.PeriodicRestart.Requests = requestsLimit
                If scheduledRestart IsNot Nothing Then
                    For Each r In scheduledRestart
                        applicationPool.Recycling.PeriodicRestart.Schedule.Add(r)
                    Next
                End If

                If restartAfterInterval <> Nothing Then
                    applicationPool.Recycling.PeriodicRestart.Time = restartAfterInterval
                End If

                serverManager.CommitChanges()

                Return True

            End Function

            ''' <summary>
            ''' Scheduled restart times not yet in the existing schedule are appended to it, not
            ''' replacing it. An unknown name still commits and returns True.
            ''' </summary>
            Public Shared Function Configure(ap As JaltavelAppPool)
                ' A missing pool or a missing name returns False before any ServerManager is
                ' opened.
                If ap Is Nothing Then
                    Return False
                ElseIf String.IsNullOrEmpty(ap.Name) Then
                    Return False
                End If

                Dim serverManager As New Microsoft.Web.Administration.ServerManager
                For Each applicationPool In serverManager.ApplicationPools
                    If applicationPool.Name.ToLower = ap.Name.ToLower Then
                        applicationPool.ManagedRuntimeVersion = ap.ManagedRuntimeVersion
                        applicationPool.ManagedPipelineMode = ap.ManagedPipelineMode
                        applicationPool.QueueLength = ap.QueueLength
                        applicationPool.AutoStart = ap.AutoStart
                        applicationPool.ProcessModel.IdleTimeout = ap.IdleTimeout
                        applicationPool.Enable32BitAppOnWin64 = ap.Is32Bit
                        applicationPool.Recycling.PeriodicRestart.Memory = ap.MemoryLimit
                        applicationPool.Recycling.PeriodicRestart.PrivateMemory = ap.PrivateMemory
                        applicationPool.Recycling.PeriodicRestart.Requests = ap.RequestsLimit

                        If ap.ScheduledRestart IsNot Nothing Then
                            For Each r In ap.ScheduledRestart
                                ' Skips a time already in the schedule. Asking for 02:00 and 03:00
                                ' when 02:00 is present adds only 03:00.
                                If Not applicationPool.Recycling.PeriodicRestart.Schedule.Any(Function(x) x.Time = r) Then applicationPool.Recycling.PeriodicRestart.Schedule.Add(r)
                            Next
                        End If

                        If ap.RestartAfterInterval <> Nothing Then
                            applicationPool.Recycling.PeriodicRestart.Time = ap.RestartAfterInterval
                        End If
                    End If
                Next

                serverManager.CommitChanges()

                Return True
            End Function


            ''' <summary>
            ''' Same recycling rules as the overload above, but the runtime, pipeline, queue,
            ''' auto-start and idle settings are fixed values, not parameters.
            ''' </summary>
            Public Shared Function Configure(name As String, Optional is32Bit As Boolean = True, Optional periodicRestartTime As TimeSpan = Nothing, Optional memoryLimit As Long = Nothing,
                                  Optional privateMemoryLimit As Long = Nothing, Optional requestsLimit As Long = Nothing, Optional restartAfterInterval As TimeSpan = Nothing,
                                  Optional scheduledRestart As List(Of TimeSpan) = Nothing)
                Dim serverManager As New Microsoft.Web.Administration.ServerManager
                For Each applicationPool In serverManager.ApplicationPools
                    If applicationPool.Name.ToLower = name.ToLower Then
                        ' Fixed values: runtime v4.0, Integrated pipeline, a queue length of
                        ' 10000, auto-start on, and a 1000-minute idle timeout.
                        applicationPool.ManagedRuntimeVersion = "v4.0"
                        applicationPool.ManagedPipelineMode = ManagedPipelineMode.Integrated
                        applicationPool.QueueLength = 10000
                        applicationPool.AutoStart = True
                        applicationPool.ProcessModel.IdleTimeout = TimeSpan.FromMinutes(1000)
                        applicationPool.Enable32BitAppOnWin64 = is32Bit
                        applicationPool.Recycling.PeriodicRestart.Memory = memoryLimit
                        applicationPool.Recycling.PeriodicRestart.PrivateMemory = privateMemoryLimit
                        applicationPool.Recycling.PeriodicRestart.Requests = requestsLimit
                        If scheduledRestart IsNot Nothing Then
                            For Each r In scheduledRestart
                                If Not applicationPool.Recycling.PeriodicRestart.Schedule.Any(Function(x) x.Time = r) Then applicationPool.Recycling.PeriodicRestart.Schedule.Add(r)
                            Next
                        End If

                        If restartAfterInterval <> Nothing Then
                            applicationPool.Recycling.PeriodicRestart.Time = restartAfterInterval
                        End If
                    End If
                Next
                serverManager.CommitChanges()
                Return True
            End Function

            ''' <summary>
            ''' Starts the first pool that matches case-insensitively and returns True, or returns
            ''' False when none matches. The change is at runtime, so nothing is committed.
            ''' </summary>
            Public Shared Function Start(name As String)
                Dim serverManager As New Microsoft.Web.Administration.ServerManager
                For Each applicationPool In serverManager.ApplicationPools
                    If applicationPool.Name.ToLower = name.ToLower Then
                        applicationPool.Start()
                        Return True
                    End If
                Next
                Return False
            End Function
            ''' <summary>
            ''' Brackets are needed because Stop is a Visual Basic keyword. Otherwise this behaves
            ''' like Start.
            ''' </summary>
            Public Shared Function [Stop](name As String)
                Dim serverManager As New Microsoft.Web.Administration.ServerManager
                For Each applicationpool In serverManager.ApplicationPools
                    If applicationpool.Name.ToLower = name.ToLower Then
                        applicationpool.Stop()
                        Return True
                    End If
                Next
                Return False
            End Function
        End Class


        ''' <summary>
        ''' Unlike the other lookups, the site name is compared exactly, while the app path is
        ''' compared case-insensitively.
        ''' </summary>
        Function DoesWebAppExists(site As String, name As String)
            Dim serverManager As New Microsoft.Web.Administration.ServerManager
            For Each siteObject As Site In serverManager.Sites
                If siteObject.Name = site Then
                    For Each application As Application In siteObject.Applications
                        If String.IsNullOrEmpty(name) Then
                            ' An empty name asks whether the site has a root application.
                            If application.Path.ToLower = "/" Then
                                Return True
                            End If

                        Else
                            ' name "shop" matches an application path "/Shop", the untrimmed form
                            ' of what GetWebApps returns.
                            If application.Path.ToLower = "/" & name.ToLower Then
                                Return True
                            End If
                        End If

                    Next
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Makes sure the pool exists, then adds an application element with a root virtual
        ''' directory to the named site in applicationHost config, and commits.
        ''' </summary>
        Sub InstallWebApp(path As String, applicationPool As String, physicalPath As String, siteName As String)
            If DoesAppPoolExists(applicationPool) Then

            Else
                ' CreateAppPool commits on its own ServerManager, so the pool is already saved
                ' before the config below is read.
                CreateAppPool(applicationPool, True)
                If (DoesAppPoolExists(applicationPool)) Then

                End If

            End If


            Dim serverManager As New Microsoft.Web.Administration.ServerManager
            ' Works on the raw applicationHost sites section, not the Sites collection, and builds
            ' the application element attribute by attribute.
            Dim config As Microsoft.Web.Administration.Configuration = serverManager.GetApplicationHostConfiguration()
            Dim sitesSection As ConfigurationSection = config.GetSection("system.applicationHost/sites")
            Dim sitesCollection As ConfigurationElementCollection = sitesSection.GetCollection()
            ' Finds the site case-insensitively by its name attribute. A missing site throws
            ' below, before anything is changed.
            Dim site As ConfigurationElement = FindElement(sitesCollection, "site", "name", siteName)

            If site Is Nothing Then
                Throw New InvalidOperationException("Element not found!")
            Else
                Dim siteCollection As ConfigurationElementCollection = site.GetCollection()
                Dim webApp As ConfigurationElement = siteCollection.CreateElement("application")

                ' path "Shop" becomes "/Shop". The caller passes the trimmed form without a slash.
                webApp("path") = "/" & path
                webApp("applicationPool") = applicationPool

                Dim applicationElementRoot = webApp.GetCollection()
                Dim virtualDir = applicationElementRoot.CreateElement("virtualDirectory")
                ' The virtual directory path "/" is relative to the application, so its root maps
                ' to physicalPath.
                virtualDir("path") = "/"
                virtualDir("physicalPath") = physicalPath
                Debugger.Log("Adding web app " & path)
                Debugger.Log("Installed at " & physicalPath)

                ' Both elements are only staged in the config tree. Nothing reaches IIS until
                ' CommitChanges below.
                applicationElementRoot.Add(virtualDir)
                siteCollection.Add(webApp)
                serverManager.CommitChanges()


            End If
        End Sub

        ''' <summary>
        ''' Installs the payload's sites: each site is added when missing, then each web app (all
        ''' of them, or those named in WebApps, lowercased) gets its files copied from Source to
        ''' PhysicalPath, its config mapped with ConfigManager and, unless configOnly, its pool and
        ''' application created when the site lacks it.
        ''' </summary>
        Public Sub InstallPackage(pld As JaltavelPayload, Optional WebApps As String() = Nothing, Optional copyFiles As Boolean = False, Optional onlyNewFiles As Boolean = False, Optional configOnly As Boolean = False, Optional CleanDestinationFolder As Boolean = True)
            ' A Nothing payload returns before progress is reset, and OnInstallComplete is not
            ' raised.
            If pld Is Nothing Then Return
            Dim cm As New ConfigManager
            resetProgress()
            For Each site In pld.Sites
                ' Each app adds 100 to Total, which is later filled as 40 for the copy, 30 for the
                ' config and 30 for the install. Apps skipped by the WebApps filter still count
                ' toward Total.
                IncreaseMax(100 * site.Applications.Count)
                If Not configOnly Then Helpers.SiteExtensions.Install(site)
                For Each app In site.Applications
                    ' The filter compares lowercased names, so WebApps entries must be lowercase.
                    If WebApps IsNot Nothing AndAlso Not WebApps.Contains(app.Name.ToLower) Then Continue For
                    ' Loads the app's config from the project path only when none is loaded yet.
                    If app.getConfig Is Nothing Then app.loadConfig(GlobalConfiguration.ProjectPath)

                    If copyFiles And Not configOnly Then
                        Dim fs As New FileSystem.FileServices(app.Source, "webFilters.json", False, False)
                        fs.copyFolder(app.Source, app.PhysicalPath, onlyNewFiles, CleanDestinationFolder)
                    End If
                    IncreaseProgress(40)

                    Dim cfg = app.getConfig
                    If cfg IsNot Nothing Then
                        ' With no FileName in the config, the target is Web.config in the app's
                        ' PhysicalPath.
                        Dim cfgFile = app.PhysicalPath & "\" & If(String.IsNullOrEmpty(cfg.FileName), "Web.config", cfg.FileName)
                        cm.updateConfig(cfgFile, cfg, cfgFile)
                    End If
                    IncreaseProgress(30)

                    ' app.Path has no leading slash, which matches both DoesWebAppExists and
                    ' InstallWebApp, as both add "/" themselves.
                    If Not configOnly AndAlso Not DoesWebAppExists(site.Name, app.Path) Then
                        InstallWebApp(app.Path, app.AppPool, app.PhysicalPath, site.Name)
                    End If
                    ' Sends an Installed status for every app that passes the filter, including
                    ' configOnly runs and apps already present.
                    CloudServiceManager.updateWebApplicationStatusAsync(pld, site, app, JaltavelServiceInstallStatus.Installed)
                    IncreaseProgress(30)
                Next
            Next
            RaiseEvent OnInstallComplete(JaltavelServiceInstallStatus.Installed, pld)
        End Sub

        ''' <summary>
        ''' Removes from the site's config every application whose path attribute equals "/" &amp;
        ''' path, then commits. The pool and the files at physicalPath are left in place.
        ''' </summary>
        Sub RemoveWebApp(path As String, applicationPool As String, physicalPath As String, siteName As String)
            resetProgress()
            ' Progress counts down. It is reset to 0, set to 100 against a Total of 100, then
            ' lowered by 25 three times, ending at 25.
            Progress = 100
            IncreaseMax(100)
            Debugger.Log("Trying to remove Web Application from " & physicalPath)
            Dim serverManager As New Microsoft.Web.Administration.ServerManager
            Dim config As Microsoft.Web.Administration.Configuration = serverManager.GetApplicationHostConfiguration()
            Dim sitesSection As ConfigurationSection = config.GetSection("system.applicationHost/sites")
            Dim sitesCollection As ConfigurationElementCollection = sitesSection.GetCollection()
            Dim site As ConfigurationElement = FindElement(sitesCollection, "site", "name", siteName)

            If site Is Nothing Then
                Debugger.Log("Error. Site does not exist " & siteName)

            Else
                IncreaseProgress(-25)

                Dim siteCollection As ConfigurationElementCollection = site.GetCollection()

                Dim siteCollection2 As ConfigurationElementCollection = site.GetCollection()

                Dim removalList As New List(Of ConfigurationElement)

                ' Matches are only collected here, because removing items from siteCollection2
                ' while enumerating it would break the loop.
                For Each item As ConfigurationElement In siteCollection2
                    Dim isMatch As Boolean = True
                    Dim childapps = item.GetCollection

                    If childapps IsNot Nothing Then

                        Dim pathKey = item.GetAttributeValue("path")

                        ' path "Shop" matches an application element whose path is "/Shop".
                        If pathKey = "/" & path Then

                            isMatch = True
                            Diagnostics.Debug.WriteLine(item.GetType().ToString)
                            Debugger.DevLog("Ready to remove app from " & physicalPath)
                            removalList.Add(item)
                        Else
                            'Do nothing
                        End If
                    End If
                Next

                IncreaseProgress(-25)
                For Each r In removalList
                    siteCollection2.Remove(r)
                Next

                ' Commits even when nothing matched, and the result is reported only through the
                ' log lines below.
                serverManager.CommitChanges()
                IncreaseProgress(-25)

                If removalList.Count > 0 Then
                    Debugger.Log("Successfully removed " & removalList.Count & " applications...")
                Else
                    Debugger.Log("Installer cannot uninstall apps from this site.")
                End If
            End If
        End Sub


        ''' <summary>
        ''' keyValues holds name, value pairs. For example, "name", siteName matches the element
        ''' whose name attribute equals siteName ignoring case, and the first full match is
        ''' returned.
        ''' </summary>
        Private Function FindElement(ByVal collection As ConfigurationElementCollection, ByVal elementTagName As String, ByVal ParamArray keyValues() As String) As ConfigurationElement
            For Each element As ConfigurationElement In collection
                If String.Equals(element.ElementTagName, elementTagName, StringComparison.OrdinalIgnoreCase) Then
                    Dim matches As Boolean = True
                    Dim i As Integer

                    ' Steps by 2 through the pairs. An odd count reads past the end at i + 1 and
                    ' throws IndexOutOfRangeException.
                    For i = 0 To keyValues.Length - 1 Step 2
                        Dim o As Object = element.GetAttributeValue(keyValues(i))
                        Dim value As String = Nothing
                        If o IsNot Nothing Then
                            value = o.ToString
                        End If
                        ' A missing attribute gives Nothing, which String.Equals treats as equal
                        ' only to a Nothing expected value.
                        If Not String.Equals(value, keyValues(i + 1), StringComparison.OrdinalIgnoreCase) Then
                            matches = False
                            Exit For
                        End If
                    Next

                    If matches Then
                        Return element
                    End If

                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The Progress setter already raises ProgressChanged, so each call here raises it twice.
        ''' </summary>
        Private Sub IncreaseProgress(c As Integer)
            Progress += c
            RaiseEvent ProgressChanged(Me)
        End Sub
        Private Sub setProgressMax(c As Integer)
            Total = c
        End Sub

        Private Sub IncreaseMax(c As Integer)
            Total += c
        End Sub

        ''' <summary>
        ''' Setting Progress to 0 raises ProgressChanged, so listeners see the reset.
        ''' </summary>
        Private Sub resetProgress()
            Total = 0
            Progress = 0
        End Sub


        ''' <summary>
        ''' Removes every app of each site, then the site itself when RemoveSite is set. There is no
        ''' Nothing check, so a Nothing payload throws.
        ''' </summary>
        Sub UninstallPackage(pld As JaltavelPayload, Optional RemoveSite As Boolean = False)
            For Each site In pld.Sites
                For Each app In site.Applications
                    RemoveWebApp(app.Path, app.AppPool, app.PhysicalPath, site.Name)
                Next
                If RemoveSite Then
                    ' Runs after the apps are removed. DeleteSite resets progress again, so
                    ' Progress then reflects only the site deletion.
                    DeleteSite(site.Name)
                End If
            Next
        End Sub


        ''' <summary>
        ''' Sends one CloudService status record per app in the payload, tagged with this computer's
        ''' name.
        ''' </summary>
        Sub UpdateServiceStatus(pld As JaltavelPayload, Status As Integer)
            If pld Is Nothing Then
                Exit Sub
            End If

            For Each item In pld.Sites
                For Each app In item.Applications

                    'AppPool - Group(Search Function for groups)

                    Dim updateService As New CloudService(pld.Name, JALTAVELClients.GetClientCode(pld.Client), app.Name, My.Computer.Name)
                    updateService.Status = Status
                    updateService.Source = app.Source
                    updateService.Type = AppTypes.Web 'service type (com, windows, web)
                    updateService.Destination = app.PhysicalPath
                    updateService.Executable = app.Executable
                    updateService.Site = item.Name 'contains the binding
                    updateService.Endpoint = app.Path ' format of http://site/WebApp1

                    ' Integer Nothing is 0, so a nonzero HttpPort takes precedence over HttpsPort.
                    ' When both are 0, Port and Protocol stay unset.
                    If item.HttpPort <> Nothing Then
                        updateService.Port = item.HttpPort
                        updateService.Protocol = "http"
                    ElseIf item.HttpsPort <> Nothing Then
                        updateService.Port = item.HttpsPort
                        updateService.Protocol = "https"
                    End If

                    Dim updateManager As New CloudServiceManager
                    ' A new CloudServiceManager and handler are created for each app, so each
                    ' completion event belongs to one update.
                    AddHandler updateManager.Exporter.ServiceUpdateComplete,
                       Sub(ByVal st As CloudManager.CloudTransactionStatus,
                           ByVal pkg As CloudService)
                           If st = CloudManager.CloudTransactionStatus.OK Then
                               'Successfully updated the status.

                           End If
                       End Sub

                    updateManager.Exporter.updateServiceStatus(updateService, My.Computer.Name)

                Next
            Next
        End Sub

        ''' <summary>
        ''' Reads the named section for the given site and path through WebConfigurationManager and
        ''' logs each attribute as name: value. An attribute with a Nothing value throws on
        ''' ToString.
        ''' </summary>
        Function getWebConfig(name As String, path As String, section As String)
            Dim configSection = WebConfigurationManager.GetSection(name, path, section)
            If configSection IsNot Nothing Then
                For Each item As ConfigurationAttribute In configSection.Attributes

                    Debugger.Log(item.Name.ToString & ": " & item.Value.ToString)
                Next

            End If

        End Function

#End Region

    End Class
End Namespace
