' Extension methods that act on JaltavelPayload objects and their sites and services. Install,
' Uninstall and Validate look at the payload's collections in a fixed order and hand the whole
' payload to the manager for the first kind that is non-empty. UpdateSources indexes the apps of
' one payload by name and by path or executable, then repoints or refills the matching apps of
' another payload. The Map methods set each app's Source or PhysicalPath from a base folder and
' the app name.
Imports CommonAPI.Management
Imports System.Runtime.CompilerServices

Namespace Helpers
Public Module PayloadExtensions

    <Extension()>
    Public Sub Install(c As JaltavelPayload, Optional copyfiles As Boolean = False, Optional onlyNewFiles As Boolean = False, Optional configOnly As Boolean = False, Optional CleanDestinationFolder As Boolean = True)

        ' Only the first non-empty collection is acted on, so a payload with both sites and
        ' services installs only its sites.
        If c.Sites.Count > 0 Then
            Dim wm As New WebManager
            wm.InstallPackage(c, Nothing, copyfiles, onlyNewFiles, configOnly, CleanDestinationFolder)
        ElseIf c.Services.Count > 0 Then
            Dim wm As New WindowsManager
            ' Services are always installed with automatic start mode; onlyNewFiles and
            ' CleanDestinationFolder are not passed on here.
            wm.InstallPackage(c, copyfiles, configOnly, ServiceProcess.ServiceStartMode.Automatic)
        ElseIf c.WindowsApps.Count > 0 Then
            Dim dm As New DesktopManager
            dm.InstallPackage(c, copyfiles, configOnly, CleanDestinationFolder)
        ElseIf c.Applications.Count > 0 Then
            Dim dm As New DesktopManager
            dm.InstallPackage(c, copyfiles, configOnly, CleanDestinationFolder)
        End If

    End Sub

    <Extension()>
    Public Sub Uninstall(c As JaltavelPayload, Optional RemoveSite As Boolean = False)

        ' Only sites and services are handled; a payload with only desktop apps is left untouched.
        If c.Sites.Count > 0 Then
            Dim wm As New WebManager
            wm.UninstallPackage(c, RemoveSite)
        ElseIf c.Services.Count > 0 Then
            Dim wm As New WindowsManager
            wm.UninstallPackage(c)
        End If

    End Sub

    <Extension()>
    Public Sub Validate(c As JaltavelPayload)
        Debugger.Log("Project: {0}", c.Name)
        Debugger.Log("Version: {0}", c.Version)
        Debugger.Log("Modified: {0}", c.UpdatedAt)

        If c.Sites.Count > 0 Then
            Dim wm As New WebManager

            For Each s In c.Sites
                ' The check's result is appended to the message text while the name fills {0}.
                Debugger.Log("SiteExists ({0}): " & wm.doesSiteExists(s.Name), s.Name)
                For Each a In s.Applications
                    Debugger.Log("AppPoolExists ({0}): " & wm.DoesAppPoolExists(a.AppPool), a.AppPool)
                    Debugger.Log("AppInstalled ({0}): " & wm.DoesWebAppExists(s.Name, a.Name), a.Name)
                Next
            Next

        ElseIf c.Services.Count > 0 Then
            Dim wm As New WindowsManager

            For Each s In c.Services
                For Each app In s.Applications
                    ' Service apps are checked by app name alone.
                    Debugger.Log("ServiceInstalled ({0}): " & wm.CheckIsInstalled(app.Name), app.Name)
                Next
            Next

        End If


    End Sub

    <Extension()>
    Public Sub UpdateSources(src As JaltavelPayload, dst As JaltavelPayload, Optional appendToPath As String = "", Optional appName As String = "", Optional CopyData As Boolean = False)
        ' srcDict is keyed by lower-cased app name, srcDict2 by lower-cased web path or service
        ' executable; both hold web and service apps together.
        Dim srcDict As New Dictionary(Of String, JaltavelApp)
        Dim srcDict2 As New Dictionary(Of String, JaltavelApp)
        ' If either payload is Nothing, nothing is changed, not even the version.
        If Not (src Is Nothing) And Not (dst Is Nothing) Then
            dst.Version = src.Version

            For Each s As JaltavelSite In src.Sites
                For Each a As JaltavelWebApp In s.Applications


                    If Not (a.Name Is Nothing) Then
                        ' The first app seen with a key wins; for example, two sites that each
                        ' hold an app "Api" leave the first site's entry in the lookup.
                        If Not srcDict.ContainsKey(a.Name.ToLower) Then
                            srcDict.Add(a.Name.ToLower, a)
                        End If
                    End If

                    If Not (a.Path Is Nothing) Then
                        If Not srcDict2.ContainsKey(a.Path.ToLower) Then
                            srcDict2.Add(a.Path.ToLower, a)
                        End If
                    End If

                Next
            Next

            ' Service apps are added after web apps, so a web app with the same name or path takes
            ' the slot. Service names and executables are lowered without a Nothing check, so each
            ' must be set.
            For Each s In src.Services
                For Each a As JaltavelApp In s.Applications
                    If Not srcDict.ContainsKey(a.Name.ToLower) Then
                        srcDict.Add(a.Name.ToLower, a)
                    End If

                    If Not srcDict2.ContainsKey(a.Executable.ToLower) Then
                        srcDict2.Add(a.Executable.ToLower, a)
                    End If
                Next
            Next


            For Each s In dst.Sites
                For Each a In s.Applications
                    ' An empty appName means every app; otherwise only apps whose name matches it,
                    ' ignoring case, are processed.
                    If String.IsNullOrEmpty(appName) OrElse appName.ToLower = a.Name.ToLower Then
                        ' A name match is tried before a path match, and an app with neither is
                        ' left as it was.
                        If srcDict.ContainsKey(a.Name.ToLower) Then
                            If CopyData Then
                                ' Copy failures on a name match reach the caller, as on a path
                                ' match.
                                Try
                                    Dim fs As New FileSystem.FileServices(a.Source, "webFilters.json", False, False)
                                    ' The source folder is appendToPath joined with the matched
                                    ' app's Source; for example "C:\drop" and "web\api" give
                                    ' "C:\drop\web\api". A rooted Source makes Path.Combine drop
                                    ' appendToPath.
                                    fs.copyFolder(IO.Path.Combine(appendToPath, srcDict(a.Name.ToLower).Source), a.Source, False, True)
                                    Debugger.DevLog("Copying to >> {0} in WebApp {1}", a.Source, a.Name)
                                Catch ex As Exception
                                    Throw
                                End Try

                            Else
                                ' Without CopyData, no files move; only the destination's Source
                                ' is repointed.
                                a.Source = IO.Path.Combine(appendToPath, srcDict(a.Name.ToLower).Source)
                                Debugger.DevLog("Updating source >> {0} in WebApp {1}", a.Source, a.Name)
                            End If

                        ElseIf a.Path IsNot Nothing AndAlso srcDict2.ContainsKey(a.Path.ToLower) Then
                            If CopyData Then

                                Dim fs As New FileSystem.FileServices(a.Source, "webFilters.json", False, False)
                                fs.copyFolder(IO.Path.Combine(appendToPath, srcDict2(a.Path.ToLower).Source), a.Source, False, True)
                                Debugger.DevLog("Updating source >> {0} in WebApp {1}", a.Source, a.Name)
                            Else
                                a.Source = IO.Path.Combine(appendToPath, srcDict2(a.Path.ToLower).Source)
                                Debugger.DevLog("Updating source >> {0} in WebApp {1}", a.Source, a.Name)
                            End If

                        End If
                    End If


                Next
            Next

            ' Service apps follow the same pattern, with the executable as the fallback key in
            ' place of the path.
            For Each s In dst.Services
                For Each a As JaltavelServiceApp In s.Applications
                    If String.IsNullOrEmpty(appName) OrElse appName.ToLower = a.Name.ToLower Then
                        If srcDict.ContainsKey(a.Name.ToLower) Then
                            If CopyData Then
                                Try
                                    Dim fs As New FileSystem.FileServices(a.Source, "webFilters.json", False, False)
                                    ' On a name match, files go to the app's PhysicalPath, while
                                    ' FileServices is built on its Source.
                                    fs.copyFolder(IO.Path.Combine(appendToPath, srcDict(a.Name.ToLower).Source), a.PhysicalPath, False, True)
                                    Debugger.DevLog("Copying to >> {0} in SrvApp {1}", a.Source, a.Name)
                                Catch ex As Exception
                                    Throw
                                End Try

                            Else
                                a.Source = IO.Path.Combine(appendToPath, srcDict(a.Name.ToLower).Source)
                                Debugger.DevLog("Updating source >> {0} in SrvApp {1}", a.Source, a.Name)
                            End If

                        ElseIf srcDict2.ContainsKey(a.Executable.ToLower) Then
                            If CopyData Then

                                ' The executable match builds FileServices with "filters.json",
                                ' where the other branches use "webFilters.json", and copies into
                                ' Source.
                                Dim fs As New FileSystem.FileServices(a.Source, "filters.json", False, False)
                                fs.copyFolder(IO.Path.Combine(appendToPath, srcDict2(a.Executable.ToLower).Source), a.Source, False, True)
                                Debugger.DevLog("Updating source >> {0} in SrvApp {1}", a.Source, a.Name)
                            Else
                                a.Source = IO.Path.Combine(appendToPath, srcDict2(a.Executable.ToLower).Source)
                                Debugger.DevLog("Updating source >> {0} in SrvApp {1}", a.Source, a.Name)
                            End If


                        End If

                    End If


                Next
            Next

        End If
    End Sub

    <Extension()>
    Sub MapSourcePath(c As JaltavelSite, path As String)
        For Each app As JaltavelWebApp In c.Applications
            ' The path and name are joined with a literal backslash, not Path.Combine; for example
            ' "D:\src" and app "Api" give "D:\src\Api", and a trailing backslash on path gives a
            ' doubled separator.
            app.Source = path & "\" & app.Name
        Next
    End Sub

    <Extension()>
    Sub MapSourcePath(c As JaltavelService, path As String)
        For Each app As JaltavelServiceApp In c.Applications
            app.Source = path & "\" & app.Name
        Next
    End Sub

    <Extension()>
    Sub MapPhysicalPath(c As JaltavelService, path As String)
        For Each app As JaltavelServiceApp In c.Applications
            ' PhysicalPath follows the same joining rule as Source.
            app.PhysicalPath = path & "\" & app.Name
        Next
    End Sub

    <Extension()>
    Sub MapPhysicalPath(c As JaltavelSite, path As String)
        For Each app As JaltavelWebApp In c.Applications
            app.PhysicalPath = path & "\" & app.Name
        Next
    End Sub
End Module
End Namespace
