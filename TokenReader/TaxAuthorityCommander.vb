Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json.Linq

''' <summary>
''' Gets a token for a UID from the tax authority's token API: GET {taxCoreApiUrl}/api/token?uid=
''' over TLS with the certificate as the client certificate. The reply is {"token", "expiresAt"}.
''' A refused or failed request throws a WebException, which can cross into the caller's
''' domain; the expiry of the last token stays for GetExpiresAt.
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

        Dim request = DirectCast(WebRequest.Create(taxCoreApiUrl.TrimEnd("/"c) & "/api/token?uid=" & Uri.EscapeDataString(UID)), HttpWebRequest)
        ' A connection kept alive would go on with the certificate of the call that opened it.
        request.KeepAlive = False
        If certificate IsNot Nothing Then request.ClientCertificates.Add(certificate)
        Using response = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            Dim reply = JObject.Parse(reader.ReadToEnd())
            expiresAt = reply.Value(Of Date?)("expiresAt")
            Return reply.Value(Of String)("token")
        End Using
    End Function

    Public Shared Function GetExpiresAt() As Date?
        Return expiresAt
    End Function
End Class
