' Holds process-wide state shared by the application: manager instances, version strings, the
' authentication flag, the token and the status object. LoadConfig reads config.json into the
' AppConfiguration singleton and makes sure it has at least one backup link. SaveConfig writes
' that same singleton back out. Both pass UseConfigEncryption, so the flag must match between a
' save and a later load. getListofCertificate reads issuer names from the current user's
' certificate store.
Imports CommonAPI
Imports WelroVo.Core
Imports System.Security.Cryptography.X509Certificates
Imports System.IO

Public Module CommonAPIGlobals

    Public Property ServiceManager As ServiceManager
    Public Property WebServiceManager As ServiceManager
    Public Property OwinManager As OwinManager
    Public Property NotificationManager As NotificationManager
    Public Property SmartCardManager As SmartCardManager
    Public Property DynamicScriptManager As DynamicScriptManager
    Public Property WelroVoSDC_Version As String = "1.0.0.0"
    Public Property WelroVoService_Version As String = "1.0.0.0"
    Public Property WelroVoHost_Version As String = "1.0.0.0"
    Friend Property IsAuthenticated As Boolean = False
    Friend Property UseConfigEncryption As Boolean = False
    ''' <summary>
    ''' Starts as a TokenInfo with an empty token and an eight-hour duration, not Nothing, so
    ''' callers can read its members before any token is issued.
    ''' </summary>
    Friend Property TaxCoreToken As TokenInfo = New TokenInfo
    Friend Property SdcStatus As System.Dynamic.ExpandoObject = Nothing

    Public Class TokenInfo
        Public Property token As String = ""
        Public Property duration As TimeSpan = TimeSpan.FromHours(8)
    End Class

    ''' <summary>
    ''' path names a folder, and "\config.json" is appended to it. The function returns the
    ''' populated singleton, or Nothing if reading or deserializing throws.
    ''' </summary>
    Public Function LoadConfig(Optional path As String = "") As WelroVo.Core.AppConfiguration

        Dim root As String = System.AppDomain.CurrentDomain.BaseDirectory

        If (Not String.IsNullOrEmpty(path)) Then root = path

        Try
            ' Deserialize fills the shared instance, which is why GetInstance must come after it
            ' rather than before.
            AppConfiguration.Deserialize(File.ReadAllText(root & "\config.json"), UseConfigEncryption)
            Dim config As AppConfiguration = AppConfiguration.GetInstance()
            ' Leaves CloudServiceBackupLinks non-null with at least one entry: a missing list is
            ' created, an empty list gets the default link, and a list that already has entries is
            ' left unchanged.
            If (Not config.CloudServiceBackupLinks Is Nothing) Then
                If (config.CloudServiceBackupLinks.Count = 0) Then
                    config.CloudServiceBackupLinks.Add("https://updates.example/updater")
                End If
            Else
                config.CloudServiceBackupLinks = New List(Of String)
                config.CloudServiceBackupLinks.Add("https://updates.example/updater")
            End If
            Return config
        Catch ex As Exception
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Always writes to the base directory, even when LoadConfig read from another folder. It logs
    ''' the error message and returns False on failure.
    ''' </summary>
    Public Function SaveConfig() As Boolean
        Dim success As Boolean = False

        Try
            File.WriteAllText(System.AppDomain.CurrentDomain.BaseDirectory & "\config.json", AppConfiguration.Serialize(UseConfigEncryption))
            success = True
        Catch ex As Exception
            CommonAPI.Debugger.Log("Error!! " & ex.Message)
        End Try

        Return success
    End Function

    ''' <summary>
    ''' With only a location, X509Store opens the current user's personal store. Issuer names are
    ''' added once per certificate, so duplicates are kept. The Finally closes the store even if
    ''' enumeration throws.
    ''' </summary>
    Public Function getListofCertificate() As List(Of String)
        Dim list As List(Of String) = New List(Of String)
        Dim store As X509Store = New X509Store(StoreLocation.CurrentUser)
        Try
            store.Open(OpenFlags.ReadOnly)
            Dim col As X509Certificate2Collection = store.Certificates
            For Each x509 As X509Certificate2 In col
                Console.WriteLine(x509.IssuerName.Name)
                list.Add(x509.IssuerName.Name)
            Next
        Finally
            store.Close()
        End Try

        Return list
    End Function

    Function GetAvailableVersions(appName As String)
        If (IO.Directory.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "\files\downloads\")) Then

        End If
    End Function

    Function SaveCloudFile(appName As String, version As String, fileName As String, updatedAt As DateTime)

    End Function

    Function GetDownloadPath(appName As String, version As String)
        Dim downloadFile As CloudFile = New CloudFile()
        downloadFile.ClientCode = 1

    End Function

End Module
