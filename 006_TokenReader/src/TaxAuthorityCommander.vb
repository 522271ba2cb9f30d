Imports System.Net.Http
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json.Linq

''' <summary>
''' Gets a token for a UID from the tax authority's token API: GET {taxCoreApiUrl}/api/token?uid=
''' over TLS with the certificate as the client certificate. The reply is {"token", "expiresAt"}.
''' A refused or failed request throws; the expiry of the last token stays for GetExpiresAt.
''' </summary>
Public Class TaxAuthorityCommander

    Private Shared expiresAt As Date?

    ''' <summary>
    ''' Uses the certificate in the current user's personal store whose name is CertificateName,
    ''' after setting PIN on its key.
    ''' </summary>
    Public Shared Function GetToken(taxCoreApiUrl As String, UID As String, CertificateName As String, PIN As String) As String
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)
        Dim certificate = store.Certificates.Cast(Of X509Certificate2)().FirstOrDefault(Function(c) c.GetNameInfo(X509NameType.SimpleName, False) = CertificateName)
        store.Close()

        SetPinForPrivateKey(certificate, PIN)

        Dim handler As New HttpClientHandler()
        If certificate IsNot Nothing Then handler.ClientCertificates.Add(certificate)
        Using client As New HttpClient(handler)
            Dim reply = JObject.Parse(client.GetStringAsync(taxCoreApiUrl.TrimEnd("/"c) & "/api/token?uid=" & Uri.EscapeDataString(UID)).GetAwaiter().GetResult())
            expiresAt = reply.Value(Of Date?)("expiresAt")
            Return reply.Value(Of String)("token")
        End Using
    End Function

    Public Shared Function GetExpiresAt() As Date?
        Return expiresAt
    End Function
End Class
