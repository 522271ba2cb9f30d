' Compares the .dll files under one directory tree with those at the same relative paths under a
' second tree, using version strings and last write time read from each file. validatePaths walks
' every .dll below pathA and turns each into a JaltavelFileVersion through getFileVersion. It
' finds the counterpart under pathB via getRelativePath and collects mismatched or missing
' entries, writing each one to the shared Debugger log through one of the logJaltavelFileVersion
' overloads. getAllFileVersions gathers the same records for a single tree without comparing.
Imports System.Net.Http
Imports System.IO
Imports System.Diagnostics

Namespace FileSystem
Public Class FileVersionService

    ''' <summary>
    ''' Strpping the path from fileaname, returns relative path used to build full path [pathA + return.value]
    ''' </summary>
    ''' <param name="path">Absolute Path</param>
    ''' <param name="fileName">Original file name</param>
    ''' <returns>Return relative path</returns>
    Public Function getRelativePath(path As String, fileName As String)
        ' Only a leading path is removed. Path "C:\a" with "C:\a\x.dll" gives "\x.dll", keeping the
        ' leading separator.
        If fileName.StartsWith(path) Then
            Return fileName.Substring(path.Length)
        End If
        Return fileName
    End Function

    ''' <summary>
    ''' Logs a version mismatch. File name, company and author come from verA alone, so differing
    ''' values of those in B never appear in the log.
    ''' </summary>
    Public Sub logJaltavelFileVersion(verA As JaltavelFileVersion, verB As JaltavelFileVersion)
        Debugger.Log("---------------")
        Debugger.Log("Error: File versions are not equal {A<>B}")
        Debugger.Log("Filename: " & verA.FileName)
        Debugger.Log("- Company: " & verA.Company)
        Debugger.Log("- Author: " & verA.Author)
        Debugger.Log("-- LastWriteTimeA: " & verA.LastWriteTime)
        Debugger.Log("-- LastWriteTimeB: " & verB.LastWriteTime)
        Debugger.Log("-- VersionA: " & verA.Version)
        Debugger.Log("-- VersionB: " & verB.Version)
        Debugger.Log("-- BuildA: " & verA.Build)
        Debugger.Log("-- BuildB: " & verB.Build)
    End Sub

    ''' <summary>
    ''' Logs a file that exists in A but could not be read from B.
    ''' </summary>
    Public Sub logJaltavelFileVersion(verA As JaltavelFileVersion)
        Debugger.Log("---------------")
        Debugger.Log("Error: File is missing")
        Debugger.Log("Filename: " & verA.FileName)
        Debugger.Log("- Company: " & verA.Company)
        Debugger.Log("- Author: " & verA.Author)
        Debugger.Log("-- LastWriteTimeA: " & verA.LastWriteTime)
        Debugger.Log("-- VersionA: " & verA.Version)
        Debugger.Log("-- BuildA: " & verA.Build)
    End Sub

    ''' <summary>
    ''' Compares fileverions in two paths, return Array of file that are not the same. Missing files are considered outdated.
    ''' </summary>
    ''' <param name="pathA">Directory A</param>
    ''' <param name="pathB">Directory B to validate</param>
    ''' <returns>Returns Array of files that are different in path B or are missing</returns>
    Public Function validatePaths(pathA As String, pathB As String)
        Dim returnFiles As List(Of JaltavelFileVersion) = New List(Of JaltavelFileVersion)
        Dim foundFiles As List(Of JaltavelFileVersion) = New List(Of JaltavelFileVersion)
        Dim allFiles As List(Of JaltavelFileVersion) = New List(Of JaltavelFileVersion)
        If Directory.Exists(pathA) And Directory.Exists(pathB) Then
            Dim di As DirectoryInfo = New DirectoryInfo(pathA)
            If di.Exists Then
                For Each fi As FileInfo In di.GetFiles("*.dll", SearchOption.AllDirectories)
                    Dim fileVer As JaltavelFileVersion = getFileVersion(fi.FullName)
                    Dim fileName As String = fileVer.FileName
                    Dim relPath As String = getRelativePath(di.FullName, fileName)
                    ' The path under B is built by joining pathB, a backslash and the relative
                    ' part left after the A root is stripped.
                    If File.Exists(pathB & "\" & relPath) Then
                        Dim fileVerB = getFileVersion(pathB & "\" & relPath)
                        ' fileVerB is Nothing if the file disappears between File.Exists and
                        ' getFileVersion, and that case is then logged as missing.
                        If Not fileVerB Is Nothing Then
                            ' All three values must match. A copy with equal Build and Version
                            ' strings but any other LastWriteTime still counts as different.
                            If fileVerB.Build = fileVer.Build And fileVerB.Version = fileVer.Version And fileVerB.LastWriteTime = fileVer.LastWriteTime Then
                                foundFiles.Add(fileVer)
                            Else
                                returnFiles.Add(fileVer)
                                logJaltavelFileVersion(fileVer, fileVerB)
                            End If
                        Else
                            returnFiles.Add(fileVer)
                            logJaltavelFileVersion(fileVer)
                        End If
                    Else
                        returnFiles.Add(fileVer)
                        logJaltavelFileVersion(fileVer)
                    End If
                    If Not fileVer Is Nothing Then allFiles.Add(fileVer)
                Next
            End If
        End If
        ' This message is also logged when either directory does not exist, since returnFiles then
        ' stays empty.
        If returnFiles.Count = 0 Then
            Debugger.Log("---ALL FILE VERSIONS ARE UP TO DATE --")
        Else

        End If
        ' No return type is declared, so callers receive an Object that holds the List(Of
        ' JaltavelFileVersion).
        Return returnFiles
    End Function

    ''' <summary>
    ''' Returns one record for each readable .dll in the tree, subfolders included. A path that does
    ''' not exist gives an empty list, not Nothing.
    ''' </summary>
    Public Function getAllFileVersions(path As String) As List(Of JaltavelFileVersion)
        Dim _rclfile As List(Of JaltavelFileVersion) = New List(Of JaltavelFileVersion)
        If Directory.Exists(path) Then
            Dim di As DirectoryInfo = New DirectoryInfo(path)
            If di.Exists Then
                For Each fi As FileInfo In di.GetFiles("*.dll", SearchOption.AllDirectories)
                    Dim fileVer As JaltavelFileVersion = getFileVersion(fi.FullName)
                    If Not fileVer Is Nothing Then _rclfile.Add(fileVer)
                Next
            End If
        End If
        Return _rclfile
    End Function

    Public Function getFileVersion(fileName As String) As JaltavelFileVersion
        Dim fsFile As JaltavelFileVersion = New JaltavelFileVersion
        Dim name As String = System.IO.Path.GetFileName(fileName)
        Dim directory As String = System.IO.Path.GetDirectoryName(fileName)
        ' FileName holds the full path as passed in, not just the name, and getRelativePath
        ' depends on that to strip the base directory.
        fsFile.FileName = fileName
        If File.Exists(fileName) Then
            Dim fvi As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(fileName)
            Dim fi As FileInfo = New FileInfo(fileName)
            fsFile.LastWriteTime = fi.LastWriteTime
            ' Build is taken from ProductVersion and Version from FileVersion, both strings read
            ' from the file's version resource.
            fsFile.Build = fvi.ProductVersion
            fsFile.Version = fvi.FileVersion
            fsFile.Company = fvi.CompanyName
            fsFile.Author = fvi.LegalCopyright
        Else
            ' A missing file is logged and yields Nothing, so each caller checks for Nothing
            ' before using the result.
            Debugger.Log("File does not exist in target folder: " & fileName)
            Return Nothing
        End If
        Return fsFile
    End Function


End Class
End Namespace
