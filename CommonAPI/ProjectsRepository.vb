' Builds an index of projects per client code by scanning directories for data.json files. Each
' ProjectArea pairs a scanned directory with a map from client code to lowercased project name to
' version. AddProjectArea fills that map through GetProjects before appending the area. Save then
' serializes the list of areas into repository.json inside a CommonAPI folder under the user's
' application data folder. A separate shared Items dictionary uses the same client and
' lowercased-name keys but holds whole payloads.
Imports System.IO
Imports System.ServiceProcess

Partial Public Class GlobalConfiguration

    Public Class ProjectsRepository

        Public Class ProjectArea
            ''' <summary>
            ''' AddProjectArea replaces this whole dictionary with the result of GetProjects.
            ''' </summary>
            Public Property Items As New Dictionary(Of String, Dictionary(Of String, String))
            Public Property Path As String = ""
            ''' <summary>
            ''' Keeps the first version seen for a client and project, since names are lowercased,
            ''' so "Core" then "core" leaves only the first version.
            ''' </summary>
            Public Sub AddPayload(ClientCode As String, ProjectName As String, Version As String, Path As String)
                If Items.ContainsKey(ClientCode) Then
                    If Not Items(ClientCode).ContainsKey(ProjectName.ToLower) Then
                        Items(ClientCode).Add(ProjectName.ToLower, Version)
                    Else
                        'exception already exists
                    End If
                Else
                    ' The inner dictionary is created on a client's first project so that the Add
                    ' below has a target.
                    Items.Add(ClientCode, New Dictionary(Of String, String))
                    Items(ClientCode).Add(ProjectName.ToLower, Version)
                End If
            End Sub
        End Class

        Public Property ProjectAreas As New List(Of ProjectArea)

        Public Sub AddProjectArea(ByVal path As String)
            Dim pa = New ProjectArea
            pa.Path = path
            ' Path must be assigned before scanning because GetProjects reads it; a directory that
            ' does not exist yields an empty dictionary.
            pa.Items = GetProjects(pa.Path)
            ProjectAreas.Add(pa)
        End Sub

        Public Function GetProjects(ByVal path As String) As Dictionary(Of String, Dictionary(Of String, String))
            Dim payloadUtils = New PayloadParser
            Dim projects = New Dictionary(Of String, Dictionary(Of String, String))
            If Directory.Exists(path) Then
                ' The search covers the whole subtree, so each nested folder holding a data.json
                ' contributes a project.
                Dim foundData = Directory.GetFiles(path, "data.json", SearchOption.AllDirectories)
                For Each fl In foundData
                    Dim p = payloadUtils.Load(fl, False, True)
                    ' Files for which Load returns Nothing are skipped.
                    If p IsNot Nothing Then
                        If projects.ContainsKey(JALTAVELClients.GetClientCode(p.Client)) Then
                            ' When several files give the same client and name in any letter case,
                            ' the first file in enumeration order sets the version and later ones
                            ' are ignored.
                            If Not projects(JALTAVELClients.GetClientCode(p.Client)).ContainsKey(p.Name.ToLower) Then
                                projects(JALTAVELClients.GetClientCode(p.Client)).Add(p.Name.ToLower, p.Version)
                            End If
                        Else
                            projects.Add(JALTAVELClients.GetClientCode(p.Client), New Dictionary(Of String, String))
                            projects(JALTAVELClients.GetClientCode(p.Client)).Add((p.Name.ToLower), p.Version)
                        End If
                    End If
                Next
            End If

            Return projects
        End Function

        ''' <summary>
        ''' This dictionary is shared by every repository instance, and Save does not write it; only
        ''' ProjectAreas are saved.
        ''' </summary>
        Public Shared Property Items As New Dictionary(Of String, Dictionary(Of String, JaltavelPayload))
        Public Shared Sub AddPayload(ClientCode As String, ProjectName As String, Payload As JaltavelPayload)

            If Items.ContainsKey(ClientCode) Then
                If Not Items(ClientCode).ContainsKey(ProjectName.ToLower) Then
                    Items(ClientCode).Add(ProjectName.ToLower, Payload)
                Else

                    'exception already exists
                End If
            Else
                Items.Add(ClientCode, New Dictionary(Of String, JaltavelPayload))
                Items(ClientCode).Add(ProjectName.ToLower, Payload)
            End If
        End Sub

        Private Shared Function GetAppDataPath() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        End Function
        Public Sub Save()
            Dim d = GetAppDataPath()
            ' Both branches write the same file. The else branch first creates the CommonAPI
            ' folder. Each save overwrites the previous repository.json completely.
            If Directory.Exists(d + "\CommonAPI\") Then
                Dim json As String = Helpers.JSONHelper.Serialize(Me.ProjectAreas)
                File.WriteAllText(d + "\CommonAPI\repository.json", json)
            Else
                Directory.CreateDirectory(d + "\CommonAPI\")
                Dim json As String = Helpers.JSONHelper.Serialize(Me.ProjectAreas)
                File.WriteAllText(d + "\CommonAPI\repository.json", json)
            End If

        End Sub
    End Class

End Class
