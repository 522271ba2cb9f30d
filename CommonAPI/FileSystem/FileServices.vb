' Copies a source folder tree into a destination, deciding per file and per folder whether to skip
' it by asking a DataFilter for an Exclude action, and reports progress through IProgressCounter.
' The constructor loads that filter and the working folder, so copyFolder, ValidatePathAction and
' LocalizePath depend on it having run with arguments; with the parameterless constructor the
' filter is Nothing and nothing is excluded. copyFolder first maps its source through
' checkSourcePath, may empty the destination with deleteAllFilesAndSubfolders, lists files through
' GetFiles, which sets Total, and bumps Progress per file, each change raising ProgressChanged.
' Path helpers resolve folders against GlobalConfiguration.ProjectPath, the application base
' directory and the current directory, while PermissionSetter and FolderPermission edit a
' directory's access rules.
Imports System.ServiceProcess
Imports System.IO
Imports System.Data.SqlClient
Imports Microsoft.Web.Administration
Imports System.Security.AccessControl
Imports System.Net

Namespace FileSystem
''' <summary>
''' Holds one copy job's settings (filter, working folder, backup options, add/update flags) and its
''' progress counters; copyFolder resets Progress and Total on the instance, so two copies running
''' on one instance would mix their counts.
''' </summary>
Public Class FileServices
    Implements IProgressCounter

    ''' <summary>
    ''' Set to the file count by GetFiles and copyFolder, reset to 0 at the start of each copy, and
    ''' set to 100 when the source folder is missing.
    ''' </summary>
    Private Property Total As Integer Implements IProgressCounter.Total
    Public Property dataFilter As DataFilter
    Public Property workingFolder As IO.DirectoryInfo
    ''' <summary>
    ''' Empty, the default, makes backup do nothing; otherwise it is the root under which
    ''' BackupFormat's path is built.
    ''' </summary>
    Public Property BackupFolder As String = ""
    ''' <summary>
    ''' backup swaps the placeholders for the payload's Client, Name and Version, and {name} always
    ''' becomes "backup".
    ''' </summary>
    Public Property BackupFormat As String = "{client}\{project}\{version}\{name}"
    Public Property AddNewFiles As Boolean = False
    Public Property UpdateOnly As Boolean = False

    ''' <summary>
    ''' Kept as Single but exposed through Progress as an Integer via CInt, which rounds to nearest
    ''' with ties to even.
    ''' </summary>
    Private _progress As Single = 0

    ''' <summary>
    ''' Every assignment raises ProgressChanged, so listeners see each step without any other call.
    ''' </summary>
    Public Property Progress As Integer Implements IProgressCounter.Progress
        Get
            Return CInt(_progress)
        End Get
        Set(value As Integer)
            _progress = value
            RaiseEvent ProgressChanged(Me)
        End Set
    End Property

    ''' <summary>
    ''' Private in the class, so handlers can only be attached through an IProgressCounter
    ''' reference.
    ''' </summary>
    Private Event ProgressChanged As IProgressCounter.ProgressChangedEventHandler Implements IProgressCounter.ProgressChanged

    ''' <summary>
    ''' Ends with a separator, as callers append names to it; mono-service sets the program's folder
    ''' without one.
    ''' </summary>
    Public Shared Function GetBaseDirectory() As String
        Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c) & IO.Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' Grants the account FullControl as two rules: one on the folder alone with no inheritance,
    ''' and an inherit-only rule that reaches files and subfolders but not the folder itself, so
    ''' together they cover the whole tree. The ACL is only written by the final SetAccessControl,
    ''' so a failure before it leaves the folder unchanged and shows a bare "Error" message box.
    ''' </summary>
    Public Shared Sub FolderPermission(ByVal accountName As String,
                                       ByVal folderPath As String)
        Try
            ' Add this access rule to the ACL
            Dim Rights As System.Security.AccessControl.FileSystemRights
            Rights = FileSystemRights.FullControl

            ' ACL inheritance
            ' 1) Full control must be limited to current folder only.
            ' 2) Modify permissions should apply to All folders and subfolders

            ' This rule must be applied to this folder only
            Dim accessRule1 As FileSystemAccessRule

            Dim inheritFlags As New InheritanceFlags
            inheritFlags = InheritanceFlags.None

            ' With Set, ModifyAccessRule drops the account's existing Allow rules before adding
            ' this one, so earlier grants are replaced rather than merged; the Add further down
            ' then merges the inheritable rule into that result.
            accessRule1 = New FileSystemAccessRule(accountName, Rights,
                                                   inheritFlags,
                                                   PropagationFlags.NoPropagateInherit,
                                                   AccessControlType.Allow)
            Dim folder As New DirectoryInfo(folderPath)
            Dim security As DirectorySecurity = folder.GetAccessControl()
            Dim added As Boolean

            'Visual basic doesn't do optional arguments by reference, so wee need to 
            'catch the ouput in a dummy variable (added):
            security.ModifyAccessRule(AccessControlModification.Set, accessRule1, added)

            ' This access rule must be applied to objects & subfolders in folder
            ' This Access rule modifies the access rule applied
            ' to current folder such that Full control applies to child objects
            inheritFlags = New InheritanceFlags
            ' ContainerInherit and ObjectInherit are separate bits, so adding them gives the same
            ' value as Or.
            inheritFlags = InheritanceFlags.ContainerInherit + InheritanceFlags.ObjectInherit

            Dim accessRule2 = New FileSystemAccessRule(accountName, Rights,
                                                       inheritFlags,
                                                       PropagationFlags.InheritOnly,
                                                       AccessControlType.Allow)

            security.ModifyAccessRule(AccessControlModification.Add, accessRule2,
                                      added)

            ' Add the ACL into folder security
            folder.SetAccessControl(security)


        Catch ex As Exception
            MsgBox("Error")
        End Try
    End Sub

    ''' <summary>
    ''' Zips src next to a backup folder: with BackupFolder "D:\b", Client "C1", Name "P" and
    ''' Version "2", the path part is "C1\P\2\backup", the folder "D:\b\C1\P\2\backup" exists
    ''' afterwards, and the archive goes to "D:\b\C1\P\2\backup.zip". Returns nothing.
    ''' </summary>
    Function backup(src As String, pld As JaltavelPayload)
        Dim backupPath As String
        If String.IsNullOrEmpty(Me.BackupFolder) = False Then
            backupPath = Me.BackupFormat.Replace("{client}", pld.Client)
            backupPath = backupPath.Replace("{project}", pld.Name)
            backupPath = backupPath.Replace("{version}", pld.Version)
            backupPath = backupPath.Replace("{name}", "backup")
            ' Whichever branch runs, the parent folder of the .zip exists afterwards, since
            ' CreateDirectory builds every missing level.
            If Directory.Exists(Me.BackupFolder & "\" & backupPath) Then
                Dim files = Directory.GetDirectories(Me.BackupFolder & "\" & backupPath)
            Else
                Directory.CreateDirectory(Me.BackupFolder & "\" & backupPath)
            End If
            Compression.CompressFolder(src, Me.BackupFolder & "\" & backupPath & ".zip")
        End If
    End Function

    ''' <summary>
    ''' Leaves dataFilter and workingFolder as Nothing, so ValidatePathAction excludes nothing and
    ''' LocalizePath shows a message box.
    ''' </summary>
    Sub New()

    End Sub


    ''' <summary>
    ''' An existing startFolder becomes the working folder, and its filter file is read from inside
    ''' it. Otherwise startFolder is resolved against GlobalConfiguration.ProjectPath, so a bare
    ''' name such as "site" becomes ProjectPath\site, and the filter is loaded from that resolved
    ''' folder. In both cases an empty filter list falls back to the filters file under the
    ''' application base directory.
    ''' </summary>
    Sub New(startFolder As String, filters As String, Optional ByVal AddNewFiles As Boolean = False, Optional ByVal UpdateOnly As Boolean = False)
        Me.AddNewFiles = AddNewFiles
        Me.UpdateOnly = UpdateOnly
        Dim dir As New IO.DirectoryInfo(startFolder)
        If Directory.Exists(dir.FullName) Then
            Me.workingFolder = dir
            ' Path.GetFileName drops any folder part of filters, so "cfg\f.json" is read as
            ' startFolder\f.json.
            Me.dataFilter = DataFilter.LoadFilters(startFolder & "\" & IO.Path.GetFileName(filters))
        Else
            Dim resolvedFolder As String
            If startFolder.Contains("\") = False Then
                resolvedFolder = Me.resolvePath(GlobalConfiguration.ProjectPath & "\" & startFolder, GlobalConfiguration.ProjectPath)
            Else
                resolvedFolder = Me.resolvePath(startFolder, GlobalConfiguration.ProjectPath)
            End If
            Me.dataFilter = DataFilter.LoadFilters(resolvedFolder)

            If Me.dataFilter IsNot Nothing Then



                If Me.dataFilter.Filters.Count = 0 Then
                    Me.dataFilter = DataFilter.LoadFilters(AppDomain.CurrentDomain.BaseDirectory & "\" & filters)
                End If
            End If
            Me.workingFolder = New DirectoryInfo(resolvedFolder)
        End If

        If Me.dataFilter.Filters.Count = 0 Then
            Me.dataFilter = DataFilter.LoadFilters(AppDomain.CurrentDomain.BaseDirectory & "\" & filters)
        End If

        If Me.dataFilter IsNot Nothing Then
            Debugger.Log("Loaded datafilter. " & dataFilter.Filters.Count)
            Debugger.Log("- path: " + filters)
            Debugger.Log("- items: " & dataFilter.Filters.Count)
        End If
    End Sub

    ''' <summary>
    ''' Returns True when both files report the same ProductVersion text, so "1.0" and "1.0.0" count
    ''' as different; GetVersionInfo throws when either file is missing.
    ''' </summary>
    Public Function checkFileVersion(srcFile As String, destFile As String)
        Dim srcVers As FileVersionInfo = FileVersionInfo.GetVersionInfo(srcFile)
        Dim destVers As FileVersionInfo = FileVersionInfo.GetVersionInfo(destFile)
        If srcVers.ProductVersion <> destVers.ProductVersion Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' True means skip: the filter's action for this name and folder is Exclude. Any other action,
    ''' or no filter loaded, returns False and the item is copied.
    ''' </summary>
    Function ValidatePathAction(fileName As String, path As String) As Boolean
        If Me.dataFilter Is Nothing Then
            Debugger.Log("DataFilter is NULL")
            Return False
        End If
        Dim action As DataFilter.Filter = Me.dataFilter.GetAction(fileName, path)
        If action.action = DataFilter.Filter.actionType.Exclude Then
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' Returns True to skip and False to copy. A filter Exclude wins first. Otherwise files are
    ''' compared by LastWriteTime equality, not by which is newer: a source written at 10:00 and a
    ''' target at 10:05 differ, so the older source is copied over. A source missing from disk
    ''' returns True whether or not the target exists. AddNewFiles reaches the same results as the
    ''' general checks below, only with different log lines.
    ''' </summary>
    Function validateFiles(fileA As String, fileB As String) As Boolean
        Dim justFile As String = IO.Path.GetFileName(fileA)
        Dim fileDir As String = IO.Path.GetDirectoryName(fileA)
        If ValidatePathAction(justFile, fileDir) Then
            Dim skip As Boolean = True
            Debugger.Log("Excluding file (ACTION.File): " & justFile)
            Return True
        End If
        If Me.AddNewFiles = True Then
            If File.Exists(fileA) And Not File.Exists(fileB) Then
                Debugger.Log("Adding new file: " & fileA)
                Return False
            ElseIf File.Exists(fileA) And File.Exists(fileB) Then
                Dim locInf = New FileInfo(fileA)
                Dim tarInf = New FileInfo(fileB)

                If locInf.LastWriteTime = tarInf.LastWriteTime Then
                    Debugger.DevLog("Skipping file. Same version: " & fileB)
                    Return True
                Else
                    Debugger.Log("Updating file: " & fileB)
                    Return False
                End If

            End If
        End If
        If File.Exists(fileA) And File.Exists(fileB) Then
            Dim locInf = New FileInfo(fileA)
            Dim tarInf = New FileInfo(fileB)


            If locInf.LastWriteTime = tarInf.LastWriteTime Then
                Debugger.DevLog("Skipping file. Same version: " & fileB)
                Return True
            Else
                Debugger.Log("Updating file: " & fileB)
                Return False
            End If
        ElseIf File.Exists(fileA) And Not File.Exists(fileB) Then
            Debugger.Log("File does not exist in target folder: " & IO.Path.GetFileName(fileB))
            Return False
        ElseIf File.Exists(fileB) And Not File.Exists(fileA) Then
            Debugger.Log("File does not exist in source folder: " & IO.Path.GetFileName(fileA))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Empties path but keeps the folder itself: every file in the tree is deleted first, then
    ''' every subfolder, and a missing path counts as done. Errors are swallowed, and an exception
    ''' ends the rest of that loop, so a locked file leaves later files in place. Always returns
    ''' True.
    ''' </summary>
    Function deleteAllFilesAndSubfolders(path As String)
        If System.IO.Directory.Exists(path) = False Then Return True

        Try
            For Each file As String In System.IO.Directory.GetFiles(path, "*.*", IO.SearchOption.AllDirectories)
                System.IO.File.Delete(file)
            Next
        Catch exFiles As Exception
        End Try

        Try
            For Each folder As String In System.IO.Directory.GetDirectories(path, "*", IO.SearchOption.AllDirectories)
                ' Deleting a folder recursively removes its nested folders, which are still in the
                ' array listed earlier, so each entry is checked before Delete.
                If System.IO.Directory.Exists(folder) Then
                    System.IO.Directory.Delete(New IO.DirectoryInfo(folder).FullName, True)
                End If
            Next
        Catch exfld As Exception
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Lists an FTP directory and writes the listing and the response status to the console;
    ''' returns nothing.
    ''' </summary>
    Shared Function getNEtworkFile()

        Dim request As WebRequest = WebRequest.Create("ftp://10.30.50.24/Windev/Stranke/WMS Transfer/Latest Version")
        request.Method = WebRequestMethods.Ftp.ListDirectory
        request.Credentials = New NetworkCredential("example\jdoe", "<password>", "example")
        Dim response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)

        Dim responseStream As Stream = response.GetResponseStream()
        Dim reader As New StreamReader(responseStream)
        Console.WriteLine(reader.ReadToEnd())

        Console.WriteLine(String.Format("Directory List Complete, status {0}", response.StatusDescription))

        reader.Close()
    End Function

    ''' <summary>
    ''' Turns path into a full path; empty input gives "", and %VAR% parts are expanded first. A
    ''' path with no ":\" that does not start with "\\" is tried against the current directory, and
    ''' if that folder exists its full path is returned; otherwise localDir is prefixed without
    ''' checking existence, so "data" with localDir "C:\p" gives "C:\p\data". Absolute and UNC paths
    ''' are only normalised through DirectoryInfo.FullName.
    ''' </summary>
    Public Function resolvePath(path As String, Optional localDir As String = "") As String
        If path = "" Then Return ""
        If path.Contains("%") Then
            'Resolve env variables
            path = Environment.ExpandEnvironmentVariables(path)
        End If
        If Not path.Contains(":\") And Not path.StartsWith("\\") Then
            Dim localPath As New DirectoryInfo(localDir & "\" & path)
            Dim relPath As New DirectoryInfo(path)
            If relPath.Exists Then
                Debugger.Log("Resolved folder to: " & relPath.FullName)
                Return relPath.FullName
            ElseIf localPath IsNot Nothing Then
                Return localPath.FullName
            Else
                localPath = New DirectoryInfo(path)
                If localPath IsNot Nothing Then
                    Return localPath.FullName
                End If
            End If
        Else
            Dim pathVar As New DirectoryInfo(path)
            If pathVar IsNot Nothing Then
                Return pathVar.FullName
            End If
        End If
        Return ""

    End Function

    Public Function isRootedPath(path As String)
        Return System.IO.Path.IsPathRooted(path)
    End Function

    ''' <summary>
    ''' Joins path under relativeTo: a non-rooted "a\b" with relativeTo "C:\p" gives "C:\p\a\b"; a
    ''' rooted path first has every occurrence of relativeTo removed before the join.
    ''' </summary>
    Public Function getRelativePath(path As String, relativeTo As String) As String
        Dim retPath As String = ""
        If Me.isRootedPath(path) = False Then
            retPath = relativeTo & "\" & path
        Else
            retPath = relativeTo & "\" & path.Replace(relativeTo, "")
        End If
        Return retPath
    End Function

    ''' <summary>
    ''' Strips the working folder prefix: with working folder "C:\w", "C:\w\x\f.txt" becomes
    ''' "\x\f.txt", keeping the leading separator. Replace removes every occurrence and is
    ''' case-sensitive. Without a working folder it shows a message box and returns "".
    ''' </summary>
    Function LocalizePath(p As String)
        Dim resPath As String = ""
        If Me.workingFolder IsNot Nothing Then
            resPath = p.Replace(Me.workingFolder.FullName, "")
        Else
            MsgBox("LocalizedPath is wrong")
        End If
        Return resPath
    End Function

    ''' <summary>
    ''' Lists every file under path recursively, sets Total to that count and raises
    ''' ProgressChanged, so listeners learn the total before any file is handled. Directory.GetFiles
    ''' throws when path is missing, so callers check it first.
    ''' </summary>
    Function GetFiles(path As String, pattern As String)
        Dim pths As String()
        pths = Directory.GetFiles(path, pattern, SearchOption.AllDirectories)
        If pths IsNot Nothing Then
            Me.Total = pths.Count
            RaiseEvent ProgressChanged(Me)
        End If
        Return pths
    End Function

    ''' <summary>
    ''' Copies every file under src into dest, keeping the relative folder layout. With onlyIfNewer,
    ''' each file goes through validateFiles (filter plus timestamp equality) and dest is never
    ''' emptied. Otherwise dest is emptied when src exists, folder and file names are checked
    ''' against the filter, and every remaining file is copied with overwrite. A failure on one file
    ''' is logged and the loop goes on.
    ''' </summary>
    Public Sub copyFolder(src As String, dest As String, Optional onlyIfNewer As Boolean = False, Optional CleanDesinationFolder As Boolean = True)
        If String.IsNullOrEmpty(src) Then
            Debugger.Log("Source path does not exist")
            Return
        End If

        If Me.workingFolder IsNot Nothing Then
        Else
            Debugger.Log("<<<<<<<<<<<< Working folder is NULL >>>>>>>>>>>")
        End If
        Dim justFile As String = IO.Path.GetFileName(src)
        Dim fileDir As String = IO.Path.GetDirectoryName(src)

        Dim rsltSkip As Integer = 0
        Dim rsltSame As Integer = 0
        Dim rsltCreated As Integer = 0
        Dim rsltUpdated As Integer = 0
        Dim rsltOverall As Integer = 0

        ' Emptying dest would leave nothing to compare timestamps against, so incremental mode
        ' forces the clean off.
        If onlyIfNewer = True Then CleanDesinationFolder = False


        ' justFile and fileDir are taken before checkSourcePath, so the filter test below sees the
        ' caller's folder name, not the extracted payload folder src may be redirected to.
        src = checkSourcePath(src)
        If Me.ValidatePathAction(justFile, fileDir) Then
            Dim skip As Boolean = True
            Debugger.Log("Excluding file (ACTION): " & src)
            Exit Sub
        ElseIf src = dest Then
            Debugger.Log("Src doesnt exist: " + src)
            Exit Sub
        ElseIf src = "" And dest <> "" Then
            Debugger.Log("Src is empty: " + src)
            Exit Sub
        End If
        ' Counters restart here; GetFiles sets Total again once the files are listed.
        Me.Progress = 0
        Me.Total = 0

        ' A missing src leaves dest as it is.
        If CleanDesinationFolder And Directory.Exists(src) Then deleteAllFilesAndSubfolders(dest)
        If Directory.Exists(src) Then

            ' The tree is listed once up front, so files created in src during the copy are not
            ' picked up.
            Dim allObjs() As String = GetFiles(src, "*.*")
            Me.Total = allObjs.Length


            For Each obj As String In allObjs
                Try

                    ' The trailing separator lets Replace strip it too. With src "C:\s", a file in
                    ' "C:\s\a" gives subFolder "a\", and a top-level file gives "". GetFullPath ends
                    ' with the system's separator, so subFolder does too.
                    If Not src.EndsWith("\") Then
                        src = src & "\"
                    End If
                    Dim fullPath As String = Path.GetFullPath(src)

                    Dim objPath As String = Path.GetDirectoryName(obj)
                    Dim subFolder = IO.Path.GetDirectoryName(obj) & IO.Path.DirectorySeparatorChar
                    subFolder = subFolder.Replace(fullPath, "")

                    ' From here src keeps its normalised, separator-ended form, so later
                    ' iterations and the Path.Combine calls use the same value.
                    src = fullPath
                    If src = "" Then
                        src = "\"
                    End If
                    ' Counts every listed file that reaches this point, copied or skipped.
                    rsltOverall += 1

                    Dim srcFile As String
                    Dim destfile As String

                    If onlyIfNewer = True Then
                        ' In this mode the destination subfolder is made before the skip decision,
                        ' so a skipped file can still leave an empty folder in dest.
                        If Not Directory.Exists(Path.Combine(dest, subFolder)) Then
                            Directory.CreateDirectory(Path.Combine(dest, subFolder))
                            Debugger.Log("Creating folder " & Path.Combine(dest, subFolder))
                        End If

                        srcFile = src & subFolder & "\" & IO.Path.GetFileName(obj)
                        destfile = Path.Combine(dest, subFolder) & "\" & IO.Path.GetFileName(obj)
                        Dim skipFile2 As Boolean = ValidatePathAction(IO.Path.GetFileName(obj), IO.Path.GetDirectoryName(obj))
                        ' validateFiles returns False for copy: source present and the target
                        ' either missing or with a different write time.
                        If Not validateFiles(srcFile, destfile) Then

                            ' Overwrite is True, so an existing target is replaced; File.Copy
                            ' keeps the source's LastWriteTime, so the next incremental run finds
                            ' both equal and skips the file.
                            IO.File.Copy(Path.Combine(src, subFolder) & "\" & IO.Path.GetFileName(obj), Path.Combine(dest, subFolder) & "\" & IO.Path.GetFileName(obj), True)
                            Debugger.DevLog("Copy: " & Path.Combine(src, subFolder) & "\" & IO.Path.GetFileName(obj))
                            Debugger.DevLog("Paste: " & Path.Combine(dest, subFolder) & "\" & IO.Path.GetFileName(obj))
                            rsltUpdated += 1
                        Else
                            Debugger.DevLog("Skipping file (Action): " & obj)
                            rsltSkip += 1
                        End If
                    Else


                        ' Get the full path of the object
                        Dim objFullPath = IO.Path.GetDirectoryName(obj)

                        ' Adjust subfolder path to working dir. All paths need to they start with working dir!
                        Dim objDir As New DirectoryInfo(objFullPath)
                        Dim resolvedPath = objFullPath
                        If Me.workingFolder IsNot Nothing Then
                            resolvedPath = objFullPath.Replace(Me.workingFolder.FullName, "")
                        End If


                        ' With src "C:\s\", a file in "C:\s\a\b" gives "a\b", and a top-level file gives "".
                        resolvedPath = subFolder.TrimEnd(IO.Path.DirectorySeparatorChar)

                        ' Get just the directory name
                        Dim objDirName = objDir.Name

                        ' Check if we need to skip the file, based on actions.json profile
                        Dim skipFolder As Boolean = ValidatePathAction(resolvedPath.TrimStart("\"c), "")
                        ' Folder rules are checked only below src, and a top-level file with
                        ' resolvedPath "" gets just the check above with an empty name. For
                        ' "a\b\c" the checks are "*" inside that path, the whole path as a name,
                        ' the parent name "b", then each ancestor name walking up through "b", "a"
                        ' and the drive root, stopping at the first Exclude.
                        If resolvedPath <> "" Then
                            skipFolder = ValidatePathAction("*", resolvedPath)
                            If Not skipFolder Then skipFolder = ValidatePathAction(resolvedPath.TrimStart("\"c), "")
                            ' Rooted, the relative path keeps the walk below to the folders under
                            ' src, not those above the current directory.
                            Dim thisFolder As New DirectoryInfo(IO.Path.DirectorySeparatorChar & resolvedPath)
                            If Not skipFolder And thisFolder.Parent IsNot Nothing Then
                                skipFolder = ValidatePathAction(thisFolder.Parent.Name, "")
                                Dim parentDir As DirectoryInfo = New DirectoryInfo(thisFolder.Parent.FullName)
                                Dim pathOptional As String = ""
                                Dim pDir As DirectoryInfo = New DirectoryInfo(thisFolder.FullName)
                                ' VB's And evaluates both sides; the loop ends at the root, whose
                                ' Parent is Nothing, or at the first excluded name.
                                While pDir.Parent IsNot Nothing And Not skipFolder
                                    Dim s = True

                                    pDir = New DirectoryInfo(pDir.Parent.FullName)

                                    If pDir.FullName <> "" Then
                                        skipFolder = ValidatePathAction(pDir.Name, "")
                                    End If

                                End While

                                If skipFolder = True Then

                                    If Not skipFolder And thisFolder.Parent IsNot Nothing Then
                                        skipFolder = ValidatePathAction(thisFolder.Parent.Name, "")
                                        If skipFolder = True Then
                                            Dim skker As Boolean = True

                                        End If

                                    End If


                                End If

                            End If
                        End If
                        ' A skipped folder adds one to rsltSkip for each file inside it, not once
                        ' per folder.
                        If skipFolder Then
                            Dim ops As Boolean = True
                            Debugger.DevLog("Skipping folder: " + resolvedPath)
                            rsltSkip += 1
                        Else
                            ' The file name is tested against its folder both without and with the
                            ' trailing separator, "a\b" and then "a\b\", so a rule written either
                            ' way matches.
                            Dim skipFile As Boolean = ValidatePathAction(IO.Path.GetFileName(obj), resolvedPath)
                            If Not skipFile Then
                                skipFile = ValidatePathAction(IO.Path.GetFileName(obj), subFolder)

                            End If
                            If Path.GetExtension(obj) = ".json" Then
                                Dim skkd As Boolean = True
                            End If

                            If Not skipFile Then

                                ' Here the folder is made only when a file is really copied, so
                                ' excluded folders do not appear in dest.
                                If Not Directory.Exists(Path.Combine(dest, subFolder)) Then
                                    Directory.CreateDirectory(Path.Combine(dest, subFolder))
                                    Debugger.Log("Creating folder " & Path.Combine(dest, subFolder))
                                End If

                                ' No timestamp check in this mode: every file that is not excluded
                                ' overwrites its target.
                                IO.File.Copy(Path.Combine(src, subFolder) & "\" & IO.Path.GetFileName(obj), Path.Combine(dest, subFolder) & "\" & IO.Path.GetFileName(obj), True)
                                Debugger.DevLog("Copy: " & Path.Combine(src, subFolder) & "\" & IO.Path.GetFileName(obj))
                                Debugger.DevLog("Paste: " & Path.Combine(dest, subFolder) & "\" & IO.Path.GetFileName(obj))
                                rsltUpdated += 1
                            Else
                                Debugger.DevLog("Skipping file (Action): " & obj)
                                rsltSkip += 1
                            End If
                        End If

                    End If
                    ' The Progress setter already raises ProgressChanged, so with the explicit
                    ' raise it fires twice per file; a file that throws skips both, and Progress
                    ' then ends below Total.
                    Me.Progress = Me.Progress + 1
                    RaiseEvent ProgressChanged(Me)
                Catch exa As Exception
                    ' Only the message is logged before the loop moves to the next file.
                    Debugger.LogError(exa.Message)
                End Try

            Next
        Else
            Debugger.LogError("Folder doesnt exist: " & src)
            Debugger.Log("Folder doesnt exist:  " & src)
            ' Nothing is copied; Total becomes 100 while Progress stays 0, and the summary below
            ' is not logged.
            Me.Total = 100
            Exit Sub
        End If
        ' rsltOverall can exceed rsltUpdated plus rsltSkip when a file threw between being counted
        ' and being copied.
        Debugger.Log("--------------")
        Debugger.Log("Updated files: {0}", rsltUpdated)
        Debugger.Log("Skipped files: {0}", rsltSkip)
        Debugger.Log("Total files: {0}", rsltOverall)
        Debugger.Log("--------------")


    End Sub

    ''' <summary>
    ''' Redirects a downloaded project to its extracted content. ProjectPath is removed from src and
    ''' the rest is resolved with DirectoryInfo, so a relative remainder resolves against the
    ''' current directory, then the base directory is removed to give relpath. A src starting with
    ''' "\data\" is kept. When relpath starts with "files\downloads\" and that folder holds
    ''' data.zip, the archive is extracted and validated, and the result is
    ''' baseDir\files\extracted\data\ plus the name of the first site's first application, or else
    ''' the first service's. Every other case returns src.
    ''' </summary>
    Function checkSourcePath(src As String)
        Dim aDir As New DirectoryInfo(src.Replace(GlobalConfiguration.ProjectPath, ""))

        Dim tDir As New DirectoryInfo(GlobalConfiguration.ProjectPath)

        Dim baseDir = AppDomain.CurrentDomain.BaseDirectory

        Dim relpath = aDir.FullName.Replace(baseDir, "")
        If src.StartsWith("\data\") Then
        ElseIf relpath.StartsWith("files\downloads\") Then
            If IO.File.Exists(baseDir + "\" + relpath + "\data.zip") Then
                Dim pld As JaltavelPayload = Compression.ExtractAndValidateProject(baseDir + "\" + relpath + "\data.zip", Nothing, False, False)
                If pld IsNot Nothing Then
                    ' Applications(0) is read directly, so a site or service entry needs at least
                    ' one application.
                    If pld.Sites.Count > 0 Then
                        Return baseDir + "\files\extracted\data\" + pld.Sites(0).Applications(0).Name
                    End If
                    If pld.Services.Count > 0 Then
                        Return baseDir + "\files\extracted\data\" + pld.Services(0).Applications(0).Name
                    End If
                End If
            Else
                Return src
            End If
        Else
            'Do not modify
            Return src
        End If
        Return src
    End Function
End Class

''' <summary>
''' Grants or removes one account's rules on a directory; each Shared method reads the ACL, changes
''' it in memory and writes it back once.
''' </summary>
Public Class PermissionSetter

    ''' <summary>
    ''' Exceptions are only written to the console.
    ''' </summary>
    Shared Sub setPermissions(directoryName As String, account As String, level As AccessControlType)
        Try
            System.Diagnostics.Debug.WriteLine("Adding access control entry for " + directoryName)

            ' FullControl is fixed here, and level picks Allow or Deny.
            AddDirectorySecurity(directoryName, account, FileSystemRights.FullControl, level)
        Catch ex As Exception
            Console.WriteLine(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every rule of the account with the control type given, whatever its rights.
    ''' </summary>
    Shared Sub removePermissions(directoryName As String, account As String, level As AccessControlType)
        RemoveDirectorySecurity(directoryName, account, FileSystemRights.ReadData, level)

    End Sub


    ''' <summary>
    ''' Adds four rules for the account: Modify Allow and Rights with ControlType on the folder
    ''' only, then, after inheritance from the parent is turned off, Modify and FullControl Allow
    ''' rules that flow to files and subfolders. SetAccessControl writes them all at the end.
    ''' </summary>
    Shared Sub AddDirectorySecurity(ByVal FileName As String, ByVal Account As String,
                                    ByVal Rights As FileSystemRights,
                                    ByVal ControlType As AccessControlType)

        ' Create a new DirectoryInfo object.
        Dim dInfo As New DirectoryInfo(FileName)


        ' Get a DirectorySecurity object that represents the 
        ' current security settings.
        Dim security As DirectorySecurity = dInfo.GetAccessControl()

        security.AddAccessRule(New FileSystemAccessRule(Account, FileSystemRights.Modify, AccessControlType.Allow))
        ' Add the FileSystemAccessRule to the security settings. 
        security.AddAccessRule(
            New FileSystemAccessRule(Account, Rights, ControlType))

        ' Protected stops rules from parent folders flowing in; preserve True first copies the
        ' currently inherited rules as explicit ones, so access that already existed is kept.
        security.SetAccessRuleProtection(True, True)

        Dim accessRule1 As New FileSystemAccessRule(Account,
            FileSystemRights.Modify,
                InheritanceFlags.ObjectInherit Or InheritanceFlags.ContainerInherit,
                PropagationFlags.None,
                AccessControlType.Allow)

        Dim accessRule As New FileSystemAccessRule(Account,
            FileSystemRights.FullControl,
                InheritanceFlags.ObjectInherit Or InheritanceFlags.ContainerInherit,
                PropagationFlags.None,
                AccessControlType.Allow)


        security.AddAccessRule(accessRule1)
        security.AddAccessRule(accessRule)

        ' Set the new access settings.
        dInfo.SetAccessControl(security)

    End Sub


    ''' <summary>
    ''' Rights only fills the required constructor argument, because RemoveAccessRuleAll matches on
    ''' account and control type.
    ''' </summary>
    Shared Sub RemoveDirectorySecurity(ByVal FileName As String, ByVal Account As String,
                                       ByVal Rights As FileSystemRights, ByVal ControlType As AccessControlType)

        ' Create a new DirectoryInfo object.
        Dim dInfo As New DirectoryInfo(FileName)

        ' Get a DirectorySecurity object that represents the 
        ' current security settings.
        Dim security As DirectorySecurity = dInfo.GetAccessControl()

        ' Remove the account's FileSystemAccessRules from the security settings.
        security.RemoveAccessRuleAll(
            New FileSystemAccessRule(Account, Rights, ControlType))
        ' Set the new access settings.
        dInfo.SetAccessControl(security)

    End Sub


End Class
End Namespace
