' Makes sure the data and files folders that the program expects exist, and creates any that are
' missing, logging each result.
Imports System.IO

Namespace Utility
    Public Class ProjectValidator
        Public Shared Sub ValidateStructure()
            ' The paths are relative, so they resolve against the current working directory.
            ' files/ is checked before its subfolders.
            CreateMissingFolder("data/")
            CreateMissingFolder("files/")
            CreateMissingFolder("files/downloads/")
            CreateMissingFolder("files/extracted/")
        End Sub

        Private Shared Sub CreateMissingFolder(Path As String)
            If Not Directory.Exists(Path) Then
                Debugger.Log("Directory " & Path & " doesnt exist. Trying to create it.")
                Directory.CreateDirectory(Path)
                If Directory.Exists(Path) Then
                    Debugger.Log("Directory " & Path & " successfully created.")
                End If
            Else
                ' An existing folder is only logged and left untouched.
                Debugger.Log("Folder {0} is ok", {Path})
            End If
        End Sub

    End Class
End Namespace
