Imports CommonAPI.Helpers

Namespace FileSystem
Public Class Compression
    Implements IProgressCounter

    ''' <summary>
    ''' Set by ExtractProjectToFolder to 20, which is the sum of its three Progress steps when the
    ''' extraction folder has to be created first.
    ''' </summary>
    Public Property Total As Integer Implements IProgressCounter.Total
    Private _current As Integer = 0
    ''' <summary>
    ''' Every assignment, including each increment below, raises ProgressChanged, so listeners see
    ''' every step as it happens.
    ''' </summary>
    Public Property Progress As Integer Implements IProgressCounter.Progress
        Get
            Return _current
        End Get
        Set(value As Integer)
            _current = value
            RaiseEvent ProgressChanged(Me)
        End Set
    End Property
    Private Event ProgressChanged As IProgressCounter.ProgressChangedEventHandler Implements IProgressCounter.ProgressChanged
    ''' <summary>
    ''' Returns False when the source folder is missing. It returns True only if the output file
    ''' exists after saving, without checking what the archive contains.
    ''' </summary>
    Public Shared Function CompressFolder(targetFolder As String, outputFile As String) As Boolean
        If IO.Directory.Exists(targetFolder) Then
            ' An existing output file is deleted first so the archive is built fresh rather than
            ' on top of the old file's entries.
            If IO.File.Exists(outputFile) Then
                IO.File.Delete(outputFile)
            End If
            Dim zip As New Ionic.Zip.ZipFile(outputFile)

            zip.AddDirectory(targetFolder)
            zip.Save()

            If IO.File.Exists(outputFile) Then
                Return True
            End If
        End If

        Return False

    End Function
    ''' <summary>
    ''' Unpacks the whole archive into the shared files\extracted folder under the base directory.
    ''' It then copies only the top-level *.config.json files into targetFolder, overwriting
    ''' same-named files. If either path is missing, nothing happens.
    ''' </summary>
    Sub ExtractToFolder(file As String, targetFolder As String)
        If IO.Directory.Exists(targetFolder) Then
            If IO.File.Exists(file) Then
                ' The shared folder is emptied before extraction, and the project methods below
                ' also wipe and fill it, so these calls must not overlap.
                If IO.Directory.Exists(AppDomain.CurrentDomain.BaseDirectory & "\files\extracted") Then IO.Directory.Delete(AppDomain.CurrentDomain.BaseDirectory & "\files\extracted\", True)

                Dim zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(file)
                zip.ExtractAll(AppDomain.CurrentDomain.BaseDirectory & "\files\extracted\")

                For Each config_file In IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory & "\files\extracted\", "*.config.json")

                    IO.File.Copy(config_file, targetFolder & "\" & IO.Path.GetFileName(config_file), True)
                    Debugger.Log("Overwriting config file >> " & IO.Path.GetFileName(config_file))
                Next
            End If
        End If
    End Sub
    Public Shared Function GetBaseDirectory() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function
    ''' <summary>
    ''' Extracts the archive and parses its data.json. Returns Nothing if the archive can't be read,
    ''' if data.json is absent, or if parsing yields Nothing.
    ''' </summary>
    Public Shared Function ExtractAndValidateProject(data As String, Optional targetPayload As JaltavelPayload = Nothing, Optional updateSources As Boolean = False, Optional CopyData As Boolean = False) As JaltavelPayload
        Dim dir As New IO.DirectoryInfo(IO.Path.GetDirectoryName(data))
        Dim file_data As String = IO.Path.GetFileName(data)
        Debugger.Log("------------------")
        Debugger.Log("Loading web project...")

        Try
            ' Creating the folder when it is missing lets the Delete succeed either way. Any error
            ' here is swallowed and extraction still proceeds.
            If Not IO.Directory.Exists(GetBaseDirectory() & "files\extracted") Then IO.Directory.CreateDirectory(GetBaseDirectory() & "files\extracted")
            IO.Directory.Delete(GetBaseDirectory() & "files\extracted\", True)
        Catch ex As Exception
        End Try

        Try
            Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(dir.FullName & "\" & file_data)
                zip.ExtractAll(GetBaseDirectory() & "files\extracted")
                zip.Dispose()
            End Using
        Catch ex As Exception
            Return Nothing
        End Try


        If IO.File.Exists(GetBaseDirectory() & "files\extracted\data.json") Then
            Dim parser As New PayloadParser
            Dim payload As JaltavelPayload = parser.Load(GetBaseDirectory() & "files\extracted\data.json", False, False)
            If payload IsNot Nothing Then

                ' When a targetPayload is given, the caller's object is returned instead of the
                ' parsed one. Before that, UpdateSources runs on the parsed payload, but only if
                ' either flag is set.
                If targetPayload IsNot Nothing Then
                    If updateSources Or CopyData Then
                        payload.UpdateSources(targetPayload, AppDomain.CurrentDomain.BaseDirectory & "\files\extracted", "", CopyData)
                    End If
                    Return targetPayload
                Else
                    Return payload
                End If
            End If
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Does the same extraction and parse as ExtractAndValidateProject, then copies the archive's
    ''' data subfolder to destinationFolder, reporting progress through this instance.
    ''' </summary>
    Function ExtractProjectToFolder(data As String, destinationFolder As String, filters As String) As JaltavelPayload
        Dim dir As New IO.DirectoryInfo(IO.Path.GetDirectoryName(data))
        Dim file As String = IO.Path.GetFileName(data)
        Total = 20
        Progress = 0
        Debugger.Log("------------------")
        Debugger.Log("Loading web project...")
        Try
            If Not IO.Directory.Exists(GetBaseDirectory() & "files\extracted") Then
                IO.Directory.CreateDirectory(GetBaseDirectory() & "files\extracted")
                ' This step runs only when the folder is new, so a run that finds the folder
                ' already present ends at 15 of 20.
                Progress = Progress + 5
            End If
            IO.Directory.Delete(GetBaseDirectory() & "files\extracted\", True)
        Catch ex As Exception
        End Try
        Progress = Progress + 5
        Try
            Dim zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(dir.FullName & "\" & file)
            zip.ExtractAll(GetBaseDirectory() & "files\extracted")
        Catch ex As Exception
            Return Nothing
        End Try

        Progress = Progress + 10
        If IO.File.Exists(GetBaseDirectory() & "files\extracted\data.json") Then
            Dim parser As New PayloadParser
            Dim payload As JaltavelPayload = parser.Load(GetBaseDirectory() & "files\extracted\data.json", False, False)
            If payload IsNot Nothing Then


                ' FileServices is built over the extraction root with the filters string, and only
                ' the data\ subfolder is copied out.
                Dim fs As New FileServices(GetBaseDirectory() & "files\extracted\", filters, False, False)
                fs.copyFolder(GetBaseDirectory() & "files\extracted\data\", destinationFolder, False, False)

                Return payload
            End If

        End If

        Return Nothing
    End Function

End Class
End Namespace
