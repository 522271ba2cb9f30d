' Writes a byte array to the file named by a path, creating that path's directory first when it is
' missing, and returns True once the write is made in an existing directory, otherwise False.
Imports System
Imports System.Diagnostics.CodeAnalysis
Imports System.IO



Module ByteExtensions
    Public Function SaveToDirectory(data As Byte(), path As String)

        Dim filename = System.IO.Path.GetFileName(path)
        Dim filedir = System.IO.Path.GetDirectoryName(path)
        Dim dirInfo As New DirectoryInfo(filedir)

        If dirInfo IsNot Nothing Then
            If Not Directory.Exists(dirInfo.FullName) Then
                Directory.CreateDirectory(dirInfo.FullName)
            End If

            If Directory.Exists(dirInfo.FullName) Then
                ' The target is rebuilt from the directory's absolute full path plus the bare file
                ' name, so a relative input path is written under its resolved directory.
                System.IO.File.WriteAllBytes(dirInfo.FullName & "\" & filename, data)
                Return True
            End If

        End If

        Return False

    End Function
End Module
