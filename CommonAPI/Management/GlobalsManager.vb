' Holds per-client, per-project sets of named global values in memory and saves them to
' data\globals_repository.json under the application base directory, optionally encrypted. Entries
' are keyed by the client code as given and the lower-cased project name, so project lookups
' ignore case and client lookups do not. SetGlobal and GetGlobal read and write single values, and
' Add replaces a whole set. Import and Export move the repository to and from the file through
' DecryptData and EncryptData. Import clears the repository, so it should run before SetGlobal if
' earlier values are to be kept.
Imports CommonAPI.FileSystem
Imports Newtonsoft.Json

Namespace Management
Public Class GlobalsManager

    Public Class ExportableGlobalsDictionary

        Public Class ExportableGlobalsProjects

            Public Property Client As String
            Public Property Projects As New List(Of JaltavelGlobals)

        End Class

        Public Property Projects As List(Of ExportableGlobalsProjects)

        ''' <summary>
        ''' Each repository entry becomes its own group holding one JaltavelGlobals. A client with three
        ''' projects therefore appears three times, not once.
        ''' </summary>
        Public Sub New(list As Dictionary(Of KeyValuePair(Of String, String), JaltavelGlobals))

            Projects = New List(Of ExportableGlobalsProjects)

            For Each item In list

                Dim tmp As New ExportableGlobalsProjects

                tmp.Projects.Add(item.Value)

                tmp.Client = item.Key.Key

                Me.Projects.Add(tmp)

            Next

        End Sub

    End Class

    ''' <summary>
    ''' The key is (client code, lower-cased project name). Every lookup below rebuilds the same
    ''' pair, so a project name must be lower-cased before it is used as a key.
    ''' </summary>
    Private Property LocalRepository As New Dictionary(Of KeyValuePair(Of String, String), JaltavelGlobals)

    Public Property UseEncryption As Boolean = False

    Private Property EncryptionKey As String = "<ENCRYPTION-KEY>"


    Public Property EncryptionIV As String = "<AES-IV-16BYTES>"

    Private _IV As String = ""

    ''' <summary>
    ''' Set the Value of a property
    ''' </summary>
    Public Function SetGlobal(ClientCode As String, Project As String, Key As String, Value As String) As Boolean

        ' Creates an empty set when none exists, then matches Key case-insensitively against
        ' existing names. Every match is overwritten, and a new entry keeps the caller's Key
        ' casing. SetGlobal("C1","Web","Port","80") followed by SetGlobal("C1","WEB","PORT","81")
        ' leaves one entry named Port with value 81. Returns False on every path.
        If Not HasGlobals(ClientCode, Project) Then

            ' Only the dictionary key is lower-cased; JaltavelGlobals.Project keeps the caller's
            ' casing.
            Me.Add(ClientCode, Project.ToLower, New JaltavelGlobals With {.Client = ClientCode, .Project = Project, .Name = ""})

        End If

        If HasGlobals(ClientCode, Project) Then

            Dim obj As New KeyValuePair(Of String, String)(ClientCode, Project.ToLower)

            If LocalRepository.ContainsKey(obj) Then

                Dim prop = LocalRepository(obj).Globals.Where(Function(e) e.Name.ToLower = Key.ToLower)

                If prop.Count > 0 Then

                    For Each p In prop

                        p.Value = Value

                    Next

                Else

                    LocalRepository(obj).Globals.Add(New JaltavelConfig With {.Name = Key, .Value = Value})

                End If

            End If

        End If

        Return False

    End Function

    ''' <summary>
    ''' Get the value of a property
    ''' </summary>
    Public Function GetGlobal(ClientCode As String, Project As String, Key As String) As String

        ' Returns Nothing when the client and project have no set, or when no name matches Key
        ' case-insensitively. With several case-variant names, the first in list order wins.
        If HasGlobals(ClientCode, Project) Then

            Dim obj As New KeyValuePair(Of String, String)(ClientCode, Project.ToLower)

            If LocalRepository.ContainsKey(obj) Then

                Dim item = LocalRepository(obj).Globals.FirstOrDefault(Function(e) e.Name.ToLower = Key.ToLower)

                If item IsNot Nothing Then

                    Return item.Value

                End If

            End If


        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Replaces any existing set for the same client and lower-cased project outright, without
    ''' merging values. The globals object's own Client and Project are not checked against the key.
    ''' </summary>
    Public Sub Add(clientCode As String, projectName As String, globals As JaltavelGlobals)

        Dim obj As New KeyValuePair(Of String, String)(clientCode, projectName.ToLower)

        If LocalRepository.ContainsKey(obj) Then

            LocalRepository(obj) = globals

        Else

            LocalRepository.Add(obj, globals)

        End If

    End Sub

    Function HasGlobals(ClientCode As String, ProjectName As String)

        Dim obj As New KeyValuePair(Of String, String)(ClientCode, ProjectName.ToLower)

        If LocalRepository.ContainsKey(obj) Then

            Return True

        Else

            Return False

        End If

    End Function

    ''' <summary>
    ''' Clears the repository first, so a missing file leaves it empty. The file is read from the
    ''' base directory, where Export writes it, whatever the working directory. UseEncryption must
    ''' match how the file was written.
    ''' </summary>
    Public Sub Import()

        LocalRepository.Clear()

        If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\data\globals_repository.json") Then

            Dim content As String = IO.File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory & "\data\globals_repository.json")
            Dim repos = JsonConvert.DeserializeObject(Of List(Of JaltavelGlobals))(DecryptData(content))

            If Not repos Is Nothing Then

                For Each repo In repos

                    ' Entries lacking a Client or Project are skipped. The others are re-keyed
                    ' from their own Client and Project fields, so a set stored through Add under
                    ' a different project name comes back under the name inside it.
                    If repo.Client IsNot Nothing And repo.Project IsNot Nothing Then

                        Me.Add(repo.Client, repo.Project, repo)

                    End If

                Next

            Else

                ' If the content deserializes to nothing, the repository stays empty after the
                ' message box.
                MsgBox("Error")

            End If

        End If

    End Sub

    ''' <summary>
    ''' Writes only the values, not the keys, which is why Import rebuilds the keys from each
    ''' JaltavelGlobals. The whole file is replaced on each call.
    ''' </summary>
    Public Sub Export()

        Dim tmp As New List(Of JaltavelGlobals)

        For Each item In LocalRepository.Values

            tmp.Add(item)

        Next

        Dim serial As String = JsonConvert.SerializeObject(tmp, Formatting.Indented)

        IO.File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & "\data\globals_repository.json", EncryptData(serial))

    End Sub

    Public Sub Clear()

        LocalRepository.Clear()

    End Sub


    ''' <summary>
    ''' Both helpers convert EncryptionKey and EncryptionIV to bytes with UTF-8 on every call. When
    ''' UseEncryption is False they pass the text straight through, so the file is plain JSON in
    ''' that case.
    ''' </summary>
    Private Function DecryptData(str As String) As String

        If _UseEncryption = True Then
            Dim encryptionKey = Text.Encoding.UTF8.GetBytes(_EncryptionKey)
            Dim encryptionIV = Text.Encoding.UTF8.GetBytes(_EncryptionIV)
            Return DecipherServices.DecryptAes(str, encryptionKey, encryptionIV)
        Else
            Return str
        End If

    End Function

    Private Function EncryptData(str As String)

        If _UseEncryption = True Then
            Dim encryptionKey = Text.Encoding.UTF8.GetBytes(_EncryptionKey)
            Dim encryptionIV = Text.Encoding.UTF8.GetBytes(_EncryptionIV)
            Return DecipherServices.EncryptAes(str, encryptionKey, encryptionIV)
        Else
            Return str
        End If

    End Function

End Class
End Namespace
