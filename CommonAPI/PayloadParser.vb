Imports System.IO
Imports Newtonsoft.Json
Imports CommonAPI.FileSystem

''' <summary>
''' Reads a project's payload file, the globals whose values are substituted into its text, each
''' app's config and a source map. The globals dictionary and JaltavelGlobals are Shared, so every
''' PayloadParser instance reads and changes the same set. Load reloads that set, while loadConfig
''' reuses whatever is cached.
''' </summary>
Public Class PayloadParser
    ''' <summary>
    ''' Keyed by each entry's Name; when a name repeats, the first entry added is kept and later
    ''' ones are skipped.
    ''' </summary>
    Shared Property Globals As New Dictionary(Of String, JaltavelConfig)
    ''' <summary>
    ''' The last JaltavelGlobals that loadGlobals parsed or updateGlobals received; Refresh writes
    ''' the dictionary back into its list.
    ''' </summary>
    Shared Property JaltavelGlobals As JaltavelGlobals
    Property payload As JaltavelPayload

    ''' <summary>
    ''' Path to the project directory.
    ''' </summary>
    ''' <returns></returns>
    Property ProjectPath As String = ""

    ''' <summary>
    ''' With replaceGlobals False and entries already present, the cached JaltavelGlobals comes back
    ''' without touching disk, so a call with another path has no effect. Example: path
    ''' "data/globals.json" gives name "globals", so "data/globals.jaltavel" is read instead when it
    ''' exists in the current directory.
    ''' </summary>
    Function loadGlobals(ByVal path As String, Optional ByVal replaceGlobals As Boolean = False, Optional ByVal NoLog As Boolean = False) As JaltavelGlobals

        ' Check if we need to replace globals.
        If replaceGlobals Then
            ' Clearing first lets the new file's values win; otherwise the ContainsKey check below
            ' would keep the old ones.
            Globals.Clear()
        Else
            ' If we already loaded, just return them.
            If Globals IsNot Nothing AndAlso Globals.Count > 0 Then Return JaltavelGlobals
        End If

        Dim G As JaltavelGlobals = Nothing

        ' Get the name of the globals json file for clients and projects.
        ' It looks more personal this way.
        Dim name = System.IO.Path.GetFileNameWithoutExtension(path)

        ' The file at path must exist even when the encrypted copy is the one read.
        If System.IO.File.Exists(path) Then

            If Not NoLog Then Debugger.Log("---------------")

            ' These must equal the key and IV in saveGlobals, or a saved .jaltavel file can no
            ' longer be decrypted.
            Dim key() As Byte = System.Text.Encoding.UTF8.GetBytes("abcdefg_abcdefg_abcdefg_abcdefg_")
            Dim IV() As Byte = System.Text.Encoding.UTF8.GetBytes("abcdefg_abcdefg_")

            Dim dataString = ""

            ' Load some globals. Those might change and expand later on.
            If Not NoLog Then Debugger.Log("Trying to load globals.json")
            If System.IO.File.Exists("data/" & name & ".jaltavel") Then
                dataString = DecipherServices.DecryptAes(System.IO.File.ReadAllText("data/" & name & ".jaltavel"), key, IV)
                If Not NoLog Then Debugger.Log("Loading encrypted globals: " & name & ".jaltavel")
            Else
                dataString = System.IO.File.ReadAllText(path)
                If Not NoLog Then Debugger.Log("Loading globals: " & name & ".json")
            End If

            ' We deserialize JSON to JaltavelGlobals. With Json.NET this is real easy!
            G = JsonConvert.DeserializeObject(Of JaltavelGlobals)(dataString)

            ' JSON text of null yields Nothing and leaves the shared state as it was; malformed
            ' JSON throws out of this method, as nothing here catches it.
            If G IsNot Nothing Then
                With G
                    If Not NoLog Then Debugger.DevLog("Globals Name: " & G.Name)
                    If Not NoLog Then Debugger.DevLog("Globals Count: " & G.Globals.Count)
                    If Not NoLog Then Debugger.DevLog("Globals Client: " & G.ClientCode)
                    ' Add the globals to our global pool
                    For Each kvp In .Globals
                        If Not Globals.ContainsKey(kvp.Name) Then
                            Globals.Add(kvp.Name, kvp)
                        End If
                    Next
                End With
                JaltavelGlobals = G
            End If
            If Not NoLog Then Debugger.DevLog("---------------")
            Return G
        Else
            ' With replaceGlobals True the dictionary was already cleared, so after a missing file
            ' it stays empty while JaltavelGlobals keeps the previous object.
            If Not NoLog Then Debugger.Log("File error: " & path)
        End If

        ' Return nothing...
        Return Nothing
    End Function

    ''' <summary>
    ''' Direct method used to update globals
    ''' </summary>
    ''' <param name="e"></param>
    ''' <returns></returns>
    Public Function updateGlobals(e As JaltavelGlobals) As JaltavelGlobals
        ' Replaces the shared dictionary with e's entries, first name wins; passing Nothing
        ' empties the dictionary and leaves JaltavelGlobals unchanged. The argument is returned as
        ' is.
        If Globals IsNot Nothing Then
            Globals.Clear()
        End If
        If e IsNot Nothing Then
            With e
                ' Update the globals from the json
                For Each kvp In .Globals
                    If Not Globals.ContainsKey(kvp.Name) Then
                        Globals.Add(kvp.Name, kvp)
                    End If
                Next
            End With
            JaltavelGlobals = e
        End If
        Return e
    End Function

    ''' <summary>
    ''' Makes JaltavelGlobals.Globals mirror the dictionary, dropping entries whose name repeated.
    ''' JaltavelGlobals must have been set by an earlier load or update, or this throws
    ''' NullReferenceException. Clearing first is possible because the dictionary holds its own
    ''' references to the entries.
    ''' </summary>
    Sub Refresh()
        JaltavelGlobals.Globals.Clear()
        For Each G In Globals.Values
            JaltavelGlobals.Globals.Add(G)
        Next
    End Sub

    ''' <summary>
    ''' The test file is read only when no globals are cached; either way the current set lands in
    ''' data/globals.jaltavel, which later loads of data/globals.json then prefer.
    ''' </summary>
    Sub createTemp()
        If System.IO.File.Exists("data/glob_test.json") Then
            loadGlobals("data/glob_test.json")
            saveGlobals()
        End If
    End Sub

    ''' <summary>
    ''' Writes the dictionary as compact, encrypted JSON with a fixed Name and empty client fields.
    ''' Without a data/ directory nothing is written and no error is raised.
    ''' </summary>
    Sub saveGlobals()
        Dim key() As Byte = System.Text.Encoding.UTF8.GetBytes("abcdefg_abcdefg_abcdefg_abcdefg_")
        Dim IV() As Byte = System.Text.Encoding.UTF8.GetBytes("abcdefg_abcdefg_")

        Dim data As New JaltavelGlobals
        For Each kvp In Globals
            data.Globals.Add(kvp.Value)
        Next

        data.Name = "GlobalsTest"

        Dim json = JsonConvert.SerializeObject(data)

        If Directory.Exists("data/") Then
            File.WriteAllText("data/globals.jaltavel", DecipherServices.EncryptAes(json, key, IV))
        End If

    End Sub

    ''' <summary>
    ''' For each global, doubled backslashes are collapsed, {{Name}} becomes Value, then every
    ''' backslash is doubled again, so inserted Windows paths end up escaped. Example:
    ''' "C:\\apps\\{{root}}" with root = "D:\x" turns into "C:\apps\D:\x", then "C:\\apps\\D:\\x".
    ''' With no globals the text comes back unchanged. Having no As clause, it returns Object.
    ''' </summary>
    Function replaceGlobals(ByVal data As String)
        For Each kvp In Globals
            data = data.Replace("\\", "\")
            data = data.Replace("{{" & kvp.Value.Name & "}}", kvp.Value.Value).Replace("\", "\\")
        Next
        Return data
    End Function


#Region "Payload"
    ''' <summary>
    ''' When path does not exist nothing is read and the current payload value is returned, which
    ''' may belong to a project loaded earlier.
    ''' </summary>
    Function Load(ByVal path As String, Optional ByVal useGlobals As Boolean = False, Optional ByVal NoLog As Boolean = False) As JaltavelPayload
        If System.IO.File.Exists(path) Then
            Dim s = System.IO.File.ReadAllText(path)
            'Load the global values
            loadGlobals("data/globals.json", True, NoLog)
            'Should the globals be replaced?
            If useGlobals Then
                ' Substitution runs on the raw text before parsing, so a placeholder may sit in
                ' any string value.
                s = replaceGlobals(s)
            End If

            'Update the project path
            ProjectPath = New System.IO.DirectoryInfo(System.IO.Path.GetDirectoryName(path)).FullName

            If Not NoLog Then Debugger.Log("Loading project: " & path)
            If Not NoLog Then Debugger.Log("------------")

            ' Any exception here, including from an app's loadConfig or GetFileVersion, is logged
            ' and leaves payload Nothing.
            Try
                payload = JsonConvert.DeserializeObject(Of JaltavelPayload)(s)

                If payload IsNot Nothing Then
                    ' This keeps the full file path, while the parser's ProjectPath holds its
                    ' directory, which the loadConfig calls below resolve against; savePayload
                    ' writes back to this file only when its name ends with data.json.
                    payload.ProjectPath = path
                    With payload
                        If Not NoLog Then Debugger.Log("- Client: " & .Client)
                        If Not NoLog Then Debugger.Log("- Downloaded from: " & .RemoteUrl)
                        If Not NoLog Then Debugger.Log("- Last updated: " & .UpdatedAt)
                        If Not NoLog Then Debugger.Log("- Version: " & .Version)
                        If Not NoLog Then Debugger.Log("- Project: " & .Name)
                        If Not NoLog Then If .Sites.Count > 0 Then Debugger.Log("- Sites: " & .Sites.Count)
                        Dim AppSiteCount = 0
                        Dim ServiceSiteCount = 0

                        For Each site In .Sites
                            If Not NoLog Then Debugger.Log("- Site: " & site.Name)
                            AppSiteCount += site.Applications.Count

                            For Each app In site.Applications
                                If Not NoLog Then Debugger.Log("- WebApp: " & app.Name)
                                app.loadConfig(ProjectPath)
                            Next
                        Next

                        For Each service In .Services
                            ServiceSiteCount += service.Applications.Count
                            For Each app In service.Applications
                                If Not NoLog Then Debugger.Log("- ServiceApp: " & app.Name)
                                If Not NoLog Then Debugger.Log("- Executable: " & app.Executable)
                                app.Version = app.GetFileVersion
                                app.loadConfig(ProjectPath)
                            Next
                        Next

                    End With
                End If
            Catch ex As Exception
                If Not NoLog Then Debugger.Log("Error while loading project: " & ex.Message)
                payload = Nothing
            End Try
        End If
        If Not NoLog Then Debugger.Log("------------")
        Return payload
    End Function

    ''' <summary>
    ''' Sets the physical path of all services and their applications
    ''' </summary>
    ''' <param name="path"></param>
    Sub ForcePhysicalPath(ByVal path As String)
        ' Requires a loaded payload; sites are untouched. Example: path "D:\svc" and app "Worker"
        ' give the service "D:\svc" and the app "D:\svc\Worker".
        For Each service In payload.Services
            service.PhysicalPath = path
            For Each app In service.Applications
                app.PhysicalPath = path & "\" & app.Name
            Next
        Next
    End Sub

    Sub savePayload(data As JaltavelPayload, path As String)
        ' The target falls back from the argument to data.ProjectPath, then to
        ' GlobalConfiguration.ProjectPath.
        If String.IsNullOrEmpty(path) Then
            path = data.ProjectPath
            If String.IsNullOrEmpty(path) Then
                path = CommonAPI.GlobalConfiguration.ProjectPath
            End If
        End If

        ' Example: "C:\proj" becomes "C:\proj\data.json", while "C:\proj\data.json" stays as is;
        ' an existing file is overwritten.
        If Not path.EndsWith("data.json") Then
            path = path & "\data.json"
        End If

        File.WriteAllText(path, JsonConvert.SerializeObject(data, Formatting.Indented))
    End Sub

#End Region


#Region "Config"

    ''' <summary>
    ''' Loads the config file
    ''' Order is on this file
    ''' --common.config.json
    ''' --app.config.json
    ''' ----other settings
    ''' Only value settings is read from common, app settings will override common settings
    ''' </summary>
    ''' <param name="path">Path to the app.config.Json file</param>
    ''' <param name="useGlobals">Replace globals with their values? </param>
    ''' <returns></returns>
    Function loadConfig(path As String, Optional ByVal useGlobals As Boolean = False) As PayloadConfig
        ' Stays Nothing when path does not exist or its JSON is null.
        Dim config As PayloadConfig = Nothing

        If File.Exists(path) Then
            ' Globals load from disk only when none are cached; otherwise the set loaded earlier,
            ' such as by Load, drives substitution.
            Dim data = File.ReadAllText(path)
            'Load the global values
            loadGlobals("data/globals.json", False)

            'If we want to replace the globals, return constant
            If useGlobals Then data = replaceGlobals(data)

            config = JsonConvert.DeserializeObject(Of PayloadConfig)(data)
            'Load common configuration for every app
            If File.Exists(System.IO.Path.GetDirectoryName(path) & "\common.config.json") Then
                ' The common file sits beside the app config: "C:\proj\api\app.config.json" looks
                ' for "C:\proj\api\common.config.json". Globals are substituted into it the same
                ' way.
                Dim s = File.ReadAllText(System.IO.Path.GetDirectoryName(path) & "\common.config.json")
                'load the globals if we want
                If useGlobals Then s = replaceGlobals(s)

                Dim dConfig = JsonConvert.DeserializeObject(Of PayloadConfig)(s)
                ' Just merge the maps.
                For Each map In dConfig.Mappings
                    ' Only Mappings come from the common file; each goes through config.addMap,
                    ' which decides what happens when the app config already has that section and
                    ' key.
                    config.addMap(map.Section, map.Key, map.Value)
                Next


            End If

        End If
        Return config
    End Function

    ''' <summary>
    ''' Overwrites path with indented JSON; the directory must already exist.
    ''' </summary>
    Sub saveConfig(data As PayloadConfig, path As String)
        Debugger.Log("Saving PayloadConfig to: " & path)
        File.WriteAllText(path, JsonConvert.SerializeObject(data, Formatting.Indented))
    End Sub

#End Region

#Region "SourceMap"

    ''' <summary>
    ''' Loads the sourcemap
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    Function loadSourceMap(ByVal path As String) As SourceMap
        ' Nothing when the file is missing or holds null; unlike Load and loadConfig, no globals
        ' are substituted, and the loop only logs.
        Dim map As SourceMap = Nothing
        If File.Exists(path) Then
            Dim s = File.ReadAllText(path)
            map = JsonConvert.DeserializeObject(Of SourceMap)(s)
            If map IsNot Nothing Then
                With map
                    Debugger.Log("Client = " & .Client)
                    Debugger.Log("Sources = " & .Sources.Count)
                    Debugger.Log("MailTo = " & .ContactMail)
                    For Each source In .Sources
                        Debugger.Log("Name = " & source.Name)
                        Debugger.Log("PhysicalPath = " & source.PhysicalPath)
                        Debugger.Log("Last updated = " & source.UpdatedAt)
                    Next

                End With
            End If
        End If
        Return map
    End Function
#End Region


End Class
