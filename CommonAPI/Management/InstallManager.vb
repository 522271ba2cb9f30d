' Tracks installed apps per client code in the shared InstalledItems dictionary and saves or loads
' it as files/downloads/installation_history.json. Unlike the download history, the path is
' relative, so it resolves against the current working directory rather than the application base
' directory. addItem changes memory only; Save must be called to persist.
Imports Newtonsoft.Json

Namespace Management
Public Class InstallManager

    Public Class InstallHistory

        Public Property ClientCode As String
        Public Property Items As New List(Of JaltavelApp)

    End Class


    Public Shared Property InstalledItems As New Dictionary(Of String, List(Of JaltavelApp))

    Public Shared Sub Rebuild()


    End Sub

    ''' <summary>
    ''' Copies the listed members of message into a fresh JaltavelApp stored under ClientCode.
    ''' Repeated calls append, so the same app can appear more than once.
    ''' </summary>
    Public Shared Sub addItem(ClientCode As String, message As JaltavelApp, status As CloudManager.CloudTransactionStatus)

        Dim app As New JaltavelApp

        app.Config = message.Config
        app.Executable = message.Executable
        app.Name = message.Name
        app.ShouldInstall = message.ShouldInstall
        app.Source = message.Source
        app.PhysicalPath = message.PhysicalPath
        app.Version = message.Version
        app.UpdatedAt = message.UpdatedAt

        If InstalledItems.ContainsKey(ClientCode) = True Then
            InstalledItems(ClientCode).Add(app)
        Else
            InstalledItems.Add(ClientCode, New List(Of JaltavelApp))
            InstalledItems(ClientCode).Add(app)
        End If

    End Sub

    Public Shared Sub Load()

        ' Nothing is loaded until Save has written installation_history.json.
        If IO.File.Exists("files/downloads/installation_history.json") Then

            Dim content = IO.File.ReadAllText("files/downloads/installation_history.json")
            Dim tmp = JsonConvert.DeserializeObject(Of List(Of InstallHistory))(content)

            ' The dictionary is cleared only once the file exists. A duplicate ClientCode in the
            ' file makes Dictionary.Add throw.
            InstallManager.InstalledItems.Clear()

            For Each client In tmp

                InstallManager.InstalledItems.Add(client.ClientCode, client.Items)

            Next

        End If

    End Sub

    Public Shared Sub Save()

        Dim tmp As New List(Of InstallHistory)

        For Each client In InstalledItems

            Dim t As New InstallHistory With {
                .ClientCode = client.Key,
                .Items = client.Value}

            tmp.Add(t)

        Next

        Dim serialized As String

        serialized = JsonConvert.SerializeObject(tmp, Formatting.Indented)

        If IO.Directory.Exists("files/downloads/") = False Then

            IO.Directory.CreateDirectory("files/downloads")

        End If


        System.IO.File.WriteAllText("files/downloads/installation_history.json", serialized)

    End Sub


End Class
End Namespace
