' Records the state and configuration of deployed applications for the local machine in one of two
' backends: a web service reached over HTTP, or a SQL database. CloudServiceManager turns payload
' objects (sites, services, desktop installations, config maps) into CloudService and CloudConfig
' records, stamps each with the computer name, and passes them to its Exporter. The Exporter is a
' nested WebStorage or SQLStorage chosen when the manager is built. The shared Async methods give
' each call its own background thread and its own manager. Results come back through the
' ServiceUpdateComplete and gotData events rather than return values.
Imports System.Threading
Imports CommonAPI.Data
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports Newtonsoft.Json
Imports System.Net.NetworkInformation
Imports System.Net

Namespace Management

    ''' <summary>
    ''' Front end for cloud status reporting. Each public method builds the records, then hands them
    ''' to Exporter, which does the actual storage.
    ''' </summary>
    Public Class CloudServiceManager
        Inherits Manager

        ''' <summary>
        ''' Backend every update is sent to. It is Nothing when the parameterless constructor finds
        ''' no matching setting, and each update method then returns quietly after building its
        ''' record.
        ''' </summary>
        Property Exporter As ICloudServiceManager

        ''' <summary>
        ''' Picks the backend from an explicit value rather than from application state.
        ''' </summary>
        Public Sub New(storageType As String)

            ' The comparison ignores case, so "Web" and "WEB" both select WebStorage; any other
            ' value, including an empty string, falls through to SQLStorage.
            If storageType.ToLower = "web" Then
                Exporter = New CloudServiceManager.WebStorage
            Else
                Exporter = New CloudServiceManager.SQLStorage
            End If

        End Sub

        ''' <summary>
        ''' Picks the backend from GlobalConfiguration.AppState.saveLogTo, ignoring case. Only "SQL"
        ''' and "WEB" set Exporter; any other value leaves it Nothing, so later updates do nothing.
        ''' </summary>
        Public Sub New()

            ' The two checks are independent Ifs, and at most one can match a given value, so
            ' Exporter is assigned at most once.
            If GlobalConfiguration.AppState.saveLogTo.ToUpper = "SQL" Then
                Exporter = New CloudServiceManager.SQLStorage
            End If

            If GlobalConfiguration.AppState.saveLogTo.ToUpper = "WEB" Then
                Exporter = New CloudServiceManager.WebStorage
            End If

        End Sub

        ''' <summary>
        ''' Wraps a single config map entry as a CloudConfig for this machine and sends it through
        ''' Exporter.updateConfig. The optional file and parser default to empty strings, and they
        ''' are copied as given.
        ''' </summary>
        Public Sub updateConfig(client As String, project As String, name As String, cfg As PayloadConfigMap, Optional file As String = "", Optional parser As String = "")
            Dim appCfg As New CloudConfig
            appCfg.Key = cfg.Key
            appCfg.Section = cfg.Section
            appCfg.Value = cfg.Value
            appCfg.computerID = My.Computer.Name
            appCfg.Project = project
            appCfg.Name = name
            appCfg.Parser = parser
            appCfg.File = file
            ' The client name is turned into a client code here, before the Exporter check, so the
            ' lookup runs even when nothing will be sent.
            appCfg.Client = JALTAVELClients.GetClientCode(client)
            ' The record is built first and dropped here when no backend was selected.
            If Exporter Is Nothing Then : Return : End If
            Exporter.updateConfig(appCfg, My.Computer.Name)
        End Sub

        ''' <summary>
        ''' Batch form of updateConfig: every entry in c shares the same client, project, name, file
        ''' and parser. They are all sent in one updateConfigMulti call, so WebStorage makes a
        ''' single HTTP request for the whole list.
        ''' </summary>
        Public Sub updateConfigMulti(client As String, project As String, name As String, c As List(Of PayloadConfigMap), Optional file As String = "", Optional parser As String = "")
            Dim configs As New List(Of CloudConfig)
            ' An empty list still reaches Exporter.updateConfigMulti as an empty batch.
            For Each cfg In c
                Dim appCfg As New CloudConfig
                appCfg.Key = cfg.Key
                appCfg.Section = cfg.Section
                appCfg.Value = cfg.Value
                appCfg.computerID = My.Computer.Name
                appCfg.Project = project
                appCfg.Name = name
                appCfg.Parser = parser
                appCfg.File = file
                appCfg.Client = JALTAVELClients.GetClientCode(client)
                configs.Add(appCfg)
            Next

            If Exporter Is Nothing Then : Return : End If
            Exporter.updateConfigMulti(configs, My.Computer.Name)
        End Sub

        ''' <summary>
        ''' Reports an IIS-style web application. Site and app supply the location, app pool and
        ''' endpoint, and the machine's Ethernet IPv4 address is recorded as Address.
        ''' </summary>
        Public Sub updateWebApplicationStatus(client As String, project As String, version As String, site As JaltavelSite, app As JaltavelWebApp, Status As Integer)
            Dim updateService As New CloudService(project, JALTAVELClients.GetClientCode(client), app.Name, My.Computer.Name)
            updateService.Status = Status
            updateService.Source = app.Source
            updateService.Type = AppTypes.Web
            updateService.Destination = app.PhysicalPath
            updateService.Executable = app.Executable
            ' getIpAddress returns Nothing when no Ethernet adapter has an IPv4 address, and
            ' Address is then left Nothing.
            updateService.Address = Me.getIpAddress(IpType.Ethernet)

            updateService.Site = site.Name
            updateService.AppPool = app.AppPool
            updateService.Version = version
            updateService.Endpoint = app.Path
            ' HTTP wins over HTTPS. For example, HttpPort 0 with HttpsPort 443 gives Port 443 and
            ' "https", while HttpPort 80 with HttpsPort 443 gives Port 80 and "http". If both are
            ' 0, Port and Protocol are not set.
            If site.HttpPort <> 0 Then
                updateService.Port = site.HttpPort
                updateService.Protocol = "http"
            ElseIf site.HttpsPort <> 0 Then
                updateService.Port = site.HttpsPort
                updateService.Protocol = "https"
            End If

            If Exporter Is Nothing Then : Return : End If
            Exporter.updateServiceStatus(updateService, My.Computer.Name)

        End Sub

        ''' <summary>
        ''' Reports a Windows service application with type Windows. The service argument is not
        ''' read; the record comes from app, version and the caller's client and project.
        ''' </summary>
        Public Sub updateApplicationStatus(client As String, project As String, version As String, service As JaltavelService, app As JaltavelServiceApp, Status As Integer)
            Dim updateService As New CloudService(project, JALTAVELClients.GetClientCode(client), app.Name, My.Computer.Name)
            updateService.Status = Status
            updateService.Source = app.Source
            updateService.Type = AppTypes.Windows
            updateService.Destination = app.PhysicalPath
            updateService.Executable = app.Executable
            updateService.Version = version
            ' Service and desktop records take the address of a PPP (VPN) adapter, unlike web
            ' apps, which use Ethernet. On a machine without a PPP adapter that has IPv4, Address
            ' is Nothing.
            updateService.Address = Me.getIpAddress(IpType.VPN)
            If Exporter Is Nothing Then : Return : End If
            Exporter.updateServiceStatus(updateService, My.Computer.Name)
        End Sub

        ''' <summary>
        ''' Same record shape as updateApplicationStatus, for an app that belongs to a desktop
        ''' installation. The installation argument is not read.
        ''' </summary>
        Public Sub updateDesktopApplicationStatus(client As String, project As String, version As String, installation As JaltavelDesktopInstallation, app As JaltavelApp, Status As Integer)
            Dim updateService As New CloudService(project, JALTAVELClients.GetClientCode(client), app.Name, My.Computer.Name)
            updateService.Status = Status
            updateService.Source = app.Source
            updateService.Type = AppTypes.Windows
            updateService.Destination = app.PhysicalPath
            updateService.Executable = app.Executable
            updateService.Version = version

            updateService.Address = Me.getIpAddress(IpType.VPN)
            If Exporter Is Nothing Then : Return : End If
            Exporter.updateServiceStatus(updateService, My.Computer.Name)
        End Sub

        ''' <summary>
        ''' Fire-and-forget wrapper: it returns at once and does the status update on a new thread.
        ''' Client, name and version come from the payload.
        ''' </summary>
        Public Shared Sub updateWebApplicationStatusAsync(payload As JaltavelPayload, site As JaltavelSite, app As JaltavelWebApp, Status As Integer)

            ' An empty saveLogTo means reporting is off, so no thread is started.
            If GlobalConfiguration.AppState.saveLogTo = "" Then : Return : End If
            ' A fresh CloudServiceManager is built inside the thread, so the backend is chosen
            ' from saveLogTo when the thread runs, not when this method was called.
            Dim t As New Thread(Sub()
                                    Dim sM As New CloudServiceManager
                                    sM.updateWebApplicationStatus(payload.Client, payload.Name, payload.Version, site, app, Status)
                                End Sub)
            ' Background threads do not keep the process alive, so an update still running when
            ' the application exits can be cut off.
            t.IsBackground = True
            t.Start()

        End Sub

        ''' <summary>
        ''' Sends one config map entry on a background thread. The file and parser arguments are
        ''' left at their empty defaults.
        ''' </summary>
        Public Shared Sub updateWebApplicationConfigAsync(project As String, client As String, name As String, cfg As PayloadConfigMap)

            If GlobalConfiguration.AppState.saveLogTo = "" Then : Return : End If
            Dim t As New Thread(Sub()
                                    Dim sM As New CloudServiceManager
                                    sM.updateConfig(client, project, name, cfg)
                                End Sub)
            t.IsBackground = True
            t.Start()

        End Sub

        ''' <summary>
        ''' Uploads the configuration of every application in the payload on one background thread.
        ''' It walks services, then sites, then desktop installations, then loose applications. For
        ''' each app it sends the main mappings as one batch and each custom mapping as its own
        ''' batch. Each batch is a separate Exporter call, so with WebStorage the requests go out in
        ''' that order but may finish in any order.
        ''' </summary>
        Public Shared Sub updateWebApplicationConfigAllAsync(pld As JaltavelPayload)

            If GlobalConfiguration.AppState.saveLogTo = "" Then : Return : End If
            Dim t As New Thread(Sub()
                                    Dim sM As New CloudServiceManager
                                    ' All four loops reuse the single manager sM, so they all
                                    ' share one Exporter.
                                    For Each service As JaltavelService In pld.Services
                                        For Each app As JaltavelServiceApp In service.Applications
                                            Dim cfg = app.getConfig
                                            ' Config is loaded from the project path only when the
                                            ' app has none yet. It is then read again, and an app
                                            ' that still has no config after loading is skipped.
                                            If cfg Is Nothing Then : app.loadConfig(GlobalConfiguration.ProjectPath) : End If
                                            cfg = app.getConfig
                                            If cfg IsNot Nothing Then
                                                ' The main mapping set uses the config's own
                                                ' FileName and Installer as the file and parser
                                                ' fields.
                                                sM.updateConfigMulti(pld.Client, pld.Name, app.Name, cfg.Mappings, cfg.FileName, cfg.Installer)
                                                ' Service custom mappings are sent as they are; the
                                                ' Web.config default used for the other three groups
                                                ' is not applied here.
                                                For Each CustomMapping In cfg.CustomMappings
                                                    sM.updateConfigMulti(pld.Client, pld.Name, app.Name, CustomMapping.Mappings, CustomMapping.FileName, CustomMapping.Installer)
                                                Next
                                            End If
                                        Next
                                    Next
                                    ' Web sites: each web application is handled the same way as a
                                    ' service app, plus the file name default below.
                                    For Each site As JaltavelSite In pld.Sites
                                        For Each app As JaltavelWebApp In site.Applications
                                            Dim cfg = app.getConfig
                                            If cfg Is Nothing Then : app.loadConfig(GlobalConfiguration.ProjectPath) : End If
                                            cfg = app.getConfig
                                            If cfg IsNot Nothing Then
                                                sM.updateConfigMulti(pld.Client, pld.Name, app.Name, cfg.Mappings, cfg.FileName, cfg.Installer)
                                                ' Every custom mapping becomes its own batch, tagged
                                                ' with that mapping's file and installer.
                                                For Each CustomMapping In cfg.CustomMappings
                                                    For Each mp In CustomMapping.Mappings
                                                        ' A custom mapping with an installer but no file
                                                        ' name gets "Web.config" as its file. The change is
                                                        ' written onto the mapping object itself, so it
                                                        ' persists after this call. The check sits inside
                                                        ' the loop over mappings, so a custom mapping with
                                                        ' no entries keeps its empty file name.
                                                        If String.IsNullOrEmpty(CustomMapping.FileName) And Not String.IsNullOrEmpty(CustomMapping.Installer) Then
                                                            CustomMapping.FileName = "Web.config"
                                                        End If
                                                    Next
                                                    sM.updateConfigMulti(pld.Client, pld.Name, app.Name, CustomMapping.Mappings, CustomMapping.FileName, CustomMapping.Installer)
                                                Next
                                            End If
                                        Next
                                    Next
                                    ' Desktop installations use the same rules as sites, including
                                    ' the Web.config default for custom mappings.
                                    For Each installation As JaltavelDesktopInstallation In pld.WindowsApps
                                        For Each app As JaltavelApp In installation.Applications
                                            Dim cfg = app.getConfig
                                            If cfg Is Nothing Then : app.loadConfig(GlobalConfiguration.ProjectPath) : End If
                                            cfg = app.getConfig
                                            If cfg IsNot Nothing Then
                                                sM.updateConfigMulti(pld.Client, pld.Name, app.Name, cfg.Mappings, cfg.FileName, cfg.Installer)
                                                For Each CustomMapping In cfg.CustomMappings
                                                    For Each mp In CustomMapping.Mappings
                                                        If String.IsNullOrEmpty(CustomMapping.FileName) And Not String.IsNullOrEmpty(CustomMapping.Installer) Then
                                                            CustomMapping.FileName = "Web.config"
                                                        End If
                                                    Next
                                                    sM.updateConfigMulti(pld.Client, pld.Name, app.Name, CustomMapping.Mappings, CustomMapping.FileName, CustomMapping.Installer)
                                                Next
                                            End If
                                        Next
                                    Next
                                    ' Applications listed directly on the payload, outside any
                                    ' site, service or installation.
                                    For Each app As JaltavelApp In pld.Applications
                                        Dim cfg = app.getConfig
                                        If cfg Is Nothing Then : app.loadConfig(GlobalConfiguration.ProjectPath) : End If
                                        cfg = app.getConfig
                                        If cfg IsNot Nothing Then
                                            sM.updateConfigMulti(pld.Client, pld.Name, app.Name, cfg.Mappings, cfg.FileName, cfg.Installer)
                                            For Each CustomMapping In cfg.CustomMappings
                                                For Each mp In CustomMapping.Mappings
                                                    If String.IsNullOrEmpty(CustomMapping.FileName) And Not String.IsNullOrEmpty(CustomMapping.Installer) Then
                                                        CustomMapping.FileName = "Web.config"
                                                    End If
                                                Next
                                                sM.updateConfigMulti(pld.Client, pld.Name, app.Name, CustomMapping.Mappings, CustomMapping.FileName, CustomMapping.Installer)
                                            Next
                                        End If
                                    Next
                                End Sub)
            ' This thread is a background thread too, so a long upload can be cut short when the
            ' process exits.
            t.IsBackground = True
            t.Start()

        End Sub

        ''' <summary>
        ''' Background-thread wrapper for updateApplicationStatus, gated on saveLogTo like the other
        ''' Async methods.
        ''' </summary>
        Public Shared Sub updateApplicationStatusAsync(payload As JaltavelPayload, service As JaltavelService, app As JaltavelServiceApp, Status As Integer)

            If GlobalConfiguration.AppState.saveLogTo = "" Then : Return : End If
            Dim t As New Thread(Sub()
                                    Dim sM As New CloudServiceManager
                                    sM.updateApplicationStatus(payload.Client, payload.Name, payload.Version, service, app, Status)
                                End Sub)
            t.IsBackground = True
            t.Start()

        End Sub

        ''' <summary>
        ''' Background-thread wrapper for updateDesktopApplicationStatus, gated on saveLogTo like
        ''' the other Async methods.
        ''' </summary>
        Public Shared Sub updateDesktopApplicationStatusAsync(payload As JaltavelPayload, installation As JaltavelDesktopInstallation, app As JaltavelApp, Status As Integer)

            If GlobalConfiguration.AppState.saveLogTo = "" Then : Return : End If
            Dim t As New Thread(Sub()
                                    Dim sM As New CloudServiceManager
                                    sM.updateDesktopApplicationStatus(payload.Client, payload.Name, payload.Version, installation, app, Status)
                                End Sub)
            t.IsBackground = True
            t.Start()

        End Sub

        ''' <summary>
        ''' The named members reuse the NetworkInterfaceType values, so a member compares directly
        ''' with an adapter's type. Default is not tied to an adapter type and instead selects the
        ''' broader search in getIpAddress.
        ''' </summary>
        Enum IpType
            [Default] = 0
            [Ethernet] = System.Net.NetworkInformation.NetworkInterfaceType.Ethernet
            [Wireless] = System.Net.NetworkInformation.NetworkInterfaceType.Wireless80211
            [VPN] = System.Net.NetworkInformation.NetworkInterfaceType.Ppp
        End Enum

        ''' <summary>
        ''' Returns the first IPv4 unicast address found, as text, or Nothing when no adapter
        ''' qualifies. Adapters are visited in the order GetAllNetworkInterfaces returns them, and
        ''' the first adapter of a qualifying type that has an IPv4 address decides the result.
        ''' Adapter names and addresses are also written to the console.
        ''' </summary>
        Private Function getIpAddress(Optional type As IpType = IpType.Default) As String

            ' The adapter list is read fresh on every call, so each status update reflects the
            ' current network state.
            Dim allNetCards As System.Net.NetworkInformation.NetworkInterface() = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            For iteratedCards As Integer = 0 To allNetCards.Length - 1
                Dim currentNetCard As System.Net.NetworkInformation.NetworkInterface = allNetCards(iteratedCards)
                ' With a specific type, only adapters of exactly that type are searched. An
                ' adapter of that type with only IPv6 addresses yields nothing, and the search
                ' moves on to the next adapter.
                If type <> IpType.Default And currentNetCard.NetworkInterfaceType = type Then

                    Console.WriteLine(currentNetCard.Name.ToString())
                    For Each ipInfo As Net.NetworkInformation.UnicastIPAddressInformation In _
                                    currentNetCard.GetIPProperties().UnicastAddresses
                        If ipInfo.Address.AddressFamily = _
                                        Sockets.AddressFamily.InterNetwork Then
                            Console.WriteLine(ipInfo.Address.ToString())
                            Return ipInfo.Address.ToString
                        End If
                    Next

                ElseIf type = IpType.Default Then

                    ' With Default, PPP, wireless and Ethernet adapters all qualify, and none is
                    ' preferred over another. For example, if an Ethernet adapter is listed before
                    ' a PPP adapter and both have IPv4, the Ethernet address is returned.
                    If currentNetCard.NetworkInterfaceType = NetworkInterfaceType.Ppp Or
                       currentNetCard.NetworkInterfaceType = NetworkInterfaceType.Wireless80211 OrElse
                       currentNetCard.NetworkInterfaceType = NetworkInterfaceType.Ethernet Then

                        For Each ipInfo As Net.NetworkInformation.UnicastIPAddressInformation In _
                                    currentNetCard.GetIPProperties().UnicastAddresses
                            If ipInfo.Address.AddressFamily = _
                                        Sockets.AddressFamily.InterNetwork Then
                                Console.WriteLine(ipInfo.Address.ToString())
                                Return ipInfo.Address.ToString
                            End If
                        Next

                    End If

                End If
            Next
            ' Reached when no qualifying adapter has an IPv4 address; callers store the Nothing as
            ' the record's Address.
            Return Nothing

        End Function

        ''' <summary>
        ''' HTTP backend. Each call creates its own HttpClient, with the session token as a cookie,
        ''' and posts to UpdaterGlobals.URL_WEB. Calls return before the request finishes, and the
        ''' outcome is reported later through the events on a thread-pool thread.
        ''' </summary>
        Public Class WebStorage : Implements ICloudServiceManager
            Public Sub New()

            End Sub

            ''' <summary>
            ''' Raised from HTTP continuations, so handlers run on a thread-pool thread, not on the
            ''' caller's thread.
            ''' </summary>
            Public Event ServiceUpdateComplete As ICloudServiceManager.ServiceUpdateCompleteEventHandler Implements ICloudServiceManager.ServiceUpdateComplete
            Public Event gotData As ICloudServiceManager.gotDataEventHandler Implements ICloudServiceManager.gotData

            ''' <summary>
            ''' Asks the server for the services of a project and client; name and computerID are
            ''' sent empty. The return value is always a new empty list. The real result arrives
            ''' later through gotData, once the response body has been read and deserialized.
            ''' </summary>
            Public Function getServices(project As String, clientCode As String, computerID As String) As List(Of CloudService) Implements ICloudServiceManager.getServices

                Dim clientHandler As New System.Net.Http.HttpClientHandler()
                ' The SessionCode cookie is scoped to URL_WEB, so it is sent only with requests to
                ' that host. The token is URL-encoded because cookie values cannot hold some
                ' characters.
                clientHandler.CookieContainer.Add(New Uri(UpdaterGlobals.URL_WEB), New Cookie("SessionCode", System.Web.HttpUtility.UrlEncode(CloudManager.Token)))
                Dim httpClient As New System.Net.Http.HttpClient(clientHandler)
                ' FormDataCollection parses the query string into pairs, and FormUrlEncodedContent
                ' then encodes them as the form body.
                Dim form = New FormDataCollection("project=" + project + "&clientid=" + clientCode + "&name=&computerID=")
                Dim t = httpClient.PostAsync(UpdaterGlobals.URL_WEB & "/api/services/get",
                                             New FormUrlEncodedContent(form)).ContinueWith(Sub(msg As Task(Of HttpResponseMessage))
                                                                                               ' Only a task that finished counts. A faulted or
                                                                                               ' cancelled request ends here without raising any
                                                                                               ' event, so a gotData subscriber gets no reply in
                                                                                               ' that case.
                                                                                               If msg.Status = TaskStatus.RanToCompletion Then
                                                                                                   Dim t2 = msg.Result.Content.ReadAsStringAsync().ContinueWith(Sub(x)

                                                                                                                                                                    Try
                                                                                                                                                                        ' The body is deserialized whatever the HTTP status
                                                                                                                                                                        ' code. If the body is not a JSON list of
                                                                                                                                                                        ' CloudService, the exception is caught and gotData
                                                                                                                                                                        ' is not raised.
                                                                                                                                                                        RaiseEvent gotData(JsonConvert.DeserializeObject(Of List(Of CloudService))(x.Result))
                                                                                                                                                                    Catch ex As Exception

                                                                                                                                                                    End Try


                                                                                                                                                                End Sub)
                                                                                               End If
                                                                                           End Sub)

                ' Returned before the request finishes, so callers must read results from gotData.
                Return New List(Of CloudService)

            End Function

            ''' <summary>
            ''' Posts the service record as JSON to the update endpoint. ServiceUpdateComplete is
            ''' raised on both success and failure, and the failure case carries Nothing instead of
            ''' the service.
            ''' </summary>
            Public Sub updateServiceStatus(Current As CloudService, computerID As String) Implements ICloudServiceManager.updateServiceStatus

                ' Serialize is called on the caller's thread, so its errors surface before any
                ' request is sent.
                Dim json = Current.Serialize()
                Dim clientHandler As New System.Net.Http.HttpClientHandler()
                clientHandler.CookieContainer.Add(New Uri(UpdaterGlobals.URL_WEB), New Cookie("SessionCode", System.Web.HttpUtility.UrlEncode(CloudManager.Token)))
                Dim httpClient As New System.Net.Http.HttpClient(clientHandler)
                ' The task from PostAsync and its continuation are not kept, so the method returns
                ' straight after starting the request.
                httpClient.PostAsync(UpdaterGlobals.URL_WEB & "/api/services/update",
                                            New StringContent(json, System.Text.Encoding.UTF8, "application/json")).ContinueWith(Sub(msg As Task(Of HttpResponseMessage))
                                                                                                                                     ' A success status here means the request was sent and
                                                                                                                                     ' accepted. ServiceUpdateComplete then carries OK
                                                                                                                                     ' and the service that was uploaded.
                                                                                                                                     If msg.Status = TaskStatus.RanToCompletion AndAlso msg.Result.IsSuccessStatusCode Then
                                                                                                                                         Debugger.Log("Successfully uploaded {0} to cloud...", Current.Name & " v" & Current.Version)
                                                                                                                                         Debugger.Log("- Client >> {0}", CStr(Current.Client.Value))
                                                                                                                                         RaiseEvent ServiceUpdateComplete(CloudManager.CloudTransactionStatus.OK, Current)
                                                                                                                                     Else
                                                                                                                                         Dim msgs = msg.Exception
                                                                                                                                         ' A faulted task supplies its inner exception
                                                                                                                                         ' message. A request that completed with an error
                                                                                                                                         ' status has no Exception, so the text falls back to
                                                                                                                                         ' "Server error". For example, a 500 response logs
                                                                                                                                         ' "Server error", while an unreachable host logs the
                                                                                                                                         ' socket error message.
                                                                                                                                         Dim errMsg As String = If(msg.Exception?.InnerException IsNot Nothing,
                                                                                                                                        msg.Exception.InnerException.Message, "Server error")
                                                                                                                                         Debugger.Log("Syncing with server failed. Error: " + errMsg)
                                                                                                                                         RaiseEvent ServiceUpdateComplete(CloudManager.CloudTransactionStatus.Failed, Nothing)
                                                                                                                                     End If
                                                                                                                                 End Sub)

            End Sub

            ''' <summary>
            ''' Posts the whole list as one JSON array. Success is only logged with the count;
            ''' ServiceUpdateComplete is raised only on failure, with Failed and Nothing.
            ''' </summary>
            Public Sub updateConfigMulti(Configs As List(Of CloudConfig), computerID As String) Implements ICloudServiceManager.updateConfigMulti
                Dim json = JsonConvert.SerializeObject(Configs)
                Dim clientHandler As New System.Net.Http.HttpClientHandler()
                clientHandler.CookieContainer.Add(New Uri(UpdaterGlobals.URL_WEB), New Cookie("SessionCode", System.Web.HttpUtility.UrlEncode(CloudManager.Token)))
                Dim httpClient As New System.Net.Http.HttpClient(clientHandler)
                httpClient.PostAsync(UpdaterGlobals.URL_WEB & "/api/config/update/multi",
                                            New StringContent(json, System.Text.Encoding.UTF8, "application/json")).ContinueWith(Sub(msg As Task(Of HttpResponseMessage))
                                                                                                                                     If msg.Status = TaskStatus.RanToCompletion AndAlso msg.Result.IsSuccessStatusCode Then
                                                                                                                                         Debugger.Log("Successfully uploaded {0} config(s) to cloud...", CStr(Configs.Count))

                                                                                                                                     Else
                                                                                                                                         Dim msgs = msg.Exception
                                                                                                                                         Dim errMsg As String = If(msg.Exception?.InnerException IsNot Nothing,
                                                                                                                                        msg.Exception.InnerException.Message, "Server error")
                                                                                                                                         Debugger.Log("Syncing with server failed. Error: " + errMsg)
                                                                                                                                         ' The failure event is shared with service updates,
                                                                                                                                         ' so a handler cannot tell from its arguments
                                                                                                                                         ' whether a config or a service upload failed.
                                                                                                                                         RaiseEvent ServiceUpdateComplete(CloudManager.CloudTransactionStatus.Failed, Nothing)
                                                                                                                                     End If
                                                                                                                                 End Sub)
            End Sub
            ''' <summary>
            ''' Single-record form of updateConfigMulti on the update endpoint. It has the same
            ''' reporting: success is logged only, failure raises ServiceUpdateComplete with Failed.
            ''' </summary>
            Public Sub updateConfig(Current As CloudConfig, computerID As String) Implements ICloudServiceManager.updateConfig

                Dim json = Current.Serialize()
                Dim clientHandler As New System.Net.Http.HttpClientHandler()
                clientHandler.CookieContainer.Add(New Uri(UpdaterGlobals.URL_WEB), New Cookie("SessionCode", System.Web.HttpUtility.UrlEncode(CloudManager.Token)))
                Dim httpClient As New System.Net.Http.HttpClient(clientHandler)
                httpClient.PostAsync(UpdaterGlobals.URL_WEB & "/api/config/update",
                                            New StringContent(json, System.Text.Encoding.UTF8, "application/json")).ContinueWith(Sub(msg As Task(Of HttpResponseMessage))
                                                                                                                                     If msg.Status = TaskStatus.RanToCompletion AndAlso msg.Result.IsSuccessStatusCode Then
                                                                                                                                         Debugger.Log("Successfully uploaded {0} to cloud...", Current.Name & " v" & Current.Version)

                                                                                                                                     Else
                                                                                                                                         Dim msgs = msg.Exception
                                                                                                                                         Dim errMsg As String = If(msg.Exception?.InnerException IsNot Nothing,
                                                                                                                                        msg.Exception.InnerException.Message, "Server error")
                                                                                                                                         Debugger.Log("Syncing with server failed. Error: " + errMsg)
                                                                                                                                         RaiseEvent ServiceUpdateComplete(CloudManager.CloudTransactionStatus.Failed, Nothing)
                                                                                                                                     End If
                                                                                                                                 End Sub)

            End Sub

            ''' <summary>
            ''' Not served over HTTP: this always returns Nothing, so callers must handle a missing
            ''' list when the backend is WebStorage.
            ''' </summary>
            Public Function getConfig(project As String, clientCode As String, name As String, computerID As String) As List(Of CloudConfig) Implements ICloudServiceManager.getConfig

                Return Nothing

            End Function

            ''' <summary>
            ''' Deletes a service record on the server by sending project, client value, name and
            ''' computer ID as a form. Outcome is reported through ServiceUpdateComplete, with the
            ''' deleted service on success.
            ''' </summary>
            Public Sub deleteService(Current As CloudService) Implements ICloudServiceManager.deleteService

                Dim json = Current.Serialize()
                Dim clientHandler As New System.Net.Http.HttpClientHandler()
                clientHandler.CookieContainer.Add(New Uri(UpdaterGlobals.URL_WEB), New Cookie("SessionCode", System.Web.HttpUtility.UrlEncode(CloudManager.Token)))
                Dim httpClient As New System.Net.Http.HttpClient(clientHandler)
                ' The computer ID sent is this machine's name, not Current.computerID, so the
                ' delete targets the local machine's entry.
                Dim form = New FormDataCollection("project=" + Current.Project + "&clientid=" + CStr(Current.Client.Value) + "&name=" + Current.Name + "&computerID=" + My.Computer.Name)
                Dim t = httpClient.PostAsync(UpdaterGlobals.URL_WEB & "/api/services/delete",
                                            New FormUrlEncodedContent(form)).ContinueWith(Sub(msg As Task(Of HttpResponseMessage))
                                                                                              ' Success needs both a finished task and a 2xx
                                                                                              ' status. Anything else takes the failure path,
                                                                                              ' which logs a message and sends Nothing.
                                                                                              If msg.Status = TaskStatus.RanToCompletion AndAlso msg.Result.IsSuccessStatusCode Then
                                                                                                  Debugger.Log("Successfully deleted service info on cloud...")
                                                                                                  RaiseEvent ServiceUpdateComplete(CloudManager.CloudTransactionStatus.OK, Current)
                                                                                              Else
                                                                                                  Dim msgs = msg.Exception
                                                                                                  Dim errMsg As String = If(msg.Exception?.InnerException IsNot Nothing,
                                                                                                    msg.Exception.InnerException.Message, "Server error")
                                                                                                  Debugger.Log("Syncing with server failed. Error: " + errMsg)
                                                                                                  RaiseEvent ServiceUpdateComplete(CloudManager.CloudTransactionStatus.Failed, Nothing)
                                                                                              End If
                                                                                          End Sub)

            End Sub
        End Class

        ''' <summary>
        ''' Database backend. Each call runs synchronously against Database on the caller's thread.
        ''' ServiceUpdateComplete is raised only by updateServiceStatus, and gotData only by
        ''' getServices.
        ''' </summary>
        Public Class SQLStorage : Implements ICloudServiceManager

            ''' <summary>
            ''' Connection owner, set in the constructor from application state or a fixed local
            ''' default.
            ''' </summary>
            Public Property db As Database

            Public Sub New()
                db = New Database("Data Source = localhost\sqlexpress;Initial Catalog = DEV;Integrated Security = True;")


                ' A configured logConnectionString takes priority. When it is null or empty, the
                ' built-in local connection string is used.
                If String.IsNullOrEmpty(GlobalConfiguration.AppState.logConnectionString) Then
                    db = New Database("Data Source = localhost\sqlexpress;Initial Catalog = DEV;Integrated Security = True;")
                Else
                    db = New Database(GlobalConfiguration.AppState.logConnectionString)
                End If


            End Sub

            ''' <summary>
            ''' Raised synchronously from updateServiceStatus, before that method returns.
            ''' </summary>
            Public Event ServiceUpdateComplete As ICloudServiceManager.ServiceUpdateCompleteEventHandler Implements ICloudServiceManager.ServiceUpdateComplete
            Public Event gotData As ICloudServiceManager.gotDataEventHandler Implements ICloudServiceManager.gotData

            ''' <summary>
            ''' Loads all services for the client and project, then fills in each one's
            ''' Configuration. The list is both raised through gotData and returned, so event and
            ''' return-value callers see the same objects.
            ''' </summary>
            Public Function getServices(project As String, clientCode As String, computerID As String) As List(Of CloudService) Implements ICloudServiceManager.getServices
                ' Database.getService takes the client code first, the reverse of this method's
                ' order. The empty name requests services of any name.
                Dim rs = db.getService(clientCode, project, "")
                For Each r In rs
                    ' Configuration lookup uses each row's own client, project, name and computer,
                    ' so services from different machines keep their own configs.
                    r.Configuration = db.getConfig(CStr(r.Client.Value), r.Project, r.Name, r.computerID)
                Next
                ' gotData fires before the method returns, so a handler that edits the list
                ' changes what the caller receives.
                RaiseEvent gotData(rs)
                Return rs
            End Function

            ''' <summary>
            ''' Writes the service row and then reports OK. If db.updateService throws, the
            ''' exception reaches the caller and no event is raised.
            ''' </summary>
            Public Sub updateServiceStatus(Current As CloudService, computerID As String) Implements ICloudServiceManager.updateServiceStatus
                db.updateService(Current)
                ' The event carries the same object that was passed in, matching WebStorage's
                ' success case.
                RaiseEvent ServiceUpdateComplete(CloudManager.CloudTransactionStatus.OK, Current)
            End Sub

            ''' <summary>
            ''' One database call per config, in list order. If a call throws, the remaining configs
            ''' are not written, and no completion event is raised in any case.
            ''' </summary>
            Public Sub updateConfigMulti(Configs As List(Of CloudConfig), computerID As String) Implements ICloudServiceManager.updateConfigMulti
                For Each C In Configs
                    db.updateConfig(C)
                Next
            End Sub

            ''' <summary>
            ''' Writes one config row. It raises no event, unlike WebStorage's failure path.
            ''' </summary>
            Public Sub updateConfig(Current As CloudConfig, computerID As String) Implements ICloudServiceManager.updateConfig
                db.updateConfig(Current)
            End Sub

            ''' <summary>
            ''' Synchronous lookup; the arguments are reordered to client code first for
            ''' Database.getConfig.
            ''' </summary>
            Public Function getConfig(project As String, clientCode As String, name As String, computerID As String) As List(Of CloudConfig) Implements ICloudServiceManager.getConfig
                ' Whatever Database.getConfig returns is passed straight back, including an empty
                ' list.
                Return db.getConfig(clientCode, project, name, computerID)
            End Function

            ''' <summary>
            ''' Deletes by the record's own client value, project, name and computer ID, and raises
            ''' no event.
            ''' </summary>
            Public Sub deleteService(Current As CloudService) Implements ICloudServiceManager.deleteService
                db.deleteService(CStr(Current.Client.Value), Current.Project, Current.Name, Current.computerID)
            End Sub
        End Class


    End Class
End Namespace
