Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers

Namespace Management

    ''' <summary>
    ''' Manager class for FTP uploads
    ''' </summary>
    Public Class FTPManager
        Implements IProgressCounter

        Private Shared Property client As New HttpClient
        ''' <summary>
        ''' Raised once per upload with the full FTP URL the file was written to, after every byte
        ''' has been written to the request stream but before the server's final reply is read.
        ''' </summary>
        Public Event uploadComplete(filename As String)
        Public Event ProgressChanged As IProgressCounter.ProgressChangedEventHandler Implements IProgressCounter.ProgressChanged
        ''' <summary>
        ''' Total is the byte count of the file being uploaded and Progress is the number of bytes
        ''' handed to the stream so far; ProgressChanged passes this instance so listeners can read
        ''' both.
        ''' </summary>
        Public Property Total As Integer Implements IProgressCounter.Total
        Public Property Progress As Integer Implements IProgressCounter.Progress

        ''' <summary>
        ''' Application and Project make PackData copy each app's source folder and write data.json
        ''' into the package; Config skips both steps, so only the per-app config files are packed.
        ''' </summary>
        Public Enum UploadType
            Project
            Application
            Config
        End Enum

        ''' <summary>
        ''' These shared credentials are used by every FTP request in this class, across all
        ''' instances.
        ''' </summary>
        Public Shared Property FtpUserName As String = "uploaderExt"
        Public Shared Property FtpPassword As String = "<FTP_PASSWORD>"

        ''' <summary>
        ''' Sends a directory-listing (NLST) request with the shared credentials and prints the
        ''' server's status; the filename argument is replaced at the start and does not affect the
        ''' request, and any exception is swallowed.
        ''' </summary>
        Private Shared Sub Main(filename As String)
            filename = "files\temp.zip"
            Dim request As FtpWebRequest = WebRequest.Create("ftp://192.168.0.108:21")
            request.Method = "NLST"
            request.Credentials = New NetworkCredential(FtpUserName, FtpPassword)

            Dim fileContents As Byte()
            Dim sourceStr As String = "AA"
            fileContents = Text.Encoding.UTF8.GetBytes(sourceStr)
            request.EnableSsl = False
            Try
                Using response As FtpWebResponse = request.GetResponse()
                    Console.WriteLine(String.Format("Upload File Complete, status {0}", response.StatusDescription))
                End Using
            Catch ex As Exception

            End Try

        End Sub

        Public Property _filters As String
        ''' <summary>
        ''' The filter file name falls back to filters.json when the argument is omitted or empty;
        ''' PackData first looks for this name inside the data folder.
        ''' </summary>
        Sub New(Optional Filters As String = "")
            _filters = "filters.json"
            If Not String.IsNullOrEmpty(Filters) Then
                _filters = Filters
            End If
        End Sub

        ''' <summary>
        ''' Encodes the version text as Base64 of its UTF-8 bytes so it can be used as one folder
        ''' name; for example "1.0" becomes "MS4w".
        ''' </summary>
        Private Shared Function BuildFileVersion(version As String)
            Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(version))
        End Function
        ''' <summary>
        ''' Builds "server/client/project/version/uid/platform/file", leaving out each empty
        ''' segment; with client "C", project "P", version "1.0" and target "x\data.zip" the result
        ''' is ftpServerUrl &amp; "/C/P/MS4w/data.zip". With an empty targetName the path ends in
        ''' "/", which is how callers get folder URLs.
        ''' </summary>
        Private Shared Function CombineFtpFolder(filename As String, targetName As String, fileVersion As String, clientCode As String, projectName As String, Optional uid As String = "", Optional platform As String = "")
            Return GlobalConfiguration.AppState.ftpServerUrl & "/" & If(String.IsNullOrEmpty(clientCode), "", clientCode & "/") & If(String.IsNullOrEmpty(projectName), "", projectName & "/") & If(String.IsNullOrEmpty(fileVersion), "", BuildFileVersion(fileVersion) & "/") & If(String.IsNullOrEmpty(uid), "", uid & "/") & If(String.IsNullOrEmpty(platform), "", platform & "/") & System.IO.Path.GetFileName(targetName)
        End Function

        ''' <summary>
        ''' Returns True only when the LIST request succeeds and the reply is not 404; a
        ''' WebException with status 404 or 500 and above returns False, and any other WebException
        ''' falls through to the end, where a Boolean function returns False. Exceptions of other
        ''' types reach the caller.
        ''' </summary>
        Public Function DoesFolderExists(uploadFolder As String) As Boolean
            Dim request As FtpWebRequest = WebRequest.Create(uploadFolder)
            request.Method = "LIST"
            request.Credentials = New NetworkCredential(FtpUserName, FtpPassword)
            request.EnableSsl = True

            Try
                Using response As FtpWebResponse = request.GetResponse()
                    Debug.WriteLine(String.Format("Upload File Complete, status {0}", response.StatusDescription))
                    ' A reply with status 404 skips this Return and also ends with False.
                    If Not response.StatusCode = 404 Then
                        Return True
                    End If
                End Using
            Catch ex As WebException
                ' The server's reply travels inside the exception; it can be Nothing when no FTP
                ' reply was received, in which case only the default False remains.
                Dim response = DirectCast(ex.Response, FtpWebResponse)
                If Not response Is Nothing Then
                    Debugger.Log("Ftp responded with errorCode: " & response.StatusCode)
                    Debugger.Log("- " & response.StatusDescription)
                    If response.StatusCode >= 500 Or response.StatusCode = 404 Then
                        Return False
                    End If
                End If
            End Try

        End Function
        ''' <summary>
        ''' Issues MKD for one folder URL and returns True when the server answers; a WebException
        ''' is swallowed and the function then returns Nothing. Callers ignore the result.
        ''' </summary>
        Public Function CreateFolder(path As String)
            Dim request As FtpWebRequest = WebRequest.Create(path)

            request.Method = "MKD"
            request.Credentials = New NetworkCredential(FtpUserName, FtpPassword)
            request.EnableSsl = False

            Try
                Using response As FtpWebResponse = request.GetResponse()
                    Debug.WriteLine(String.Format("Upload File Complete, status {0}", response.StatusDescription))
                    If Not response.StatusCode = 404 Then
                    End If
                    Return True
                End Using
            Catch ex As WebException

            End Try

        End Function
        ''' <summary>
        ''' Uploads a local file over FTP into the folder tree from CombineFtpFolder, creating
        ''' missing folders first, and returns the final FTP URL. Progress events are raised while
        ''' writing, and the server reply is read after the Try, so an error at that point reaches
        ''' the caller.
        ''' </summary>
        Public Function UploadFile(filename As String, targetName As String, fileVersion As String, clientCode As String, projectName As String, Optional name As String = "", Optional uid As String = "", Optional platform As String = "")
            Dim filenameDef As String = "data.zip"
            ' And binds tighter than Or here, so targetName is used when a name is given, or when
            ' targetName is neither "data.zip" nor empty; otherwise the remote file is called
            ' data.zip.
            If Not String.IsNullOrEmpty(name) Or Not targetName = "data.zip" And Not targetName = "" Then
                filenameDef = targetName
            End If

            Dim finalPath As String = CombineFtpFolder(filenameDef, filenameDef, fileVersion, clientCode, projectName, uid, platform)
            ' Same segments as finalPath but with no file name, so this is the deepest folder the
            ' file will go into.
            Dim checkFolder As String = CombineFtpFolder("", "", fileVersion, clientCode, projectName, uid, platform)

            Debugger.Log("Trying to upload to {0}", finalPath)

            ' FTP MKD creates one level at a time, so the chain below is only walked when the
            ' deepest folder is missing, and it checks each level from the client folder downward
            ' so every parent exists before its child.
            If Not DoesFolderExists(checkFolder) Then
                Dim versionFolder As String = CombineFtpFolder("", "", fileVersion, clientCode, projectName, uid, platform)
                Dim projectFolder As String = CombineFtpFolder("", "", fileVersion, clientCode, projectName, uid, "")
                Dim platformFolder As String = CombineFtpFolder("", "", fileVersion, clientCode, projectName, "", "")
                Dim projectFolderNoVersion As String = CombineFtpFolder("", "", "", clientCode, projectName, "", "")
                Dim clientFolder As String = CombineFtpFolder("", "", "", clientCode, projectName, "", "")
                Dim clientFolderAll As String = CombineFtpFolder("", "", "", clientCode, "", "", "")
                ' By content the levels are: client; client/project (listed twice under two
                ' names); client/project/version; plus uid; plus platform.
                If Not DoesFolderExists(clientFolderAll) Then CreateFolder(clientFolderAll)
                If Not DoesFolderExists(clientFolder) Then CreateFolder(clientFolder)
                If Not DoesFolderExists(projectFolderNoVersion) Then CreateFolder(projectFolderNoVersion)
                If Not DoesFolderExists(platformFolder) Then CreateFolder(platformFolder)
                If Not DoesFolderExists(projectFolder) Then CreateFolder(projectFolder)
                If Not DoesFolderExists(versionFolder) Then CreateFolder(versionFolder)
            End If



            Dim request As FtpWebRequest = WebRequest.Create(finalPath)
            request.Method = "STOR"
            request.Credentials = New NetworkCredential(FtpUserName, FtpPassword)
            Dim Contents As Byte()

            Using SourceStream As New IO.StreamReader(filename)
                Contents = System.Text.Encoding.Default.GetBytes(SourceStream.ReadToEnd)
            End Using
            ' The bytes sent are the raw file contents read here, which replace the text-decoded
            ' bytes read just above.
            Contents = System.IO.File.ReadAllBytes(filename)


            ' ContentLength is set from the full byte count before the stream is opened.
            request.ContentLength = Contents.Length

            request.EnableSsl = False

            Try
                Total = Contents.Length
                Progress = 0
                RaiseEvent ProgressChanged(Me)

                Using newStream As System.IO.Stream = request.GetRequestStream()
                    Dim maxLength = Contents.Length
                    ' The loop runs from offset 0 up to and including the length in steps of 1024;
                    ' for 2500 bytes it writes 1024, 1024 and 452 bytes, reporting Progress 1024,
                    ' 2048 and 2500. When the length is a multiple of 1024 (including 0), the last
                    ' pass writes 0 bytes.
                    For offset = 0 To maxLength Step 1024
                        Dim chunkSize As Integer = Contents.Length - offset
                        If chunkSize > 1024 Then
                            chunkSize = 1024
                        End If
                        ' Progress is raised before each chunk is written, so it already counts
                        ' the bytes about to be sent.
                        Progress = offset + chunkSize
                        RaiseEvent ProgressChanged(Me)
                        newStream.Write(Contents, offset, chunkSize)
                    Next
                End Using
                ' Progress is set to Total again after the stream closes, so listeners always see
                ' a final 100% event when the write succeeds.
                Progress = Total
                RaiseEvent ProgressChanged(Me)
                RaiseEvent uploadComplete(finalPath)
            Catch ex As Exception
            End Try

            ' Reading the response completes the STOR transfer and gets the server's final status.
            Using response As FtpWebResponse = request.GetResponse()
                Console.WriteLine(String.Format("Upload File Complete, status {0}", response.StatusDescription))
            End Using
            Return finalPath
        End Function
        Public Function PackData(uploadtype As UploadType, clientID As String, dataPath As String, file As String, version As String, Optional serverFileName As String = "", Optional AppName As String = "")
            Dim ploader As New PayloadParser
            Dim jsonFile = "\data.json"
            ' Accepts either the folder or the data.json path itself; "C:\proj\data.json" becomes
            ' "C:\proj" before the file name is appended again.
            If dataPath.EndsWith("\data.json") Then
                dataPath = dataPath.Replace("\data.json", "")
            End If
            Dim payload As JaltavelPayload = ploader.Load(dataPath & jsonFile, False, False)

            Dim newVersion = ""
            If Not payload Is Nothing Then
                newVersion = payload.Version
                ' When clientID is a number, the client name is the ClientCodes enum member with
                ' that value, for example an ID of 3 takes the name of the member whose value is
                ' 3.
                If IsNumeric(clientID) Then
                    payload.Client = [Enum].GetName(GetType(JALTAVELClients.ClientCodes), Integer.Parse(clientID))
                    payload.ClientId = clientID
                End If
            Else
                Debugger.Log("ERROR >> Project cannot be uploaded")
                Return False
            End If

            ' files/temp and files/temp/data are relative to the process's current directory, as
            ' are all other files\ paths in this method.
            If Not (IO.Directory.Exists("files/temp")) Then
                IO.Directory.CreateDirectory("files/temp")
            End If

            If Not (IO.Directory.Exists("files/temp/data")) Then
                IO.Directory.CreateDirectory("files/temp/data")
            End If


            Dim fileservices As CommonAPI.FileSystem.FileServices = Nothing
            ' A filter file inside the data folder wins. Otherwise the later checks override the
            ' earlier ones, so a payload with Applications uses desktopFilters.json even if it
            ' also has Sites or Services, and Sites beat Services.
            If System.IO.File.Exists(dataPath & "\" & _filters) Then
                fileservices = New CommonAPI.FileSystem.FileServices(dataPath, dataPath & "\" & _filters, False, False)
            Else
                If payload.Services.Count > 0 Then
                    fileservices = New CommonAPI.FileSystem.FileServices(dataPath, _filters, False, False)
                End If
                If payload.Sites.Count > 0 Then
                    fileservices = New CommonAPI.FileSystem.FileServices(dataPath, "webFilters.json", False, False)
                End If
                If payload.Applications.Count > 0 Then
                    fileservices = New CommonAPI.FileSystem.FileServices(dataPath, "desktopFilters.json", False, False)
                End If
            End If

            ' Clears the output of any earlier pack so the archive holds only this run's files.
            fileservices.deleteAllFilesAndSubfolders("files/temp/")
            For Each s As JaltavelService In payload.Services

                For Each app As JaltavelServiceApp In s.Applications

                    ' When AppName is given, only the app whose name matches it case-insensitively
                    ' is packed; the others keep their original paths in data.json.
                    If Not String.IsNullOrEmpty(AppName) Then
                        If Not app.Name.ToLower = AppName.ToLower Then
                            Continue For
                        End If
                    End If

                    ' CreateDirectory builds any missing parents, so each app folder is available
                    ' whatever the clearing step removed.
                    Dim appFolder As String = "files/temp/data/" & app.Name
                    Dim tempFolder As String = "files/temp/"

                    If Not (IO.Directory.Exists(appFolder)) Then
                        IO.Directory.CreateDirectory(appFolder)
                    End If

                    Dim pathPhysical = fileservices.resolvePath(app.PhysicalPath)
                    Dim pathSource = app.Source
                    ' Service apps always resolve Source against the project path; unlike sites
                    ' and desktop apps they do not fall back to PhysicalPath when Source is empty.
                    Dim pathSourcePhysical = fileservices.resolvePath(pathSource, GlobalConfiguration.ProjectPath)

                    If uploadtype = UploadType.Application Or uploadtype = UploadType.Project Then
                        fileservices.copyFolder(pathSourcePhysical, appFolder, Nothing, True)
                    End If

                    ' Config files are loaded from the data folder, re-serialized and written at
                    ' the top of files\temp under the same relative name.
                    If Not app.Config = "" Then
                        Dim configJson = ploader.loadConfig(dataPath & "\" & app.Config, False).Serialize
                        System.IO.File.WriteAllText(tempFolder & app.Config, configJson)
                    End If

                    ' The paths are rewritten after copying, so the data.json written later points
                    ' at the packaged data\<name> folder instead of the source machine's paths.
                    app.PhysicalPath = "data\" & app.Name
                    app.Source = "data\" & app.Name
                Next
            Next

            For Each s As JaltavelSite In payload.Sites

                For Each app As JaltavelWebApp In s.Applications

                    If Not String.IsNullOrEmpty(AppName) Then
                        If Not app.Name.ToLower = AppName.ToLower Then
                            Continue For
                        End If
                    End If

                    Dim appFolder As String = New IO.DirectoryInfo("files\temp\data\" & app.Name).FullName
                    Dim tempFolder As String = New IO.DirectoryInfo("files\temp\").FullName
                    If Not (IO.Directory.Exists(appFolder)) Then
                        IO.Directory.CreateDirectory(appFolder)
                    End If

                    Dim pathSource = app.Source
                    ' For web apps an empty Source falls back to PhysicalPath as the folder to
                    ' copy.
                    If String.IsNullOrEmpty(pathSource) Then
                        pathSource = app.PhysicalPath
                    End If
                    Dim pathSourcePhysical = fileservices.resolvePath(pathSource, GlobalConfiguration.ProjectPath)

                    If uploadtype = UploadType.Application Or uploadtype = UploadType.Project Then
                        fileservices.copyFolder(pathSourcePhysical, appFolder, Nothing, True)
                    End If

                    If Not app.Config = "" Then
                        Dim configJson = ploader.loadConfig(dataPath & "\" & app.Config, False).Serialize
                        System.IO.File.WriteAllText(tempFolder & app.Config, configJson)
                    End If

                    app.PhysicalPath = "data\" & app.Name
                    app.Source = "data\" & app.Name


                Next
            Next

            For Each app As JaltavelApp In payload.Applications

                If Not String.IsNullOrEmpty(AppName) Then
                    If Not app.Name.ToLower = AppName.ToLower Then
                        Continue For
                    End If
                End If

                ' Desktop apps follow the same steps as web apps, with the absolute temp paths
                ' resolved through DirectoryInfo.
                Dim appFolder As String = New IO.DirectoryInfo("files\temp\data\" & app.Name).FullName
                Dim tempFolder As String = New IO.DirectoryInfo("files\temp\").FullName
                If Not (IO.Directory.Exists(appFolder)) Then
                    IO.Directory.CreateDirectory(appFolder)
                End If

                Dim pathSource = app.Source
                If String.IsNullOrEmpty(pathSource) Then
                    pathSource = app.PhysicalPath
                End If
                Dim pathSourcePhysical = fileservices.resolvePath(pathSource, GlobalConfiguration.ProjectPath)

                If uploadtype = UploadType.Application Or uploadtype = UploadType.Project Then
                    fileservices.copyFolder(pathSourcePhysical, appFolder, Nothing, True)
                End If

                If Not app.Config = "" Then
                    Dim configJson = ploader.loadConfig(dataPath & "\" & app.Config, False).Serialize
                    System.IO.File.WriteAllText(tempFolder & app.Config, configJson)
                End If

                app.PhysicalPath = "data\" & app.Name
                app.Source = "data\" & app.Name
            Next

            ' Serialized after all three loops so the JSON carries the rewritten paths and the
            ' client fields set above.
            Dim jsonStr = payload.Serialize()


            Dim new_filetemp = New IO.DirectoryInfo("files\temp\").FullName
            Dim new_file2 = New IO.DirectoryInfo("files\").FullName

            If uploadtype = UploadType.Application Or uploadtype = UploadType.Project Then
                System.IO.File.WriteAllText(new_filetemp & "data.json", jsonStr)
            End If

            ' An existing archive is removed first; a failed delete is ignored and compression is
            ' still attempted.
            If IO.File.Exists(new_file2 & file) Then
                Try
                    IO.File.Delete(System.IO.Path.GetFullPath(new_file2 & file))
                Catch ex As Exception

                End Try
            End If

            If CommonAPI.FileSystem.Compression.CompressFolder(new_filetemp, new_file2 & file) Then

            End If

            ' The returned payload is the in-memory object with the rewritten paths, not a fresh
            ' load from disk.
            Return payload
        End Function
        Public Function PackAndUpload(uploadtype As UploadType, clientID As String, dataPath As String, file As String, version As String, Optional serverFileName As String = "", Optional AppName As String = "", Optional uid As String = "", Optional platform As String = "")
            Dim new_filetemp = New IO.DirectoryInfo("files\temp\").FullName
            Dim new_file2 = New IO.DirectoryInfo("files\").FullName


            ' PackData returns False on failure, which TryCast turns into Nothing, so this test
            ' covers both outcomes.
            Dim payload As JaltavelPayload = TryCast(PackData(uploadtype, clientID, dataPath, file, version, serverFileName, AppName), JaltavelPayload)
            If Not payload Is Nothing Then
                version = payload.Version
                If IsNumeric(clientID) Then
                    payload.Client = [Enum].GetName(GetType(JALTAVELClients.ClientCodes), Integer.Parse(clientID))
                    payload.ClientId = clientID
                End If
            Else
                Debugger.Log("ERROR >> Project cannot be uploaded")
                Return False
            End If
            ' The upload uses the payload's own version, client and name, not the version and
            ' client arguments passed in.
            If CommonAPI.FileSystem.Compression.CompressFolder(new_filetemp, new_file2 & file) Then
                UploadFileToServer(new_file2 & file, serverFileName, payload.Version, payload.Client, payload.Name, AppName, uid, platform)
            End If
        End Function
        ''' <summary>
        ''' Uploads the file to server.
        ''' </summary>
        ''' <param name="filename">the file path to be uploaded</param>
        ''' <param name="projectName">the project name</param>
        Public Function UploadFileToServer(filename As String, targetName As String, fileVersion As String, clientCode As String, projectName As String, Optional name As String = "", Optional uid As String = "", Optional platform As String = "")
            Try
                Dim clientName As String = ""
                ' A non-numeric clientCode is treated as a client name and turned into its code
                ' first; either way the client name is looked up from the code. The FTP folder
                ' uses the name, while the web API call below uses the code.
                If Not IsNumeric(clientCode) Then
                    clientCode = JALTAVELClients.GetClientCode(clientCode)
                    clientName = JALTAVELClients.GetClientName(clientCode)
                Else
                    clientName = JALTAVELClients.GetClientName(clientCode)
                End If

                ' Any exception from the FTP steps, including the final server reply, is caught
                ' below and only logged, so the caller gets no error and the function returns
                ' Nothing.
                Dim uploadPath As String = UploadFile(filename, targetName, fileVersion, clientName, projectName, name, uid, platform)
                Debugger.Log("Upload complete # " & filename)
                Debugger.Log("Uploading {0}, {1}, {2}, {3}", clientCode, filename, projectName, fileVersion, name)

                Dim serverpath = uploadPath.Replace(UpdaterGlobals.URL_FTP, "")



                ' Registers the uploaded file with the web API; this returns before the HTTP
                ' request finishes.
                AddFileToServerNew(clientCode, uploadPath, projectName, fileVersion, name, uid, platform)

            Catch ex As Exception
                Debugger.Log("Error while uploading to ftp server.")
                Debugger.Log("-" & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' JSON body for the file-registration request; Data holds the path part of the FTP URL,
        ''' and empty Name and uid are sent as null.
        ''' </summary>
        Private Class ServerObj
            Public Property Data As String = ""
            Public Property ProjectName As String = ""
            Public Property ClientCode As String = ""
            Public Property uid As String = ""
            Public Property Version As String = ""
            Public Property platform As String = ""
            Public Property Name As String = ""
        End Class

        ''' <summary>
        ''' Retry counter shared by every AddFileToServerNew call on this instance, so overlapping
        ''' uploads count against the same limit.
        ''' </summary>
        Private fileUploadRepeatMax As Integer = 5
        Private fileUploadRepeat As Integer = 0
        ''' <summary>
        ''' Posts the file record to URL_WEB/api/file/&lt;clientCode&gt; without waiting; the
        ''' continuation retries on a non-OK status until the shared counter reaches the limit.
        ''' </summary>
        Public Sub AddFileToServerNew(clientCode As String, filename As String, project As String, Optional version As String = "", Optional name As String = "", Optional uid As String = "", Optional platform As String = "")
            Dim handler = New HttpClientHandler()
            ' The session token is sent both as a URL-encoded cookie in the handler and as a raw
            ' Cookie header added below.
            handler.CookieContainer.Add(New Uri(UpdaterGlobals.URL_WEB), New Cookie(
    "SessionCode",
    System.Web.HttpUtility.UrlEncode(CloudManager.Token)))
            Dim httpClient As HttpClient = New HttpClient(handler)

            Dim shortname = System.IO.Path.GetFileName(filename)
            Dim shortpath = System.IO.Path.GetDirectoryName(filename)

            ' Only the path of the FTP URL is kept, so for an FTP URI with path
            ' /C/P/MS4w/data.zip, Data is "/C/P/MS4w/data.zip" without scheme or host.
            Dim relativeUriString = (New Uri(filename)).AbsolutePath
            ' Name and uid become Nothing when empty so they serialize as null rather than as
            ' empty strings.
            Dim serverdata = New ServerObj With {
                .Data = relativeUriString,
                .Version = version,
                .ProjectName = project,
                .platform = platform,
                .ClientCode = clientCode,
                .Name = If(String.IsNullOrEmpty(name), Nothing, name),
                .uid = If(String.IsNullOrEmpty(uid), Nothing, uid)
            }
            Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(serverdata)


            httpClient.DefaultRequestHeaders.Add("Cookie", "SessionCode=" & CloudManager.Token)

            Dim content = New StringContent(json, System.Text.Encoding.UTF8, "application/json")

            ' The continuation runs on a thread-pool thread after the POST ends; this method has
            ' already returned by then.
            httpClient.PostAsync(UpdaterGlobals.URL_WEB & "/api/file/" & clientCode,
                     content).ContinueWith(
                Sub(requestTask)
                    Dim response As HttpResponseMessage = requestTask.Result

                    If (Not response.StatusCode = Net.HttpStatusCode.OK) Then
                        Debugger.Log("Failed uploading file to cloud for project " & project & " v" & version)
                        Debugger.Log("Retrying #" & fileUploadRepeat)
                        ' The counter is incremented before the check, so with a limit of 5 there
                        ' are at most five attempts: failures one to four retry, and the fifth
                        ' resets the counter to 0 and stops.
                        fileUploadRepeat += 1
                        If fileUploadRepeat < fileUploadRepeatMax Then
                            AddFileToServerNew(clientCode, filename, project, version, name, uid, platform)
                        Else
                            fileUploadRepeat = 0
                        End If
                        response.Dispose()
                    Else
                        Debugger.Log("Successfully saved file to cloud >> " & project & " v" & version)
                        Debugger.Log("- Client: " & clientCode)
                        Debugger.Log("- URL: " & UpdaterGlobals.URL_WEB & "/api/file/" & clientCode)
                        Dim res As String = requestTask.Result.Content.ReadAsStringAsync().Result
                        If Not res Is Nothing Then
                        End If
                    End If
                End Sub)

        End Sub

        ''' <summary>
        ''' Sends the same request and payload as AddFileToServerNew, but never retries and never
        ''' checks the HTTP status code.
        ''' </summary>
        Public Sub AddFileToServer(clientCode As String, filename As String, project As String, Optional version As String = "", Optional name As String = "", Optional uid As String = "", Optional platform As String = "")
            Dim handler = New HttpClientHandler()
            handler.CookieContainer.Add(New Uri(UpdaterGlobals.URL_WEB), New Cookie(
    "SessionCode",
    System.Web.HttpUtility.UrlEncode(CloudManager.Token)))
            Dim httpClient As HttpClient = New HttpClient(handler)
            Dim shortname = System.IO.Path.GetFileName(filename)
            Dim shortpath = System.IO.Path.GetDirectoryName(filename)

            Dim relativeUriString = (New Uri(filename)).AbsolutePath
            Dim serverdata = New ServerObj With {
                .Data = relativeUriString,
                .Version = version,
                .ProjectName = project,
                .platform = platform,
                .ClientCode = clientCode,
                .Name = If(String.IsNullOrEmpty(name), Nothing, name),
                .uid = If(String.IsNullOrEmpty(uid), Nothing, uid)
            }
            Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(serverdata)


            httpClient.DefaultRequestHeaders.Add("Cookie", "SessionCode=" & CloudManager.Token)

            Dim content = New StringContent(json, System.Text.Encoding.UTF8, "application/json")

            httpClient.PostAsync(UpdaterGlobals.URL_WEB & "/api/file/" & clientCode,
                 content).ContinueWith(
                Sub(requestTask)
                    ' Canceled and faulted tasks are ignored silently; any completed request is
                    ' logged as a success whatever status the server returned.
                    If requestTask.IsCanceled Then
                    ElseIf requestTask.IsFaulted Then
                    ElseIf requestTask.IsCompleted Then
                        Debugger.Log("Successfully saved file to cloud >> " & project & " v" & version)
                        Debugger.Log("- Client: " & clientCode)
                        Debugger.Log("- URL: " & UpdaterGlobals.URL_WEB & "/api/file/" & clientCode)

                        Dim res As HttpResponseMessage = requestTask.Result
                        If Not res Is Nothing Then
                        End If
                    End If
                End Sub)

        End Sub
    End Class
End Namespace
