' Lets the user pick which application to update, looks up its released packages and, when a
' recent one exists, moves the hosting frame on to UpdatePage_2. Validate builds a fresh
' GlobalGUI.InstallInfo for the chosen application and calls GetFiles. GetFiles reads either the
' local download history or the cloud service and keeps only entries that fit the current process
' or OS bitness. The result is filtered and sorted newest first, then shared through
' InstallInfo.AvailableFiles and DownloadLogic.files, which the next page reads.
Imports CommonAPI
Imports CommonAPI.Management
Imports WelroVo.Core

Public Class UpdatePage_1
    Inherits Page
    Property Host As Frame
#Region "Event Handlers"
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        GlobalGUI._MainWindow.Animate(0, 0, 0)
        ' The button stays disabled while the lookup runs. Validate re-enables it only when
        ' no release in the update window was found or the server gave no list. The Loaded
        ' handler re-enables it when the page is shown again.
        btnNext.IsEnabled = False
        Try
            Validate()
        Catch ex As Exception
            Debugger.Log("** Error:  " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' In the cached branch an x86 entry needs a 32-bit process, and every other entry is kept,
    ''' including those with no platform. In the cloud branch an entry with no platform is dropped,
    ''' x64 needs a 64-bit process, and any other platform needs a 64-bit OS.
    ''' </summary>
    Public Shared Function GetFiles(fileName As String, w As WebHelper, useCached As Boolean, includeRegularOnly As Boolean) As List(Of CloudFile)
        If useCached Then
            DownloadHistoryManager.Rebuild()
            Dim t As New List(Of CloudFile)
            For Each key In DownloadHistoryManager.DownloadedItems.Values
                For Each c As CloudFile In key
                    If c.Project = fileName Then
                        If c.platform IsNot Nothing Then
                            If c.platform = "x86" Then
                                If Environment.Is64BitProcess = False Then
                                    t.Add(c)
                                End If
                            Else
                                t.Add(c)
                            End If
                        Else
                            t.Add(c)
                        End If
                    End If
                Next
            Next
            Return t
        Else
            ' An empty uid asks the service for regular releases only; otherwise the configured
            ' UID is sent along.
            Dim uid = If(includeRegularOnly, "", Core.AppConfiguration.GetInstance.UID)
            ' The "/updater" suffix is stripped from the configured service address because the
            ' request path adds it back before /api/file.
            Dim cloudFiles = w.Get(Of List(Of CloudFile))(AppConfiguration.GetInstance.CloudService.Replace("/updater", ""), "/updater/api/file?clientID=1&project=" + fileName + "&uid=" + uid, "")
            Dim l As New List(Of CloudFile)
            If cloudFiles Is Nothing Then
                ' Nothing, rather than an empty list, tells Validate that the service returned no
                ' list, and Validate reports that as a connection error.
                Return Nothing
            Else
                For Each c As CloudFile In cloudFiles
                    If c.Project = fileName Then
                        If c.platform IsNot Nothing Then
                            If c.platform = "x86" Then
                                If Environment.Is64BitProcess = False Then
                                    l.Add(c)
                                End If
                            ElseIf c.platform = "x64" Then
                                If Environment.Is64BitProcess = True Then
                                    l.Add(c)
                                End If
                            Else
                                If Environment.Is64BitOperatingSystem = True Then
                                    l.Add(c)
                                End If
                            End If
                        End If
                    End If
                Next
                Return l
            End If

        End If

    End Function

    Sub Validate()
        Dim w As WebHelper
        Dim projectName As String = ""

        Select Case appSelector.SelectedIndex
            Case 0
                w = New WebHelper(WebHelper.ProjectType.Owin, False)
                projectName = GlobalConfig.WebCoreHost
                GlobalGUI.InstallInfo = New UpdateInstructions(UpdateInstructions.ApplicationType.OwinApp)
            Case 1
                w = New WebHelper(WebHelper.ProjectType.WinService, False)
                projectName = "ZaldeVio"
                GlobalGUI.InstallInfo = New UpdateInstructions(UpdateInstructions.ApplicationType.WinService)
            Case 2
                w = New WebHelper(WebHelper.ProjectType.DesktopApp, False)
                projectName = "WelroVo-CP"
                GlobalGUI.InstallInfo = New UpdateInstructions(UpdateInstructions.ApplicationType.DesktopApp)
        End Select

        ' The checkbox value is stored in InstallInfo, so UpdatePage_2 later picks the same
        ' source, local or cloud.
        GlobalGUI.InstallInfo.UseCachedFiles = clearCacheChk.IsChecked.Value

        Dim l As List(Of CloudFile) = GetFiles(projectName, w, GlobalGUI.InstallInfo.UseCachedFiles, includeRegularOnly.IsChecked.Value)
        If l IsNot Nothing Then
            ' Entries with status 1 are removed before the list is published, so neither page
            ' offers them.
            l.RemoveAll(Function(a)
                            Return a.status = 1
                        End Function)

            ' AvailableFiles refers to this same list object, so the sort below also orders what
            ' UpdatePage_2 shows.
            GlobalGUI.InstallInfo.AvailableFiles = l
            ' Orders newest first: entries with times 5 and 3 end up as 5, then 3.
            l.Sort(Function(a, b)
                       If a.time > b.time Then
                           Return -1
                       ElseIf a.time < b.time Then
                           Return 1
                       ElseIf a.time = b.time Then
                           Return 0
                       End If
                       Return 0
                   End Function)

            Dim opened As Boolean = False
            For Each f In l
                ' The cutoff is now minus the configured span's whole days. With a 30-day span,
                ' only releases from the last 30 days count. The list is sorted, so the first
                ' entry decides.
                If f.time > DateAndTime.Now.AddDays(-Core.AppConfiguration.GetInstance().CloudUpdateTimeSpan.Days) Then
                    Core.NotificationsController.Notify("Update is available. Version " & f.version, "Update")
                    ' DownloadLogic.files and InstallInfo must be set before UpdatePage_2 is
                    ' constructed, because its constructor reads AvailableFiles.
                    DownloadLogic.files = l
                    Host.Content = New UpdatePage_2 With {.Host = Host}
                    opened = True
                    Exit For
                End If
            Next
            If Not opened Then
                btnNext.IsEnabled = True
                Core.NotificationsController.Notify("No updates available at the moment... ", "Update")
            End If
        Else
            Core.NotificationsController.Notify("Error while connecting to cloud server... ", "Update")
            btnNext.IsEnabled = True
        End If
    End Sub
#End Region

    Private Sub UpdatePage_1_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        btnNext.IsEnabled = True
    End Sub

    Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs) Handles btnBack.Click
        Host.GoBack()
    End Sub
End Class
