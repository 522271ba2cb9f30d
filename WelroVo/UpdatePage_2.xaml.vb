' Lets the user pick one of the release packages found by UpdatePage_1, downloads it, and moves to
' UpdatePage_3 when the download completes. Validate records the choice in DownloadLogic.file and
' InstallInfo.CurrentCloudFile and rebuilds the download history. It then asks a DownloadLogic
' instance to fetch the file, from the local cache first when cached files were chosen. Progress
' events drive the main window animation and a megabyte counter. Clicking the label shows the
' selected version's readme in a dialog.
Imports System.Windows.Threading
Imports CommonAPI
Imports CommonAPI.Management
Imports WelroVo.Core

Public Class UpdatePage_2
    Inherits Page
    Property Host As Frame


#Region "Event Handlers"

    Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If GlobalGUI.InstallInfo.AvailableFiles IsNot Nothing Then
            versionBox.DisplayMemberPath = "Version"
            versionBox.ItemsSource = GlobalGUI.InstallInfo.AvailableFiles
            ' Index 0 is the newest release because UpdatePage_1 sorted the list in descending
            ' time order.
            versionBox.SelectedIndex = 0
        End If

    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Validate()
    End Sub
#End Region

#Region "Methods"
    Sub Validate()
        If versionBox.SelectedItem IsNot Nothing Then
            ' Resets the animation step so a new download starts its progress from zero.
            NextAnimationPos = 0
            DownloadLogic.file = CType(versionBox.SelectedItem, CloudFile)
            GlobalGUI.InstallInfo.CurrentCloudFile = CType(versionBox.SelectedItem, CloudFile)
            UpdaterGlobals.URL_WEB = Core.AppConfiguration.GetInstance.CloudService
            ' The button stays disabled during the download. The Loaded handler enables it again.
            btnNext.IsEnabled = False
            Debugger.Log("** Update cloud URL: " & UpdaterGlobals.URL_WEB)
            Dim f As CloudFile = DownloadLogic.file
            Debugger.Log("** Cloud file is null: " & (f Is Nothing))
            If f IsNot Nothing Then
                Debugger.Log("** Creating download logic")
                Dim d As New DownloadLogic(GlobalGUI.InstallInfo.UpdateType, GlobalGUI.InstallInfo.AvailableFiles)
                Debugger.Log("** Adding download handler")
                AddHandler d.DownloadComplete, AddressOf DownloadHandler
                Debugger.Log("** Rebuilding download history")
                ' If rebuilding or saving the history fails, the error is logged and the download
                ' still goes ahead.
                Try
                    Management.DownloadHistoryManager.Rebuild()
                    Management.DownloadHistoryManager.Save()
                Catch ex As Exception
                    Debugger.Log("** Error while rebuilding download history: " & ex.Message)
                End Try

                Debugger.Log("** Successfully rebuilt download history: " & UpdaterGlobals.URL_WEB)
                If GlobalGUI.InstallInfo.UseCachedFiles = True Then
                    Debugger.Log("** Using cached files for update: " & UpdaterGlobals.URL_WEB)
                    f.FileName = f.Name
                    ' The local copy is tried first. When SyncLocal returns Nothing, the file is
                    ' downloaded from the cloud instead.
                    If d.SyncLocal(f) Is Nothing Then
                        d.Sync(f)
                    End If
                Else
                    Debugger.Log("** Trying to sync with cloud URL: " & UpdaterGlobals.URL_WEB)
                    d.Sync(f)
                End If

                AddHandler d.DownloadProgress, AddressOf ProgressHandler
            Else
                Debugger.Log("** There is a problem with loading payload")
            End If
        Else
            Core.NotificationsController.Notify("Please select version to install", "Info")
        End If

    End Sub

    Public Property NextAnimationPos As Double = 0

    Sub ProgressHandler(totalFileSize As Long?, totalBytesDownloaded As Long, progressPercentage As Double?)
        ' Runs on the page's dispatcher thread, because WPF only lets the UI thread touch the
        ' progress label and the main window.
        Dispatcher.Invoke(Sub()
                              ' r is the downloaded fraction. For 600 of 1000 bytes, r is 0.6, so
                              ' with NextAnimationPos at 0 the bar animates from 0 to 0.2. Each
                              ' event advances it at most one 0.2 step.
                              Dim r = totalBytesDownloaded / totalFileSize
                              If r > NextAnimationPos Then
                                  If NextAnimationPos > 100 Then
                                      NextAnimationPos = 100
                                  End If
                                  GlobalGUI._MainWindow.Animate(NextAnimationPos, NextAnimationPos + 0.2, 1)
                                  NextAnimationPos += 0.2
                              End If
                              ' Bytes become megabytes rounded to three decimals: 1572864 bytes
                              ' shows as 1.5.
                              progress.Content = String.Format("{0}/{1} MB downloaded...", Math.Round(totalBytesDownloaded / 1024 / 1024, 3), Math.Round(CDbl(totalFileSize / 1024 / 1024), 3))
                          End Sub)
    End Sub

    Sub DownloadHandler(status As Management.CloudManager.CloudTransactionStatus, e As CloudFile)
        ' Navigates forward whatever status the completed transaction reports.
        Host.Content = New UpdatePage_3 With {.Host = Host}
    End Sub

    Private Sub UpdatePage_2_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        btnNext.IsEnabled = True
    End Sub

    Private Sub label_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles label.MouseDown
        Try
            If versionBox.SelectedItem IsNot Nothing Then
                ' The readme is looked up for the selected version. Any exception is swallowed,
                ' and an empty result opens no window.
                Dim r = OwinManagerExtensions.GetReadmeFile(CommonAPIGlobals.OwinManager, versionBox.SelectedItem.Version)
                If Not String.IsNullOrEmpty(r) Then
                    Dim w As New ReadmeViewer
                    w.WindowStartupLocation = WindowStartupLocation.CenterScreen
                    w.console.Text = r
                    w.console.Foreground = Media.Brushes.Black
                    w.console.Background = Media.Brushes.Khaki
                    w.console.IsReadOnly = True
                    w.console.TextWrapping = TextWrapping.Wrap
                    w.console.FontSize = 16
                    w.WindowStyle = Windows.WindowStyle.SingleBorderWindow
                    w.ShowDialog()


                End If
            End If
        Catch ex As Exception

        End Try


    End Sub

#End Region

    Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs) Handles btnBack.Click
        Host.GoBack()
    End Sub
End Class
