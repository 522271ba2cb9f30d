' Rewrites application configuration files from key/value mappings and reads them back out,
' handing other file formats to plug-in installer scripts. Values arrive as a PayloadConfig,
' either built by PayloadParser from a mapping file or passed in. They are written into the
' appSettings and connectionStrings sections of a file opened through ConfigurationManager, then
' saved in place or to another path. When a mapping names an installer, invokeParser loads a
' plug-in assembly from the parsers folder and passes it the files and data. The shared parsers
' dictionary, filled by loadParsers or loadOnlyTheseParsers, decides which DLL each installer name
' loads from, so one of those should run before non-default plug-ins are used.
Imports System.Configuration
Imports System.Configuration.Install
Imports System.Diagnostics.Debug
Imports System.IO
Imports System.Reflection
Imports Newtonsoft
Imports Newtonsoft.Json

Namespace Management
    Public Class ConfigManager

        ''' <summary>
        ''' Maps an installer type name to the file name of the DLL in the parsers folder that
        ''' defines it. It is filled by the two load methods and read by invokeParser and
        ''' invokeParserGetConfig; names absent here fall back to the default parser DLL. Lookups
        ''' use the default case-sensitive string comparer.
        ''' </summary>
        Public Shared Property parsers As New Dictionary(Of String, String)


        ''' <summary>
        ''' Points gateway routes at the site's HTTP port. A route matches an application when its
        ''' downstream path template contains the application path, ignoring case; for example
        ''' "/orders/{everything}" matches "/Orders". Only the first downstream host of a matching
        ''' route changes. The edited JSON is shown and returned as a string, and the file on disk
        ''' is not rewritten. When the file is absent the result is the Boolean True rather than a
        ''' string.
        ''' </summary>
        Private Function updateOcelot(site As JaltavelSite)

            If IO.File.Exists("O:\_JALTAVEL\Web\Test\JaltavelApiGateway\ocelot.json") Then

                Dim body = IO.File.ReadAllText("O:\_JALTAVEL\Web\Test\JaltavelApiGateway\ocelot.json")
                ' Json.NET matches property names without regard to case when reading, so reRoutes
                ' and DownStreamHostAndPorts bind to the file's differently cased keys;
                ' serializing writes the names as declared below.
                Dim ocelotConfig As ConfigManager.Ocelot = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ConfigManager.Ocelot)(body)



                For Each app In site.Applications
                    For Each route In ocelotConfig.reRoutes
                        If route.DownstreamPathTemplate.ToLower.Contains(app.Path.ToLower) Then
                            route.DownStreamHostAndPorts(0).Port = site.HttpPort
                        End If
                    Next
                Next

                MsgBox(ocelotConfig.getJSON())
                Return ocelotConfig.getJSON

            End If

            Return True

        End Function


        ''' <summary>
        ''' Copies appSettings mappings from a mapping file into the file at sourcePath and always
        ''' saves the result at outputPath. Only keys already present change, and unknown keys are
        ''' logged. Mappings for other sections, or whose Section is cased other than "appSettings",
        ''' are ignored. Nothing here checks that files exist or catches exceptions, so failures
        ''' reach the caller.
        ''' </summary>
        Private Function updateXML(sourcePath As String, mappingFile As String, outputPath As String)

            Dim exeMap As New ExeConfigurationFileMap
            exeMap.ExeConfigFilename = sourcePath
            Dim config As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(exeMap, ConfigurationUserLevel.None)

            Dim appSettings = config.AppSettings.Settings

            Dim payParser As New PayloadParser
            Dim payCfg = payParser.loadConfig(mappingFile)

            Dim dict = appSettings.AllKeys.ToDictionary(Function(key) key, Function(key) appSettings(key).Value)


            For Each s As ConfigurationSection In config.Sections
                For Each i In payCfg.Mappings

                    If i.Section = "appSettings" Then
                        If config.AppSettings.Settings.AllKeys.Contains(i.Key) Then
                            config.AppSettings.Settings(i.Key).Value = i.Value
                        Else
                            Debugger.Log("--- ERROR --- Bad settings " & i.Key)
                        End If
                    End If


                Next
            Next

            ConfigurationManager.RefreshSection(config.AppSettings.SectionInformation.Name)

            config.SaveAs(outputPath, ConfigurationSaveMode.Minimal)


            Return True
        End Function


        ''' <summary>
        ''' Applies a mapping file to sourcePath and saves to outputPath, returning False when
        ''' either file is missing or an exception is raised. Custom mappings with an installer are
        ''' tried first, and the first plug-in that reports success ends the call with True before
        ''' any setting is touched. Otherwise existing appSettings keys are updated and connection
        ''' strings are matched by name; neither section gains new entries.
        ''' </summary>
        Private Function updateConfig(sourcePath As String, mappingFile As String, outputPath As String) As Boolean
            Dim exeMap As New ExeConfigurationFileMap
            exeMap.ExeConfigFilename = sourcePath
            Dim config As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(exeMap, ConfigurationUserLevel.None)

            If IO.File.Exists(mappingFile) Then
                Dim payParser As New PayloadParser
                Dim payCfg = payParser.loadConfig(mappingFile, True)

                If payCfg IsNot Nothing Then
                    If payCfg.CustomMappings IsNot Nothing Then

                        For Each m In payCfg.CustomMappings


                            If Not m.Installer = "" Then

                                Dim outputDir = System.IO.Path.GetDirectoryName(outputPath)
                                Dim sourceDir = System.IO.Path.GetDirectoryName(sourcePath)
                                ' A bare file name or a root path gives no usable source folder,
                                ' so the output folder serves both sides. For example, sourcePath
                                ' "web.config" with outputPath "C:\out\web.config" yields
                                ' sourceDir "" and outputDir "C:\out", so both paths become
                                ' "C:\out\" plus the mapping's file name.
                                If sourceDir = "" Or sourceDir = "\" Then
                                    sourceDir = outputDir
                                End If


                                ' The plug-in gets the same file name under the source and output
                                ' folders; a False result moves on to the next custom mapping.
                                Dim parsed = invokeParser(sourceDir + "\" + m.FileName, outputDir + "\" + m.FileName, m.Installer, payCfg)

                                If parsed Then
                                    Return True
                                End If

                            End If


                        Next


                    End If
                End If
            End If


            ' These checks follow the plug-in step, so a plug-in success returns True without
            ' sourcePath being checked.
            If Not IO.File.Exists(mappingFile) Then
                Return False
            End If

            If Not IO.File.Exists(sourcePath) Then
                Return False
            End If

            Try


                Dim appSettings = config.AppSettings.Settings

                Dim payParser As New PayloadParser
                Dim payCfg = payParser.loadConfig(mappingFile, True)

                Dim dict = appSettings.AllKeys.ToDictionary(Function(key) key, Function(key) appSettings(key).Value)


                For Each s As ConfigurationSection In config.Sections
                    For Each i In payCfg.Mappings

                        ' A missing section becomes an empty string so ToLower below cannot fail;
                        ' such a mapping then matches neither branch and is skipped.
                        If i.Section Is Nothing Then
                            i.Section = ""
                        End If


                        ' Section names compare without case here, so "AppSettings" and
                        ' "appsettings" both apply.
                        If i.Section.ToLower = "appsettings" Then
                            If config.AppSettings.Settings.AllKeys.Contains(i.Key) Then
                                config.AppSettings.Settings(i.Key).Value = i.Value
                            Else
                                Debugger.Log("--- ERROR --- Bad settings " & i.Key)
                            End If

                            'ConnectionStrings
                        ElseIf i.Section.ToLower = "connectionstrings" Then

                            Dim cnstr As ConnectionStringSettings = config.ConnectionStrings.ConnectionStrings(0)


                            For Each c In config.ConnectionStrings.ConnectionStrings
                                If Not c Is Nothing Then
                                    Debug.WriteLine(c.Name)
                                    ' Names are compared ignoring case, but the write goes through
                                    ' the collection's name indexer using the mapping's own key.
                                    If c.Name.tolower = i.Key.ToLower Then
                                        config.ConnectionStrings.ConnectionStrings(i.Key).ConnectionString = i.Value
                                        Debug.WriteLine(i.Key & " updated")
                                    End If
                                End If
                            Next


                        End If


                    Next
                Next


                ' RefreshSection drops ConfigurationManager's cached copy of each named section,
                ' so the next read through it goes back to disk.
                ConfigurationManager.RefreshSection(config.ConnectionStrings.SectionInformation.Name)
                ConfigurationManager.RefreshSection(config.AppSettings.SectionInformation.Name)

                ' Writing back to the opened file uses Save; any other output path is written with
                ' SaveAs, leaving the source file as it was.
                If sourcePath = outputPath Then
                    config.Save(ConfigurationSaveMode.Minimal)

                Else
                    config.SaveAs(outputPath, ConfigurationSaveMode.Minimal)
                End If


                ' Once the settings are saved, a top-level installer may post-process the output
                ' using the full source and output paths. Its result does not change the outcome,
                ' because True is returned either way.
                If Not payCfg.Installer = "" Then


                    If Not payCfg.Installer = "" Then
                        Dim outputDir = System.IO.Path.GetDirectoryName(outputPath)
                        Dim sourceDir = System.IO.Path.GetDirectoryName(sourcePath)
                        If sourceDir = "" Or sourceDir = "\" Then
                            sourceDir = outputDir
                        End If

                        Dim parsed = invokeParser(sourcePath, outputPath, payCfg.Installer, payCfg)

                        If parsed Then
                            Return True
                        End If

                    End If

                End If

                Return True

            Catch ex As Exception
                Debugger.Log(ex.Message)
            End Try


            ' Reached only when the Try block raised an exception, which is logged by its message.
            Return False

        End Function

        ''' <summary>
        ''' Follows the mapping-file overload but takes an already built PayloadConfig, with three
        ''' differences. A Nothing config returns True. appSettings keys missing from the file are
        ''' added rather than logged. The appSettings section is also encrypted or decrypted before
        ''' saving, according to GlobalConfiguration.EncryptConfig. Connection strings are still
        ''' only updated, never added.
        ''' </summary>
        Public Function updateConfig(sourcePath As String, cfgx As PayloadConfig, outputPath As String) As Boolean


            Dim exeMap As New ExeConfigurationFileMap
            exeMap.ExeConfigFilename = sourcePath
            Dim config As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(exeMap, ConfigurationUserLevel.None)

            If cfgx IsNot Nothing Then
                If cfgx.CustomMappings IsNot Nothing Then

                    For Each m In cfgx.CustomMappings


                        If Not m.Installer = "" Then

                            Dim outputDir = System.IO.Path.GetDirectoryName(outputPath)
                            Dim sourceDir = System.IO.Path.GetDirectoryName(sourcePath)
                            If sourceDir = "" Or sourceDir = "\" Then
                                sourceDir = outputDir
                            End If


                            Dim parsed = invokeParser(sourceDir + "\" + m.FileName, outputDir + "\" + m.FileName, m.Installer, cfgx)

                            If parsed Then
                                Return True
                            End If

                        End If


                    Next


                End If
            End If


            ' Nothing means there are no mappings to apply, and that counts as success; the
            ' custom-mapping block above already skips a Nothing config.
            If cfgx Is Nothing Then
                Return True
            End If

            If Not IO.File.Exists(sourcePath) Then
                Return False
            End If

            Try


                Dim appSettings = config.AppSettings.Settings

                Dim payParser As New PayloadParser

                Dim dict = appSettings.AllKeys.ToDictionary(Function(key) key, Function(key) appSettings(key).Value)

                Dim appSection As ConfigurationSection = config.Sections("appSettings")

                Dim ConnectionStringSection As ConfigurationSection = config.Sections("connectionStrings")

                ' Protection set on the section takes effect when the configuration is saved
                ' below. The saved appSettings are RSA-encrypted when the flag is set and plain
                ' XML otherwise, whatever the file held before.
                If GlobalConfiguration.EncryptConfig Then
                    appSection.SectionInformation.ProtectSection("RsaProtectedConfigurationProvider")

                Else
                    appSection.SectionInformation.UnprotectSection()
                End If


                For Each i In cfgx.Mappings

                    If i.Section Is Nothing Then
                        i.Section = ""
                    End If


                    ' Section is already non-null from the step above, so ToLower is safe even
                    ' though And evaluates both operands.
                    If (config.AppSettings.Settings.AllKeys.Contains(i.Key)) And (i.Section.ToLower = "appsettings") Then
                        config.AppSettings.Settings(i.Key).Value = i.Value
                        ' Values are masked as "***" in the log; only the section and key are
                        ' written out.
                        Debugger.Log("Updating config: {0} >> {1} >> {2} ", (If(i.Section Is Nothing, "NULL", i.Section)), i.Key, "***")

                    Else
                        ' An appSettings mapping whose key the file lacks becomes a new entry; for
                        ' example, a mapping for "Timeout" on a file without that key adds one.
                        If Not config.AppSettings.Settings.AllKeys.Contains(i.Key) And (i.Section.ToLower = "appsettings") Then
                            config.AppSettings.Settings.Add(i.Key, i.Value)
                            Debugger.Log("--- Adding missing config key: " & i.Key)

                        End If

                    End If
                Next


                ' Each mapping is checked against each connection string. A match needs the
                ' section to be "connectionStrings" in any case and the name to match ignoring
                ' case.
                For Each i In cfgx.Mappings

                    'ConnectionStrings

                    Dim cnstr As ConnectionStringSettings = config.ConnectionStrings.ConnectionStrings(0)

                    For Each c In config.ConnectionStrings.ConnectionStrings
                        If Not c Is Nothing Then
                            Debug.WriteLine(c.Name)
                            If (c.Name.tolower = i.Key.ToLower) And (i.Section.ToLower = "connectionstrings") Then
                                config.ConnectionStrings.ConnectionStrings(i.Key).ConnectionString = i.Value
                                Debug.WriteLine(i.Key & " updated")
                                Debugger.Log("Updating config: {0} >> {1} >> {2} ", If(i.Section Is Nothing, "NULL", i.Section), i.Key, "***")
                            End If
                        End If
                    Next

                Next

                ConfigurationManager.RefreshSection(config.ConnectionStrings.SectionInformation.Name)
                ConfigurationManager.RefreshSection(config.AppSettings.SectionInformation.Name)

                If sourcePath = outputPath Then
                    config.Save(ConfigurationSaveMode.Minimal)

                Else
                    config.SaveAs(outputPath, ConfigurationSaveMode.Minimal)
                End If


                ' A top-level installer then runs on the full source and output paths; True is
                ' returned whether or not it succeeds.
                If Not cfgx.Installer = "" Then

                    If Not cfgx.Installer = "" Then
                        Dim outputDir = System.IO.Path.GetDirectoryName(outputPath)
                        Dim sourceDir = System.IO.Path.GetDirectoryName(sourcePath)
                        If sourceDir = "" Or sourceDir = "\" Then
                            sourceDir = outputDir
                        End If

                        Dim parsed = invokeParser(sourcePath, outputPath, cfgx.Installer, cfgx)

                        If parsed Then
                            Return True
                        End If

                    End If

                End If

                Return True

            Catch ex As Exception
                Debugger.Log(ex.Message)
            End Try


            Return False

        End Function


        ''' <summary>
        ''' Builds a PayloadConfig from an existing file: each appSettings entry and each connection
        ''' string becomes a mapping, labelled with the section names updateConfig recognises, so
        ''' the result can be edited and fed back in. A missing file yields a config holding only
        ''' the name. An exception while reading is logged, and the partly filled config is still
        ''' returned.
        ''' </summary>
        Public Shared Function GetConfig(name As String, sourcePath As String, Optional Parser As String = "") As PayloadConfig
            Dim retCfg As New PayloadConfig
            retCfg.Name = name


            If Not File.Exists(sourcePath) Then
                Return retCfg
            End If


            ' Only the NLog parser option is recognised, and other parser names are ignored. It
            ' asks the plug-in named "NLogParser" to read NLog.config from the source file's
            ' folder and keeps just its custom mappings.
            If Not Parser = "" Then
                Select Case Parser.ToLower
                    Case "nlogparser"

                        Dim nlCfg = invokeParserGetConfig(IO.Path.GetDirectoryName(sourcePath) + "\NLog.config", "NLogParser")
                        If nlCfg IsNot Nothing Then
                            retCfg.CustomMappings = nlCfg.CustomMappings
                        End If


                End Select

            End If


            Dim exeMap As New ExeConfigurationFileMap
            exeMap.ExeConfigFilename = sourcePath
            Dim config As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(exeMap, ConfigurationUserLevel.None)


            Try


                Dim appSettings = config.AppSettings.Settings


                Dim payParser As New PayloadParser
                Debug.WriteLine(sourcePath)



                Dim dict = appSettings.AllKeys.ToDictionary(Function(key) key, Function(key) appSettings(key).Value)

                Dim appSection As ConfigurationSection = config.Sections("appSettings")
                Dim ConnectionStringSection As ConfigurationSection = config.Sections("connectionStrings")

                Dim lst As New List(Of PayloadConfigMap)

                For Each p In appSettings.AllKeys
                    Dim kv = appSettings.Item(p)
                    Dim itm As New PayloadConfigMap
                    itm.Key = kv.Key
                    itm.Value = kv.Value
                    itm.Section = "appSettings"
                    lst.Add(itm)
                Next

                For Each cs In config.ConnectionStrings.ConnectionStrings
                    Dim cn As ConnectionStringSettings = cs
                    Dim itm As New PayloadConfigMap
                    itm.Key = cn.Name
                    itm.Value = cn.ConnectionString
                    itm.Section = "connectionStrings"
                    lst.Add(itm)
                Next

                retCfg.Mappings = lst
                ' The file name is fixed at "Web.Config" whatever sourcePath was.
                retCfg.FileName = "Web.Config"



            Catch ex As Exception
                Debugger.Log(ex.Message)
            End Try


            Return retCfg

        End Function

        ''' <summary>
        ''' Runs a plug-in installer's UpdateConfig on the given files and returns its result, or
        ''' False when the plug-in DLL or type cannot be found. The DLL comes from the parsers
        ''' dictionary when that dictionary has an entry for the name; otherwise it is the default
        ''' parser DLL in the parsers folder under the application base directory.
        ''' </summary>
        Public Function invokeParser(sourceFile As String, destinationFile As String, parser As String, data As PayloadConfig)

            Dim dir = AppDomain.CurrentDomain.BaseDirectory
            Dim assemblyFile = dir & "parsers\WMSParser.dll"

            Dim pt As String = parser


            ' The lookup is case-sensitive, so a name cased differently from the registered type
            ' name uses the default DLL.
            If parsers.ContainsKey(parser) Then
                assemblyFile = dir & "parsers\" & parsers.Item(parser)
            End If


            If File.Exists(assemblyFile) Then
                Dim fullPath As String = Path.GetFullPath(assemblyFile)


                Debugger.Log("Parsing data with >> " & parser & " (" & assemblyFile & ")")

                ' Assembly.LoadFile needs an absolute path, which is why the path goes through
                ' GetFullPath first.
                Dim asm = Assembly.LoadFile(fullPath)
                ' GetType with ignoreCase only finds a namespace-qualified name. The loop below
                ' falls back to the simple type name, and the last matching type wins. A plug-in
                ' without that type is treated like a missing plug-in.
                Dim parserType = asm.GetType(parser, False, True)
                If parserType Is Nothing Then
                    For Each ty In asm.DefinedTypes
                        If ty.Name.ToLower = parser.ToLower Then
                            parserType = ty.AsType
                        End If
                    Next
                End If
                If parserType Is Nothing Then Return False


                ' CreateInstance by name uses the type's public parameterless constructor, and the
                ' instance is used only through IInstallScript.
                Dim script As IInstallScript = asm.CreateInstance(parserType.FullName)
                Return script.UpdateConfig(sourceFile, destinationFile, data)


            End If

            Return False


        End Function

        ''' <summary>
        ''' Resolves the plug-in the same way as invokeParser. Returns Nothing when the plug-in DLL
        ''' is missing or has no such type.
        ''' </summary>
        Public Shared Function invokeParserGetConfig(sourceFile As String, parser As String) As PayloadConfig

            Dim dir = AppDomain.CurrentDomain.BaseDirectory
            Dim assemblyFile = dir & "parsers\WMSParser.dll"

            Dim pt As String = parser


            If parsers.ContainsKey(parser) Then
                assemblyFile = dir & "parsers\" & parsers.Item(parser)
            End If


            If File.Exists(assemblyFile) Then
                Dim fullPath As String = Path.GetFullPath(assemblyFile)


                Debugger.Log("Parsing data with >> " & parser & " (" & assemblyFile & ")")

                Dim asm = Assembly.LoadFile(fullPath)
                Dim parserType = asm.GetType(parser, False, True)
                If parserType Is Nothing Then

                    For Each ty In asm.DefinedTypes
                        If ty.Name.ToLower = parser.ToLower Then
                            parserType = ty.AsType
                        End If
                    Next

                End If
                If parserType Is Nothing Then Return Nothing


                Dim script As IInstallScript = asm.CreateInstance(parserType.FullName)
                ' Only the path is passed; the plug-in decides which mappings the file yields.
                Return script.GetConfig(sourceFile)


            End If

            Return Nothing


        End Function


        ''' <summary>
        ''' Scans each DLL in the parsers folder and registers each type implementing IInstallScript
        ''' under its simple name, mapped to that DLL's file name. The dictionary is cleared first,
        ''' so earlier registrations are dropped. Each assembly is loaded into the current domain.
        ''' </summary>
        Public Shared Function loadParsers()

            parsers.Clear()

            Dim dir = AppDomain.CurrentDomain.BaseDirectory

            Debugger.Log("Loading parsers @ " & dir & "\parsers\")

            For Each f In Directory.GetFiles(dir & "\parsers\", "*.dll")
                Dim asm = Assembly.LoadFile(Path.GetFullPath(f))

                ' Types are selected across all modules of the assembly by implementing an
                ' interface named IInstallScript.
                Dim queryInstallerTypes = From p In asm.GetModules.SelectMany(Function(s) s.GetTypes())
                                          Where p.GetInterface("IInstallScript") IsNot Nothing


                For Each tx As Type In queryInstallerTypes.ToList
                    Debugger.Log(">> found ...." & tx.Name)
                    Try
                        ' The guard checks the file name, but the key added is the type name. A
                        ' type name already present makes Add throw, and the empty Catch swallows
                        ' it, so the first DLL in GetFiles order keeps a duplicated name.
                        If Not parsers.ContainsKey(Path.GetFileName(f)) Then
                            parsers.Add(tx.Name, Path.GetFileName(f))
                        End If
                    Catch ex As Exception

                    End Try

                Next
            Next
            Debugger.Log("Done loading parsers...")
            Return True
        End Function

        ''' <summary>
        ''' Runs the same scan as loadParsers but registers only types whose name equals name,
        ''' ignoring case. Afterwards only that installer resolves to its own DLL, and every other
        ''' name falls back to the default DLL.
        ''' </summary>
        Public Shared Function loadOnlyTheseParsers(name As String)
            parsers.Clear()

            Dim dir = AppDomain.CurrentDomain.BaseDirectory

            Debugger.Log("Loading parsers @ " & dir & "\parsers\")

            For Each f In Directory.GetFiles(dir & "\parsers\", "*.dll")
                Dim asm = Assembly.LoadFile(Path.GetFullPath(f))

                Dim queryInstallerTypes = From p In asm.GetModules.SelectMany(Function(s) s.GetTypes())
                                          Where (p.GetInterface("IInstallScript") IsNot Nothing) And (p.Name.ToLower = name.ToLower)


                For Each tx As Type In queryInstallerTypes.ToList
                    Debugger.Log(">> found ...." & tx.Name)
                    Try
                        If Not parsers.ContainsKey(Path.GetFileName(f)) Then
                            parsers.Add(tx.Name, Path.GetFileName(f))
                        End If
                    Catch ex As Exception

                    End Try

                Next
            Next
            Debugger.Log("Done loading parsers...")
            Return True
        End Function


        ''' <summary>
        ''' Shape of the gateway route file, used to deserialize it, edit ports and serialize it
        ''' back. Properties not declared here are not kept, so they are missing from the written
        ''' JSON.
        ''' </summary>
        Public Class Ocelot

            Public Property reRoutes As New List(Of ReRoute)
            Public Property GlobalConfiguration As New GlobalConfig


            Public Function getJSON() As String
                Return JsonConvert.SerializeObject(Me, Formatting.Indented)

            End Function

            ''' <summary>
            ''' Declares no members, so the file's global settings are read into nothing and
            ''' serialized back as an empty object.
            ''' </summary>
            Public Class GlobalConfig


            End Class

            Public Class ReRoute

                Public Property DownstreamPathTemplate As String

                Public Property DownstreamScheme As String
                Public Property DownStreamHostAndPorts As New List(Of DownstreamHostAndPortsClass)

                Public Property UpstreamPathTemplate As String
                Public Property UpstreamHttpMethod As New List(Of String)

                Public Class DownstreamHostAndPortsClass

                    Public Property Host As String
                    ''' <summary>
                    ''' Held as a string: Json.NET reads a numeric port into it and writes it back
                    ''' quoted.
                    ''' </summary>
                    Public Property Port As String


                End Class


            End Class

        End Class

    End Class
End Namespace
