' Keeps an in-memory record of downloaded package files per client code and persists it as
' files\downloads\history.json under the application base directory. Rebuild regenerates the
' record by scanning the zip files on disk, feeding each one to addItem, then calling Save. The
' shared DownloadedItems dictionary is the only state, so Rebuild discards every entry that has no
' zip on disk behind it.
Imports Newtonsoft.Json

Namespace Management
Public Class DownloadHistoryManager

    Public Class DownloadHistory

        Public Property ClientCode As String
        Public Property Items As New List(Of CloudFile)

    End Class

    ''' <summary>
    ''' Keyed by client code. Each list holds entries in the order addItem received them, duplicates
    ''' included.
    ''' </summary>
    Public Shared Property DownloadedItems As New Dictionary(Of String, List(Of CloudFile))

    Public Shared Sub Rebuild()
        DownloadedItems.Clear()

        IO.Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\files\downloads")
        Dim clientFolders = IO.Directory.GetDirectories(AppDomain.CurrentDomain.BaseDirectory & "\files\downloads")


        For Each dir As String In clientFolders

            ' The expected layout is downloads\<client>\<project>\<version>\*.zip, where the three
            ' parent folder names of a zip become Version, Project and ClientCode. For
            ' downloads\C01\shop\1.2\data.zip that gives Version 1.2, Project shop and ClientCode
            ' C01.
            Dim pkgs = IO.Directory.GetFiles(dir, "*.zip", IO.SearchOption.AllDirectories)

            For Each f In pkgs

                Dim packageInfo As New IO.DirectoryInfo(f)

                Dim file As New CloudFile

                If packageInfo.Parent IsNot Nothing Then

                    file.Version = packageInfo.Parent.Name

                    If packageInfo.Parent.Parent IsNot Nothing Then

                        file.Project = packageInfo.Parent.Parent.Name

                        If packageInfo.Parent.Parent.Parent IsNot Nothing Then

                            file.ClientCode = packageInfo.Parent.Parent.Parent.Name

                        Else

                            Exit For

                        End If

                    Else

                        Exit For

                    End If

                End If

                file.Name = f
                ' FileName is rebuilt as a relative path that always ends in data.zip, while Name
                ' keeps the full path of the file actually found.
                file.FileName = $"files\downloads\{file.Project}\{file.Version}\data.zip"
                file.Length = New IO.FileInfo(f).Length
                file.time = New IO.FileInfo(f).LastWriteTime
                file.userID = 1
                file.status = 0

                DownloadHistoryManager.addItem(file.ClientCode, file, 1)

            Next

        Next

        DownloadHistoryManager.Save()

    End Sub


    ''' <summary>
    ''' The entry is stored under the ClientCode argument rather than message.ClientCode, and
    ''' DownloadTime is stamped at the moment of the call.
    ''' </summary>
    Public Shared Sub addItem(ClientCode As String, message As CloudFile, status As CloudManager.CloudTransactionStatus)

        Dim download As New CloudFile With {
        .ClientCode = message.ClientCode,
        .DownloadTime = Now(),
        .id = message.id,
        .Name = message.Name,
        .Project = message.Project,
        .Version = message.Version,
        .userID = message.userID,
        .time = message.time,
        .status = message.status,
        .FileName = message.FileName}

        If DownloadedItems.ContainsKey(ClientCode) = True Then
            ' FileName is stored Base64-encoded from its UTF-8 bytes, so readers of history.json
            ' must decode it. A FileName of Nothing makes GetBytes throw here.
            download.FileName = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(download.FileName))
            DownloadedItems(ClientCode).Add(download)
        Else
            download.FileName = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(download.FileName))
            DownloadedItems.Add(ClientCode, New List(Of CloudFile))
            DownloadedItems(ClientCode).Add(download)
        End If

    End Sub

    ''' <summary>
    ''' Rewrites history.json in full from DownloadedItems, one DownloadHistory per client, creating
    ''' the folder first if needed.
    ''' </summary>
    Public Shared Sub Save()

        Dim tmp As New List(Of DownloadHistory)

        For Each client In DownloadedItems

            Dim t As New DownloadHistory With {
            .ClientCode = client.Key,
            .Items = client.Value}

            tmp.Add(t)

        Next

        Dim serialized As String

        serialized = JsonConvert.SerializeObject(tmp, Formatting.Indented)

        If IO.Directory.Exists(AppDomain.CurrentDomain.BaseDirectory & "\files\downloads\") = False Then

            IO.Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\files\downloads")

        End If

        System.IO.File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & "\files\downloads\history.json", serialized)

    End Sub


End Class
End Namespace
