Imports System.Security.Cryptography
Imports Mono.Security.X509
Imports Mono.Security.X509.Extensions

Public Class SmartCardTests

    ' The virtual card's files: its public certificate, and the certificate with its key under the PIN 1234.
    Private Shared Sub MakeCard(folder As String)
        ' The same 1024-bit key is the card's key and also signs the certificate, so the
        ' certificate is self-signed under the issuer name given.
        Dim key As New RSACryptoServiceProvider(1024)
        Dim builder As New X509CertificateBuilder(3) With {
            .SerialNumber = Guid.NewGuid().ToByteArray(), .IssuerName = "CN=Test Tax Authority",
            .SubjectName = "CN=7379SNFZ Cert, SERIALNUMBER=7379SNFZ, O=Test d.o.o., OU=Shop 1, OID.2.5.4.9=Main 1, L=Novi Sad, S=South",
            .NotBefore = Date.UtcNow.AddDays(-1), .NotAfter = Date.UtcNow.AddYears(1), .SubjectPublicKey = key, .Hash = "SHA256"}
        ' The URI in the subject alternative name is what SmartCardManager reports as
        ' taxCoreApiUrl.
        builder.Extensions.Add(New SubjectAltNameExtension(Nothing, Nothing, Nothing, {"https://127.0.0.1:8443"}))
        Dim cert = builder.Sign(key)
        IO.File.WriteAllBytes(Path.Combine(folder, "7379SNFZ_public_key.dat"), cert)
        Dim pfx As New PKCS12() With {.Password = "1234"}
        pfx.AddCertificate(New X509Certificate(cert))
        pfx.AddPkcs8ShroudedKeyBag(key)
        ' A key number that begins with a zero byte is written as it is, and Mono's TLS library then
        ' opens the file without its key (about 1 in 100): that card is made again.
        If Not New Security.Cryptography.X509Certificates.X509Certificate2(pfx.GetBytes(), "1234").HasPrivateKey Then
            ' The retry makes a new key each time. The Return after it stops the outer call from
            ' writing the rejected file over the good one.
            MakeCard(folder)
            Return
        End If
        IO.File.WriteAllBytes(Path.Combine(folder, "7379SNFZ.cert"), pfx.GetBytes())
    End Sub

    ' As Installation_Finished and PageHelper set it up.
    Private Shared Sub UseVirtualCard(pinBlocked As Boolean)
        ' Each call gets its own folder, so card files from different tests never mix.
        Dim folder = Path.Combine(Path.GetTempPath(), "card-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        MakeCard(folder)
        ' This resolver is what the "Custom" card class set below uses. pinBlocked lets a test
        ' start from a blocked card.
        ESDCFixture.CustomIsoReaderResolver = New ESDCFixture.GetCustomIsoReader(Function(context) New APDUSimulator.IsoReader(context, pinBlocked))
        APDUSimulator.IsoReader.AppConfiguration.PublicKeyPath = Path.Combine(folder, "7379SNFZ_public_key.dat")
        APDUSimulator.IsoReader.AppConfiguration.CertificatePath = Path.Combine(folder, "7379SNFZ.cert")
        AppConfiguration.GetInstance().SmartCardClass = "Custom"
        AppConfiguration.GetInstance().UID = "7379SNFZ"
        ' A new card: no PIN tries of this UID yet (other tests and config.json leave theirs in the shared configuration).
        AppConfiguration.GetInstance().SdcPinConfigs.Remove("7379SNFZ")
    End Sub

    <Fact>
    Public Sub VirtualCardGivesItsHolderAndTakesOnlyItsPin()
        UseVirtualCard(False)
        Dim sm As New SmartCardManager(False)

        ' GetInfo(True) joins the UID and the O value of the subject with a space.
        Assert.Equal("7379SNFZ Test d.o.o.", sm.GetInfo(True))
        Assert.True(sm.CardStatus)
        Assert.Equal({"7379SNFZ Cert", "Shop 1", "Main 1", "Novi Sad", "South"}, {sm.cardInfo.Certificate, sm.cardInfo.Location, sm.cardInfo.Address, sm.cardInfo.City, sm.cardInfo.District})
        Assert.Equal("https://127.0.0.1:8443", sm.taxCoreApiUrl)

        ' The flag is set before GetFixture, so the fixture checks the PIN passed to IsAvailable.
        ESDCFixture.IsPINVerificationRequired = True
        Dim fixture = FixtureResolver.GetFixture(True)
        Assert.False(fixture.IsAvailable("0000"))
        Dim pinState = AppConfiguration.GetInstance().SdcPinConfigs("7379SNFZ")
        ' After one wrong PIN, status 63C2 and FailCount 1 are stored under the UID. pinState is
        ' the same object that the right PIN later resets to 0.
        Assert.Equal("63C2", pinState.StatusCode)
        Assert.Equal(1, pinState.FailCount)
        Assert.True(fixture.IsAvailable("1234"))
        Assert.Equal(0, pinState.FailCount)
    End Sub

    <Fact>
    Public Sub ThreeWrongPinsBlockTheCard()
        UseVirtualCard(False)
        ESDCFixture.IsPINVerificationRequired = True
        Dim fixture = FixtureResolver.GetFixture(True)
        ' After three wrong PINs, even the correct PIN is refused and the stored status becomes
        ' 6983.
        For i = 1 To 3
            Assert.False(fixture.IsAvailable("9999"))
        Next
        Assert.False(fixture.IsAvailable("1234"))
        Assert.Equal("6983", AppConfiguration.GetInstance().SdcPinConfigs("7379SNFZ").StatusCode)
    End Sub

    ' The autostart (PageHelper.GoToControlPanel) sets no card files: the virtual card is found in
    ' src\ beside the program. In a domain of its own, where no other test has set them.
    <Fact>
    Public Sub AutostartFindsTheVirtualCardBesideTheProgram()
        Dim src = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "src")
        Directory.CreateDirectory(src)
        MakeCard(src)
        ' The new domain shares the setup but not the static configuration and resolver, so these
        ' start unset, as they do at autostart.
        Dim domain = AppDomain.CreateDomain("autostart", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.DoCallBack(AddressOf CheckCardAsAutostart)
            ' The callback runs in the other domain, so its results come back through the domain's
            ' data slots.
            Assert.Equal("7379SNFZ Test d.o.o.", domain.GetData("holder"))
            Assert.True(CBool(domain.GetData("available")))
        Finally
            AppDomain.Unload(domain)
            ' The card files are removed from src so that a later run starts without them.
            File.Delete(Path.Combine(src, "7379SNFZ_public_key.dat"))
            File.Delete(Path.Combine(src, "7379SNFZ.cert"))
        End Try
    End Sub

    Private Shared Sub CheckCardAsAutostart()
        ESDCFixture.CustomIsoReaderResolver = New ESDCFixture.GetCustomIsoReader(Function(context) New APDUSimulator.IsoReader(context, False))
        AppConfiguration.GetInstance().SmartCardClass = "Custom"
        AppConfiguration.GetInstance().UID = "7379SNFZ"
        AppDomain.CurrentDomain.SetData("holder", New SmartCardManager(False).GetInfo(True))
        ESDCFixture.IsPINVerificationRequired = True
        ' Passing True follows from SmartCardClass being "Custom". This is the same expression the
        ' autostart path would evaluate.
        AppDomain.CurrentDomain.SetData("available", FixtureResolver.GetFixture(AppConfiguration.GetInstance().SmartCardClass <> "").IsAvailable("1234"))
    End Sub

    <Fact>
    Public Sub WithoutReaderThereIsNoCard()
        ' With an empty class and an empty reader, GetInfo gives empty text and no fixture is
        ' available, even with the right PIN.
        AppConfiguration.GetInstance().SmartCardClass = ""
        AppConfiguration.GetInstance().DefaultSmartCardReader = ""
        Dim sm As New SmartCardManager(False)
        Assert.Equal("", sm.GetInfo(True))
        Assert.False(sm.CardStatus)
        ESDCFixture.IsPINVerificationRequired = True
        Assert.False(FixtureResolver.GetFixture(False).IsAvailable("1234"))
    End Sub

End Class
