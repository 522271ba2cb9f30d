Imports CommonAPI.FileSystem
Imports Newtonsoft.Json

''' <summary>
''' The settings of config.json, shared by the control panel and the audit service. One instance
''' per process: Deserialize replaces it, GetInstance returns it.
''' </summary>
Public Class AppConfiguration

    Public Enum ui_modes
        advanced = 0
        simple = 1
    End Enum

    Private Shared _instance As AppConfiguration

    ''' <summary>
    ''' Before anything was deserialized, config.json beside the program is read as plain JSON; a
    ''' missing or unreadable file gives the defaults.
    ''' </summary>
    Public Shared Function GetInstance() As AppConfiguration
        If _instance Is Nothing Then
            Dim file = AppDomain.CurrentDomain.BaseDirectory & "\config.json"
            Try
                If IO.File.Exists(file) Then Deserialize(IO.File.ReadAllText(file), False)
            Catch ex As Exception
                CommonAPI.Debugger.Log("Error while reading config.json: " & ex.Message)
            End Try
            If _instance Is Nothing Then _instance = New AppConfiguration
        End If
        Return _instance
    End Function

    ' The key and IV CommonAPI's PayloadParser encrypts its configuration with.
    Private Shared ReadOnly Key As Byte() = Text.Encoding.UTF8.GetBytes("abcdefg_abcdefg_abcdefg_abcdefg_")
    Private Shared ReadOnly IV As Byte() = Text.Encoding.UTF8.GetBytes("abcdefg_abcdefg_")

    ''' <summary>
    ''' With encrypt, data is the AES text that Serialize(True) wrote. Throws, keeping the current
    ''' instance, when data holds no configuration.
    ''' </summary>
    Public Shared Sub Deserialize(data As String, encrypt As Boolean)
        If encrypt Then data = DecipherServices.DecryptAes(data, Key, IV)
        Dim config = JsonConvert.DeserializeObject(Of AppConfiguration)(data)
        If config Is Nothing Then Throw New InvalidDataException("No configuration in the data.")
        _instance = config
    End Sub

    Public Shared Function Serialize(encrypt As Boolean) As String
        Dim json = JsonConvert.SerializeObject(GetInstance(), Formatting.Indented)
        Return If(encrypt, DecipherServices.EncryptAes(json, Key, IV), json)
    End Function

#Region "SDC and smart card"
    Public Property UID As String = ""
    Public Property PIN As String = ""
    Public Property PAC As String = ""
    Public Property SerialNumber As String = ""
    Public Property Model As String = ""
    Public Property Manufacturer As String = ""
    Public Property CertificateName As String = ""
    ''' <summary>Non-empty selects the virtual smart card.</summary>
    Public Property SmartCardClass As String = ""
    Public Property DefaultSmartCardReader As String = ""
    Public Property LogApduCommands As Boolean = False
    ''' <summary>The PIN verification of each UID: last status word and failed attempts.</summary>
    Public Property SdcPinConfigs As New Dictionary(Of String, SdcPinConfig)
#End Region

#Region "Local services"
    Public Property ServerAddress As String = "localhost"
    ''' <summary>The control panel's own server (NotificationManager), on localhost.</summary>
    Public Property ServerPort As Integer = 7789
    Public Property WebServicePort As Integer = 7788
    ''' <summary>The web host's folder (its Audit, Invoices and Logs).</summary>
    Public Property WebServicePath As String = ""
    Public Property WebServiceName As String = ""
    ''' <summary>The audit service's folder.</summary>
    Public Property WinServicePath As String = ""
    Public Property IsWinServiceEmbedded As Boolean = False
    Public Property EmbeddedServiceRecycleInterval As TimeSpan = TimeSpan.FromHours(24)
    Public Property LaunchAsAdmin As Boolean = False
    Public Property EnableBackgroundProcess As Boolean = False
    Public Property StopServicesOnExit As Boolean = False
    Public Property Debugging As Boolean = False
#End Region

#Region "Audit service"
    Public Property Version As String = ""
    Public Property AuditInterval As TimeSpan = TimeSpan.FromMinutes(1)
    Public Property IsLocalAudit As Boolean = False
    Public Property LocalAuditPath As String = ""
    Public Property FiscalMiddleWarePath As String = ""
#End Region

#Region "Cloud"
    Public Property ClientId As Integer = 1
    Public Property CloudService As String = ""
    Public Property OverrideCloudService As Boolean = False
    Public Property CloudServiceBackupLinks As New List(Of String)
    Public Property CloudUpdateTimeSpan As TimeSpan = TimeSpan.FromDays(30)
    Public Property CloudSdcOptionsTimeSpan As TimeSpan = TimeSpan.FromMinutes(1)
    Public Property CloudSdcCommandTimeSpan As TimeSpan = TimeSpan.FromMinutes(1)
    Public Property IsRemoteControlEnabledForCP As Boolean = False

    Private _nextBackupLink As Integer = 0

    ''' <summary>
    ''' Each call returns the next backup link, starting over after the last; "" when there is
    ''' none.
    ''' </summary>
    Public Function GetNextCloudBackupLink() As String
        If CloudServiceBackupLinks Is Nothing OrElse CloudServiceBackupLinks.Count = 0 Then Return ""
        Dim link = CloudServiceBackupLinks(_nextBackupLink Mod CloudServiceBackupLinks.Count)
        _nextBackupLink = (_nextBackupLink + 1) Mod CloudServiceBackupLinks.Count
        Return link
    End Function
#End Region

#Region "Control panel"
    Public Property UserInterfaceMode As ui_modes = ui_modes.advanced
    Public Property DefaultGuiLanguage As String = ""
    Public Property InlineNotificationTimeout As Integer = 30
    Public Property IsDevMode As Boolean = False
    Public Property Reporting As Boolean = False
    Public Property JournalSplitLongNames As Boolean = False
    Public Property EnableInvoiceItemsHistory As Boolean = False
    Public Property ApplySettingsToAllUsers As Boolean = False
    Public Property UserSettings As New UserSettingsInfo
#End Region

    ''' <summary>
    ''' The user's details and the switches of the audit service's jobs. The intervals are
    ''' TimeSpan text ("00:01:00").
    ''' </summary>
    Public Class UserSettingsInfo
        Public Property EmailAddress As String = ""
        Public Property FirstName As String = ""
        Public Property LastName As String = ""
        Public Property Phone As String = ""
        Public Property Referral As String = ""
        Public Property ServiceTimerInterval As String = "00:01:00"
        Public Property SendStatusToCloudInterval As String = "00:05:00"
        Public Property RemoteCommandsCheckInterval As String = "00:01:00"
        Public Property RemoteCommandsEnabled As Boolean = False
        Public Property FiscalMiddlewareEnabled As Boolean = False
        Public Property QrCodeShortenerEnabled As Boolean = False
        Public Property CloudBackupEnabled As Boolean = False
        Public Property LogCleanerEnabled As Boolean = False
    End Class

End Class

Public Class SdcPinConfig
    Public Property lastUpdate As Date
    ''' <summary>The card's status word to the last PIN verification, e.g. "63C2".</summary>
    Public Property StatusCode As String = ""
    Public Property FailCount As Integer = 0
End Class
