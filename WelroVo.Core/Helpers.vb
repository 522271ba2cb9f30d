Imports System.Security.Principal
Imports System.Windows.Forms
Imports CommonAPI
Imports CommonAPI.FileSystem
Imports CommonAPI.Management

Public Class NetworkHelper
    ''' <summary>
    ''' scheme://host:port. A host that stands for every address (empty, *, +, 0.0.0.0) is
    ''' replaced by this machine's IPv4 address.
    ''' </summary>
    Public Shared Function GetIpAddress(host As String, port As Integer, scheme As String) As String
        If String.IsNullOrEmpty(host) OrElse {"*", "+", "0.0.0.0"}.Contains(host) Then host = NetworkManager.GetLocalIPAddress()
        Return scheme & "://" & host & ":" & port
    End Function
End Class

Public Class ServiceHelper
    Public Shared Function RunningAsAdmin() As Boolean
        Return New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator)
    End Function
End Class

''' <summary>Debug output kept in CommonAPI's private log.</summary>
Public Class Debug
    Public Shared Sub WriteLine(message As String)
        Debugger.DevLog(message)
    End Sub
End Class

Public Class FileSystemHelper

    ''' <summary>The folder the user picks, owned by the window hWnd; "" when cancelled.</summary>
    Public Shared Function GetFolder(hWnd As IntPtr, selectedPath As String) As String
        Dim owner As New NativeWindow()
        owner.AssignHandle(hWnd)
        Try
            Using dialog As New FolderBrowserDialog With {.SelectedPath = selectedPath}
                Return If(dialog.ShowDialog(owner) = DialogResult.OK, dialog.SelectedPath, "")
            End Using
        Finally
            owner.ReleaseHandle()
        End Try
    End Function

    ''' <summary>Creates each folder under the program's folder.</summary>
    Public Shared Sub CreateLocalFolders(folders As List(Of String))
        For Each folder In folders
            Directory.CreateDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, folder))
        Next
    End Sub

    ''' <summary>
    ''' Archives the web host's request logs (WebServicePath\Logs\UID-ticks_*.json) older than
    ''' days: each day's files go into Logs\backup\yyyy_MM_dd.zip, added to what is in it already.
    ''' </summary>
    Public Shared Sub ZipLogFiles(days As Integer)
        Dim logs = Path.Combine(AppConfiguration.GetInstance().WebServicePath, "Logs")
        If Not Directory.Exists(logs) Then Return
        Dim backup = Path.Combine(logs, "backup")
        For Each file In Directory.GetFiles(logs, "*.json")
            Dim name = Path.GetFileName(file)
            Dim ticks As Long
            If Not name.Contains("-") OrElse Not Long.TryParse(name.Split("-"c)(1).Split("_"c)(0), ticks) OrElse ticks > Date.MaxValue.Ticks Then Continue For
            Dim day As New Date(ticks)
            If (Now - day).TotalDays <= days Then Continue For
            Dim folder = Path.Combine(backup, day.ToString("yyyy_MM_dd"))
            Directory.CreateDirectory(folder)
            IO.File.Move(file, Path.Combine(folder, name))
        Next
        If Not Directory.Exists(backup) Then Return
        For Each folder In Directory.GetDirectories(backup)
            If Directory.GetFiles(folder).Length = 0 Then Continue For
            Dim zip = folder & ".zip"
            If IO.File.Exists(zip) Then Call New NewCompression(zip).DeCompressFolder(zip, folder)
            If Compression.CompressFolder(folder, zip) Then Directory.Delete(folder, True)
        Next
    End Sub

End Class

Public Class FileSystemChecker
    ''' <summary>
    ''' Before the web host starts: its Logs folder must exist, and without its data (RclData.bin)
    ''' it serves only the placeholder.
    ''' </summary>
    Public Shared Sub CheckDatabase()
        Dim folder = AppConfiguration.GetInstance().WebServicePath
        If Not Directory.Exists(folder) Then Return
        Directory.CreateDirectory(Path.Combine(folder, "Logs"))
        If Not IO.File.Exists(Path.Combine(folder, "RclData.bin")) Then Debugger.Log("No SDC data (RclData.bin) in " & folder & ": the web host serves the placeholder.")
    End Sub
End Class

''' <summary>Hands the configuration on to the programs the control panel starts.</summary>
Public Class BuildProjectLogic

    Private Const WebHost As String = "WebCoreHost"

    ''' <summary>
    ''' The web host's appSettings (WebServicePath\WebCoreHost.exe.config): BaseAddress from
    ''' ServerAddress and WebServicePort, UID and Debugging.
    ''' </summary>
    Public Shared Function TransformConfiguration() As Boolean
        Dim config = AppConfiguration.GetInstance()
        If Not Directory.Exists(config.WebServicePath) Then Return False
        Dim file = Path.Combine(config.WebServicePath, WebHost & ".exe.config")
        If Not IO.File.Exists(file) Then IO.File.WriteAllText(file, "<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings /></configuration>")
        Dim cfg As New PayloadConfig(WebHost, file, PayloadConfig.ConfigType.AppSettings)
        cfg.addMap("appSettings", "BaseAddress", "http://" & config.ServerAddress & ":" & config.WebServicePort & "/")
        cfg.addMap("appSettings", "UID", config.UID)
        cfg.addMap("appSettings", "Debugging", config.Debugging.ToString())
        Return New ConfigManager().updateConfig(file, cfg, file)
    End Function

    ''' <summary>The audit service reads config.json from its folder (WinServicePath).</summary>
    Public Shared Function TransformServiceConfiguration() As Boolean
        Dim folder = AppConfiguration.GetInstance().WinServicePath
        If Not Directory.Exists(folder) Then Return False
        IO.File.WriteAllText(Path.Combine(folder, "config.json"), AppConfiguration.Serialize(False))
        Return True
    End Function

End Class

Public Class InstallHelper
    ''' <summary>
    ''' Puts each file an update left as Name.Update.ext in folder or its subfolders in the place
    ''' of Name.ext; the file it replaces is kept as Name.ext.old, as files in use can be renamed
    ''' but not overwritten.
    ''' </summary>
    Public Shared Sub PatchFiles(folder As String)
        For Each pending In Directory.GetFiles(folder, "*.Update.*", SearchOption.AllDirectories)
            Dim name = Path.GetFileName(pending)
            Dim i = name.LastIndexOf(".Update.", StringComparison.OrdinalIgnoreCase)
            Dim target = Path.Combine(Path.GetDirectoryName(pending), name.Substring(0, i) & name.Substring(i + ".Update".Length))
            Try
                If IO.File.Exists(target & ".old") Then IO.File.Delete(target & ".old")
                If IO.File.Exists(target) Then IO.File.Move(target, target & ".old")
                IO.File.Move(pending, target)
                Debugger.Log("Patched " & Path.GetFileName(target))
            Catch ex As Exception
                Debugger.Log("Cannot patch " & Path.GetFileName(target) & ": " & ex.Message)
            End Try
        Next
    End Sub
End Class
