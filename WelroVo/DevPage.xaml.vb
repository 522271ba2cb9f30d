Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.IO
Imports System.Xml
Imports System.Dynamic
Imports System.Threading
Imports CommonAPI
Imports CommonAPI.Management
Imports Newtonsoft.Json
Imports WelroVo.Core

Public Class DevPage

    ''' <summary>
    ''' Frame that hosts this page; SaveButton_Click calls GoBack on it after a successful save, so
    ''' it must be set before the user saves.
    ''' </summary>
    Property Host As Frame

    ''' <summary>
    ''' Points the updater at the URL typed in cloudUri, then authorizes with the typed credentials
    ''' and the configured client id.
    ''' </summary>
    Private Sub LoginButton_Click(sender As Object, e As RoutedEventArgs)
        UpdaterGlobals.URL_WEB = cloudUri.Text
        Dim loginManager As New CloudManager
        ' Sets the IsAdministrator application resource from the result: a non-empty token with
        ' any status other than NoData gives True, while an empty token or NoData gives False.
        AddHandler loginManager.OnAuthorizeComplete, Sub(token, transactionStatus)
                                                         If Not String.IsNullOrEmpty(token) Then
                                                             If transactionStatus = CloudManager.CloudTransactionStatus.NoData Then
                                                                 Application.Current.Resources("IsAdministrator") = False
                                                             Else
                                                                 Application.Current.Resources("IsAdministrator") = True
                                                             End If
                                                             Debug.WriteLine(token)
                                                         Else
                                                             Application.Current.Resources("IsAdministrator") = False
                                                         End If
                                                     End Sub
        loginManager.Authorize(usrName.Text, pass.Password, AppConfiguration.GetInstance().ClientId)
        ' Runs whatever the login outcome was; UpdateStatusTest already logs its own errors, and
        ' this Try drops anything else it throws.
        Try
            UpdateStatusTest()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds the status object and sends it online. Any exception, such as a version string that
    ''' Version cannot parse, stops the send and only logs the message.
    ''' </summary>
    Sub UpdateStatusTest()
        Try
            Dim vs As Object = CommonAPIGlobals.OwinManager.GetVersion
            Dim useNewPaging As Boolean = False
            If vs IsNot Nothing Then
                Dim vers As String = vs.softwareVersion
                Dim ver As Version = New Version(vers)
                If ver >= New Version(1, 0, 2, 96) Then
                    useNewPaging = True
                End If
            End If
            Dim sdcStatus As Object = New ExpandoObject
            ' Falls back to 1 as the company id when no card info is present.
            sdcStatus.companyId = If(CommonAPIGlobals.SmartCardManager.cardInfo IsNot Nothing, CommonAPIGlobals.SmartCardManager.cardInfo.Name, 1)
            sdcStatus.clientId = AppConfiguration.GetInstance().ClientId
            sdcStatus.status = CommonAPIGlobals.OwinManager.Status
            sdcStatus.uid = AppConfiguration.GetInstance().UID
            If useNewPaging Then
                Dim stats As Object = CommonAPIGlobals.OwinManager.GetInvoiceStats()
                ' Without stats nothing is sent and SdcStatus is not updated.
                If stats Is Nothing Then
                    Return
                End If
                sdcStatus.auditsDelivered = stats.sent
                sdcStatus.auditsTotal = stats.total
                sdcStatus.auditsWaiting = stats.unsent

            Else
                ' Passes -1, -1 to GetInvoices and counts the results locally.
                Dim invoices = CommonAPIGlobals.OwinManager.GetInvoices(-1, -1)
                If invoices IsNot Nothing Then
                    ' Delivered and waiting count only invoices with this installation's UID,
                    ' split on status 4. auditsTotal counts every returned invoice, so it can
                    ' exceed their sum.
                    sdcStatus.auditsDelivered = (From inv As Object In invoices Where inv.status = 4 And inv.uid = AppConfiguration.GetInstance().UID).Count()
                    sdcStatus.auditsWaiting = (From inv As Object In invoices Where inv.status <> 4 And inv.uid = AppConfiguration.GetInstance().UID).Count()
                    sdcStatus.auditsTotal = invoices.Count
                End If
            End If
            If vs IsNot Nothing Then
                sdcStatus.softwareVersion = vs.softwareVersion
            Else
                ' Fixed version string used when the service returned no version object.
                sdcStatus.softwareVersion = "1.0.3.0"
            End If
            ' The global holds a reference to this ExpandoObject, so the members added below also
            ' appear in CommonAPIGlobals.SdcStatus.
            CommonAPIGlobals.SdcStatus = sdcStatus
            sdcStatus.componentInfo = GetComponentsVersionInfo()
            sdcStatus.isAuditRunning = CommonAPIGlobals.ServiceManager.Status
            sdcStatus.isSdcRunning = CommonAPIGlobals.OwinManager.Status
            sdcStatus.isNotificationsRunning = CommonAPIGlobals.NotificationManager.Status

            Dim responseUpd = CommonAPIGlobals.OwinManager.UpdateSdcStatusOnline(sdcStatus)
            CommonAPI.Debugger.Log(JsonConvert.SerializeObject(sdcStatus, Newtonsoft.Json.Formatting.Indented))
        Catch ex As Exception
            CommonAPI.Debugger.Log(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Collects version details for five component files. The service executable comes from the
    ''' configured service path and the rest from the application base directory. Any exception
    ''' makes the whole result Nothing instead of a partial model.
    ''' </summary>
    Private Function GetComponentsVersionInfo() As ExpandoObject
        Dim model As Object = New ExpandoObject

        Try
            model.auditVersion = GetVersionInfo(AppConfiguration.GetInstance.WinServicePath + "\ZaldeVio.exe")
            model.coreVersion = GetVersionInfo(System.AppDomain.CurrentDomain.BaseDirectory & "\WelroVo.Core.dll")
            model.tokenVersion = GetVersionInfo(System.AppDomain.CurrentDomain.BaseDirectory & "\TokenReader.dll")
            model.commonApiVersion = GetVersionInfo(System.AppDomain.CurrentDomain.BaseDirectory & "\CommonApi.dll")
            model.cpVersion = GetVersionInfo(System.AppDomain.CurrentDomain.BaseDirectory & "\WelroVo-CP.exe")
            Return model

        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Function GetVersionInfo(app As String) As ExpandoObject
        Dim model As Object = New ExpandoObject
        If IO.Directory.Exists(IO.Path.GetDirectoryName(app)) Then
            If IO.File.Exists(app) Then
                Dim f As FileVersionInfo = FileVersionInfo.GetVersionInfo(app)
                If f IsNot Nothing Then
                    model.fileVersion = f.FileVersion.ToString
                    model.productName = f.ProductName
                    model.companyName = f.CompanyName
                    model.fileName = IO.Path.GetFileName(app)
                    Return model
                End If
            End If
        End If
        model.productName = "Unavailable"
        model.companyName = "Unavailable"
        model.fileVersion = "0.0.0.0"
        model.fileName = IO.Path.GetFileName(app)
        Return model
    End Function
    ''' <summary>
    ''' Copies the control values into the configuration, saves it, and returns to the previous page
    ''' only if no exception occurred.
    ''' </summary>
    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        CommonAPIGlobals.UseConfigEncryption = encryptFiles.IsChecked
        ' Index 0 of cardClass means "Custom", which the code treats as a virtual card. Any other
        ' index stores an empty class.
        AppConfiguration.GetInstance().SmartCardClass = If(cardClass.SelectedIndex = 0, "Custom", "")
        If AppConfiguration.GetInstance().SmartCardClass <> "" Then
            WelroVo.Core.NotificationsController.Notify("Now using virtual smart card", "Info")
        End If
        GlobalConfiguration.EncryptConfig = CommonAPIGlobals.UseConfigEncryption
        Application.Current.Resources("IsUsingVirtualCard") = cardClass.SelectedIndex = 0
        Try

            ' The configuration is reloaded here, so the fields below are assigned after the
            ' reload, and SmartCardClass is set again, so that the values from the controls are
            ' what SaveConfig writes.
            CommonAPIGlobals.LoadConfig("")

            AppConfiguration.GetInstance().SmartCardClass = If(cardClass.SelectedIndex = 0, "Custom", "")
            AppConfiguration.GetInstance().Debugging = debuggerCheck.IsChecked

            If Not String.IsNullOrEmpty(cloudUri.Text) Then
                AppConfiguration.GetInstance().CloudService = cloudUri.Text
                OwinManagerExtensions.CurrentControlPanelCloudServer = cloudUri.Text
            End If
            AppConfiguration.GetInstance().IsRemoteControlEnabledForCP = RemoteCommandsEnabledForCP.IsChecked
            ' VB turns the text into a Double of seconds, and the TimeSpan is stored as a string:
            ' "90" becomes "00:01:30", which DevPage_Loaded shows as 90 again.
            AppConfiguration.GetInstance().UserSettings.ServiceTimerInterval = TimeSpan.FromSeconds(winServiceInterval.Text).ToString()
            AppConfiguration.GetInstance().UserSettings.RemoteCommandsCheckInterval = TimeSpan.FromSeconds(RemoteCommandsCheckInterval.Text).ToString()
            AppConfiguration.GetInstance().UserSettings.RemoteCommandsEnabled = RemoteCommandsEnabled.IsChecked
            ' Always stored as False, whatever the page shows.
            AppConfiguration.GetInstance().UserSettings.FiscalMiddlewareEnabled = False
            AppConfiguration.GetInstance().UserSettings.QrCodeShortenerEnabled = QrCodeShortenerEnabled.IsChecked
            AppConfiguration.GetInstance().LaunchAsAdmin = launchAsAdmin.IsChecked
            AppConfiguration.GetInstance().IsWinServiceEmbedded = useEmbeddedServices.IsChecked
            AppConfiguration.GetInstance.UserSettings.CloudBackupEnabled = cloudBackupChk.IsChecked
            AppConfiguration.GetInstance.LogApduCommands = logApduCommands.IsChecked
            AppConfiguration.GetInstance.JournalSplitLongNames = JournalSplitLongNames.IsChecked
            ' This value is in hours, not seconds: "2" gives a two-hour interval.
            AppConfiguration.GetInstance.EmbeddedServiceRecycleInterval = TimeSpan.FromHours(embeddedServiceRecycleTime.Text)
            AppConfiguration.GetInstance.UserSettings.SendStatusToCloudInterval = TimeSpan.FromSeconds(SendStatusToCloudInterval.Text).ToString()
            ' The options and command intervals both come from the same SdcOptionsCheckInterval
            ' box.
            AppConfiguration.GetInstance.CloudSdcOptionsTimeSpan = TimeSpan.FromSeconds(SdcOptionsCheckInterval.Text)
            AppConfiguration.GetInstance.CloudSdcCommandTimeSpan = TimeSpan.FromSeconds(SdcOptionsCheckInterval.Text)
            AppConfiguration.GetInstance().OverrideCloudService = OverrideCloudService.IsChecked
            AppConfiguration.GetInstance().UserSettings.LogCleanerEnabled = logCleaner.IsChecked
            AppConfiguration.GetInstance.IsDevMode = isDevMode.IsChecked
            AppConfiguration.GetInstance().DefaultSmartCardReader = defaultCardReader.Text
            AppConfiguration.GetInstance.DefaultGuiLanguage = languageSelector.Text
            AppConfiguration.GetInstance.EnableBackgroundProcess = backgroundWorkerEnabled.IsChecked
            AppConfiguration.GetInstance.ApplySettingsToAllUsers = ApplySettingsToAllUsers.IsChecked
            AppConfiguration.GetInstance.StopServicesOnExit = autoShutdownServices.IsChecked
            AppConfiguration.GetInstance.EnableInvoiceItemsHistory = EnableInvoiceItemsHistory.IsChecked
            AppConfiguration.GetInstance().Reporting = enableReports.IsChecked
            Try
                ' Looks for src\Localization_<language>.xaml under the base directory. When it is
                ' found, the dictionary is merged into the application resources, and WPF then
                ' resolves its keys ahead of dictionaries merged earlier. Load errors are ignored.
                If (System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "\src\" & "Localization_" & languageSelector.Text & ".xaml")) Then
                    Dim rd As ResourceDictionary = XamlReader.Load(XmlReader.Create(System.AppDomain.CurrentDomain.BaseDirectory & "\src\" & "Localization_" & languageSelector.Text & ".xaml"))

                    Application.Current.Resources.MergedDictionaries.Add(rd)
                End If
            Catch ex As Exception

            End Try


            Try
                ' An empty box stores 1. If the conversion throws, the previous ClientId stays and
                ' the save goes on.
                AppConfiguration.GetInstance().ClientId = If(Not String.IsNullOrEmpty(clientId.Text), clientId.Text, 1)
            Catch ex As Exception

            End Try

            ' Order: persist the configuration, tell a running service to refresh its language,
            ' then reload theme files.
            CommonAPIGlobals.SaveConfig()
            UpdateServiceConfig()
            Initializer.LoadThemeFiles()
        Catch ex As Exception
            ' A value that does not read (e.g. an interval that is not a number) keeps the page open.
            NotificationsController.Notify("Error while saving settings: " & ex.Message, "Error", NotificationsController.NotificationIcon.Error)
            Return
        End Try
        Host.GoBack()

    End Sub
    ''' <summary>
    ''' Converts Latin text to Serbian Cyrillic by applying String.Replace for each index of four
    ''' parallel 32-entry arrays, first the uppercase pair and then the lowercase pair. Each
    ''' replacement sees the output of the earlier ones, so array order decides the result. For
    ''' example "Beograd" becomes "Београд". Characters with no entry pass through unchanged.
    ''' </summary>
    Public Shared Function Translit(ByVal str As String) As String
        Dim latinUpper As String() = {"A", "B", "V", "G", "D", "Đ", "E", "Ž", "Z", "I", "J", "K", "L", "Lј", "M", "N", "Nj", "O", "P", "R", "S", "T", "C", "Ć", "Č", "U", "F", "H", "C", "Č", "Dž", "Š"}
        Dim latinLower As String() = {"a", "b", "v", "g", "d", "đ", "e", "ž", "z", "i", "j", "k", "l", "lј", "m", "n", "nj", "o", "p", "r", "s", "t", "c", "ć", "č", "u", "f", "h", "c", "č", "dž", "š"}

        Dim cyrillicUpper As String() = {"А", "Б", "В", "Г", "Д", "Ђ", "Е", "Ж", "З", "И", "Ј", "К", "Л", "Љ", "М", "Н", "Њ", "О", "П", "Р", "С", "Т", "Ц", "Ћ", "Ч", "У", "Ф", "Х", "Ц", "Ч", "Џ", "Ш"}
        Dim cyrillicLower As String() = {"а", "б", "в", "г", "д", "ђ", "е", "ж", "з", "и", "ј", "к", "л", "љ", "м", "н", "њ", "о", "п", "р", "с", "т", "ц", "ћ", "ч", "у", "ф", "х", "ц", "ч", "џ", "ш"}

        For i As Integer = 0 To latinLower.Length - 1
            str = str.Replace(latinUpper(i), cyrillicUpper(i))
            str = str.Replace(latinLower(i), cyrillicLower(i))
        Next
        Return str
    End Function

    ''' <summary>
    ''' Runs on a background thread so the UI does not wait for the service. Because IsBackground is
    ''' set, the thread does not keep the process alive at exit. The language command is sent only
    ''' when a service manager exists and reports Running.
    ''' </summary>
    Public Shared Sub UpdateServiceConfig()
        Dim t As New Thread(Sub()
                                If (CommonAPIGlobals.ServiceManager IsNot Nothing) Then
                                    If CommonAPIGlobals.ServiceManager.Status = ServiceStatus.Running Then
                                        CommonAPIGlobals.ServiceManager.SendCommand(ZaldeVio.SDCInternalCommands.SetSdcLanguage)
                                    End If
                                End If
                            End Sub)
        t.IsBackground = True
        t.Start()

    End Sub

    ''' <summary>
    ''' Fills the controls from the configuration and loads it first if the UID is empty. Each Try
    ''' block skips its remaining assignments after the first failure, and the controls it skipped
    ''' keep their XAML defaults.
    ''' </summary>
    Private Sub DevPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        winServiceInterval.Items.Clear()
        Try
            ' Shows the control panel file's ProductVersion with a "v" prefix. A missing file
            ' leaves the label unchanged.
            versionInfoLabel.Content = "v" & FileVersionInfo.GetVersionInfo(System.AppDomain.CurrentDomain.BaseDirectory & "\WelroVo-CP.exe").ProductVersion.ToString

        Catch ex As Exception
        End Try
        EnableInvoiceItemsHistory.IsEnabled = True
        If AppConfiguration.GetInstance().UID = "" Then
            CommonAPIGlobals.LoadConfig("")
        End If
        If AppConfiguration.GetInstance().Debugging Then
            debuggerCheck.IsChecked = AppConfiguration.GetInstance().Debugging
        End If
        If Not String.IsNullOrEmpty(AppConfiguration.GetInstance().CloudService) Then
            cloudUri.Text = AppConfiguration.GetInstance().CloudService
        End If
        If Not String.IsNullOrEmpty(AppConfiguration.GetInstance().SmartCardClass) Then
            cardClass.SelectedIndex = 0
        Else
            cardClass.SelectedIndex = 1
        End If

        Try
            launchAsAdmin.IsChecked = AppConfiguration.GetInstance().LaunchAsAdmin
            useEmbeddedServices.IsChecked = AppConfiguration.GetInstance().IsWinServiceEmbedded
            ' Shown as total hours, which matches how SaveButton_Click reads this box.
            embeddedServiceRecycleTime.Text = AppConfiguration.GetInstance().EmbeddedServiceRecycleInterval.TotalHours
        Catch ex As Exception
        End Try

        Try
            If AppConfiguration.GetInstance().IsRemoteControlEnabledForCP Then
                RemoteCommandsEnabledForCP.IsChecked = AppConfiguration.GetInstance().IsRemoteControlEnabledForCP
            Else
                RemoteCommandsEnabledForCP.IsChecked = False
            End If
        Catch ex As Exception
        End Try

        isDevMode.IsChecked = AppConfiguration.GetInstance().IsDevMode
        autoShutdownServices.IsChecked = AppConfiguration.GetInstance().StopServicesOnExit
        enableReports.IsChecked = AppConfiguration.GetInstance().Reporting


        Try
            EnableInvoiceItemsHistory.IsChecked = AppConfiguration.GetInstance().EnableInvoiceItemsHistory
            SdcOptionsCheckInterval.Text = AppConfiguration.GetInstance.CloudSdcOptionsTimeSpan.TotalSeconds


            ' In VB, a String compared with Nothing is treated as compared with "", so empty
            ' strings are skipped. The stored TimeSpan text, for example "00:01:30", is shown as
            ' seconds (90).
            If AppConfiguration.GetInstance.UserSettings.ServiceTimerInterval <> Nothing Then
                winServiceInterval.Text = TimeSpan.Parse(AppConfiguration.GetInstance.UserSettings.ServiceTimerInterval).TotalSeconds

            End If
            If AppConfiguration.GetInstance.UserSettings.SendStatusToCloudInterval <> Nothing Then
                SendStatusToCloudInterval.Text = TimeSpan.Parse(AppConfiguration.GetInstance.UserSettings.SendStatusToCloudInterval).TotalSeconds

            End If

            If AppConfiguration.GetInstance.UserSettings.RemoteCommandsCheckInterval <> Nothing Then
                RemoteCommandsCheckInterval.Text = TimeSpan.Parse(AppConfiguration.GetInstance.UserSettings.RemoteCommandsCheckInterval).TotalSeconds
            End If
            ' For a Boolean, "<> Nothing" means "<> False", so only True values are copied, and a
            ' False setting leaves the checkbox in its default state.
            If AppConfiguration.GetInstance.UserSettings.RemoteCommandsEnabled <> Nothing Then
                Me.RemoteCommandsEnabled.IsChecked = AppConfiguration.GetInstance.UserSettings.RemoteCommandsEnabled
            End If

            If AppConfiguration.GetInstance.UserSettings.CloudBackupEnabled <> Nothing Then
                Me.cloudBackupChk.IsChecked = AppConfiguration.GetInstance.UserSettings.CloudBackupEnabled
            End If
            If AppConfiguration.GetInstance.UserSettings.QrCodeShortenerEnabled <> Nothing Then
                Me.QrCodeShortenerEnabled.IsChecked = AppConfiguration.GetInstance.UserSettings.QrCodeShortenerEnabled
            End If

            backgroundWorkerEnabled.IsChecked = AppConfiguration.GetInstance.EnableBackgroundProcess
            logApduCommands.IsChecked = AppConfiguration.GetInstance.LogApduCommands
            ApplySettingsToAllUsers.IsChecked = AppConfiguration.GetInstance.ApplySettingsToAllUsers
            clientId.Text = AppConfiguration.GetInstance().ClientId
            OverrideCloudService.IsChecked = AppConfiguration.GetInstance().OverrideCloudService
            defaultCardReader.Text = AppConfiguration.GetInstance().DefaultSmartCardReader
            defaultCardReader.IsEditable = True
            Try
                languageSelector.Items.Clear()
                ' Builds the language list from file names: "Localization_en.xaml" becomes "en",
                ' which is the form SaveButton_Click uses to rebuild the path.
                For Each f As String In Directory.GetFiles(System.AppDomain.CurrentDomain.BaseDirectory & "\src\", "Localization*.xaml")
                    Dim lang As String = Path.GetFileNameWithoutExtension(f)
                    lang = lang.Replace("Localization_", "")
                    languageSelector.Items.Add(lang)
                Next
                If AppConfiguration.GetInstance().DefaultGuiLanguage <> Nothing Then
                    languageSelector.SelectedItem = AppConfiguration.GetInstance().DefaultGuiLanguage
                End If
                JournalSplitLongNames.IsChecked = AppConfiguration.GetInstance().JournalSplitLongNames
                If AppConfiguration.GetInstance.UserSettings.LogCleanerEnabled <> Nothing Then
                    logCleaner.IsChecked = AppConfiguration.GetInstance.UserSettings.LogCleanerEnabled
                End If
            Catch ex As Exception

            End Try

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Handler for the checkbox's Checked event; it does nothing, so the checkbox only matters when
    ''' SaveButton_Click reads it.
    ''' </summary>
    Private Sub RemoteCommandsEnabled_Checked(sender As Object, e As RoutedEventArgs) Handles RemoteCommandsEnabled.Checked

    End Sub

    ''' <summary>
    ''' Replaces the reader list with the readers reported by a new fixture and keeps the box
    ''' editable for typed names. Nothing changes when no smart card manager exists.
    ''' </summary>
    Private Sub btnFindCardReaders_Click(sender As Object, e As RoutedEventArgs)
        If CommonAPIGlobals.SmartCardManager IsNot Nothing Then

            Dim fixture = New ESDCFixture

            defaultCardReader.Items.Clear()
            For Each r As String In fixture.GetAvailableReaders()
                defaultCardReader.Items.Add(r)
            Next

            defaultCardReader.IsEnabled = True
            defaultCardReader.IsEditable = True
        End If


    End Sub

End Class
