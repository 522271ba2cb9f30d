Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports WelroVo.Core

''' <summary>
''' Loads TokenReader.dll from its bytes into a domain of its own through AssemblyReflectionManager,
''' as the control panel does, and has it ask the tax authority stand-in for tokens with a
''' certificate that each test puts in Mono's current-user store.
''' </summary>
Public Class TokenReaderTests
    Implements IDisposable

    Private Const Uid As String = "UID0001"
    Private ReadOnly base As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly name As String = "TokenReader test " & Guid.NewGuid().ToString("N")
    Private ReadOnly domainName As String = "TokenReaderTests " & Guid.NewGuid().ToString("N")
    Private ReadOnly certificate As X509Certificate2 = TaxAuthorityServer.Server.CreateCertificate(name)
    Private ReadOnly stored As New Mono.Security.X509.X509Certificate(certificate.RawData)
    Private ReadOnly server As New TaxAuthorityServer.Server()
    Private ReadOnly mgr As New AssemblyReflectionManager()
    Private ReadOnly logLength As Long

    Public Sub New()
        ' Mono's store keeps the private key beside the certificate when it is given one.
        stored.RSA = DirectCast(certificate.PrivateKey, RSA)
        Mono.Security.X509.X509StoreManager.CurrentUser.Personal.Import(stored)
        server.AddCertificate(certificate, Uid)
        server.Start()
        If File.Exists(LogPath) Then logLength = New FileInfo(LogPath).Length
        mgr.LoadAssembly("TokenReader", File.ReadAllBytes(Path.Combine(base, "TokenReader.dll")), domainName, "")
    End Sub

    Private ReadOnly Property LogPath As String
        Get
            Return Path.Combine(base, "token_log.txt")
        End Get
    End Property

    ''' <summary>What SetPinForPrivateKey logged during the test.</summary>
    Private Function NewLog() As String
        Using reader As New StreamReader(LogPath)
            reader.BaseStream.Seek(logLength, SeekOrigin.Begin)
            Return reader.ReadToEnd()
        End Using
    End Function

    Private Function GetToken(forUid As String, certificateName As String) As String
        Return mgr.Execute("TokenReader", "TokenReader.TaxAuthorityCommander", "GetToken", server.Url, forUid, certificateName, "1234")
    End Function

    <Fact>
    Public Sub GetsATokenAndItsExpiryWithTheNamedCertificate()
        Dim token As String = GetToken(Uid, name)
        Dim expiresAt As Date? = mgr.Execute("TokenReader", "TokenReader.TaxAuthorityCommander", "GetExpiresAt")

        Dim issued = Assert.Single(server.Issued)
        Assert.Equal(issued.Value(Of String)("token"), token)
        Assert.Equal(issued.Value(Of Date?)("expiresAt"), expiresAt)
        Assert.Equal(certificate.Thumbprint, issued.Value(Of String)("certificate"))
        ' There is no advapi32 here: the PIN cannot be set, which is logged, and the token still comes.
        Assert.Contains("advapi32", NewLog())
    End Sub

    <Fact>
    Public Sub AfterAGoodCall_WithoutTheNamedCertificateLogsItAndIsRefused()
        GetToken(Uid, name)
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() GetToken(Uid, "no such certificate"))

        Assert.Contains("401", ex.ToString())
        Assert.Contains("certificate", NewLog())
        Assert.Single(server.Issued)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mgr.UnloadDomain(domainName, AssemblyReflectionManager.AppDomainStatusType.Unloaded)
        server.Stop()
        Mono.Security.X509.X509StoreManager.CurrentUser.Personal.Remove(stored)
        ' Remove leaves the key the store kept for the certificate (~/.config/.mono/keypairs): it goes too.
        Using key As New RSACryptoServiceProvider(New CspParameters With {.KeyContainerName = Mono.Security.Cryptography.CryptoConvert.ToHex(stored.Hash)}) With {.PersistKeyInCsp = False}
        End Using
    End Sub
End Class
