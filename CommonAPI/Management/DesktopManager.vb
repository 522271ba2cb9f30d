Imports System.IO
Imports CommonAPI.DeploymentUtility

Namespace Management
Partial Public Class DesktopManager
    Inherits Manager
    Implements IProgressCounter

    Public Property Total As Integer Implements IProgressCounter.Total
    Public Property Progress As Integer Implements IProgressCounter.Progress
    Public Event ProgressChanged(obj As IProgressCounter) Implements IProgressCounter.ProgressChanged

#Region "Installation"
    ''' <summary>
    '''  Installs a package.
    ''' </summary>
    ''' <param name="pld">Rcl package object</param>
    ''' <param name="copyFiles">Whether to copy over the source files to the target directory from the source code area on the build.</param>
    ''' <param name="configOnly">Only update config files.</param>
    ''' <param name="CleanDestinationFolder">Whether to delete all files in the destination folder before copying over (only valid if copyFiles is true)</param>
    Public Sub InstallPackage(pld As JaltavelPayload, Optional copyFiles As Boolean = True, Optional configOnly As Boolean = False, Optional CleanDestinationFolder As Boolean = False)
        InstallService(GlobalConfiguration.ProjectPath, pld, Nothing, copyFiles, configOnly, CleanDestinationFolder)
    End Sub
    Public Function CheckIsInstalled(app As JaltavelApp)
        Return False
    End Function

    ''' <summary>
    ''' Collects the files under the application's folder whose creation time differs from the folder's.
    ''' </summary>
    Public Sub RemoveDesktopApp(app As JaltavelApp, Optional cleanFiles As Boolean = False, Optional keepModified As Boolean = False)
        Dim modifiedFiles As New List(Of String)
        Dim d As DateTime = DateAndTime.Now
        If Directory.Exists(app.PhysicalPath) Then
            Dim di As New DirectoryInfo(app.PhysicalPath)
            For Each item In Directory.GetFiles(app.PhysicalPath, "*.*", SearchOption.AllDirectories)
                Dim fi As New FileInfo(item)
                ' Any difference in UTC creation time, however small, marks the file as modified.
                If fi.CreationTimeUtc <> di.CreationTimeUtc Then
                    Debug.WriteLine("*** Modified file: " & fi.FullName)
                    modifiedFiles.Add(fi.FullName)
                End If
            Next
        End If

    End Sub

    Public Function IsProcessRunning(exe As String, Optional path As String = "") As Boolean
        Dim processes() As System.Diagnostics.Process

        Try
            ' GetProcessesByName takes the name without its extension.
            processes = System.Diagnostics.Process.GetProcessesByName(exe.Replace(".exe", ""))
            Debugger.Log("Checking if executable is running: " & exe)
            For Each prc As System.Diagnostics.Process In processes
                Debug.WriteLine(prc.MainModule.FileName)
                ' Case-sensitive match of the full path (GetFullPath normalizes its separators)
                ' against the module's file name.
                If IO.Path.GetFullPath(path & "\" & exe) = prc.MainModule.FileName Then
                    Return True
                End If
            Next
        Catch ex As Exception
            ' Any failure, such as a process whose main module cannot be read, is reported as
            ' running.
            Return True
        End Try
        Return False
    End Function

    Private Sub FileServices_ProgressChanged(obj As IProgressCounter)
        Progress += 1
        ' A child's Total is added only while its own Progress is 0 or 1, so each run is counted
        ' once. A child reporting Total 10 at Progress 1 adds 10; its later reports only advance
        ' Progress.
        If obj.Progress <= 1 Then Total += obj.Total
        RaiseEvent ProgressChanged(Me)
    End Sub

#End Region

End Class
End Namespace
