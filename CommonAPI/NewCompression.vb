' Zips a folder to the Output path given at construction, and unpacks an archive into a folder;
' each call returns True on success and False when an exception is caught.
Imports Ionic
Imports Ionic.Zip
Public Class NewCompression

    Public Property Output As String

    Public Sub New(Output As String)

        Me.Output = Output

    End Sub

    Public Function CompressFolder(folder As String) As Boolean
        Dim res As Boolean = False
        Using zip As ZipFile = New ZipFile()
            Try
                zip.AddDirectory(folder)
                zip.Save(Me.Output)
                res = True
            Catch ex As Exception
                res = False
            End Try
        End Using
        Return res
    End Function

    Public Function DeCompressFolder(src As String, dest As String) As Boolean
        Dim res As Boolean = False
        ' ZipFile.Read sits outside the Try, so a missing or unreadable src throws to the caller
        ' instead of returning False.
        Using zip As ZipFile = ZipFile.Read(src)
            Try
                Dim basePath As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(dest), ".", dest))
                ' The trailing separator keeps the prefix test from accepting a sibling such as
                ' "C:\out2" for "C:\out".
                If Not basePath.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
                    basePath &= IO.Path.DirectorySeparatorChar
                End If
                ' Every entry is checked before ExtractAll, so one entry that resolves outside
                ' dest, say through "..", stops the call with nothing extracted.
                For Each entry As ZipEntry In zip
                    Dim target As String = IO.Path.GetFullPath(IO.Path.Combine(basePath, entry.FileName))
                    If Not target.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
                        Throw New IO.IOException("Archive entry is outside of the destination folder: " & entry.FileName)
                    End If
                Next
                zip.ExtractAll(dest, ExtractExistingFileAction.OverwriteSilently)
                res = True
            Catch ex As Exception
                res = False
            End Try
        End Using
        Return res
    End Function


End Class
