''' <summary>
''' Round-trips the shared AppConfiguration instance through config.json in the test folder, in
''' plain and in encrypted form. Values are set on the instance, serialized to the file, read back
''' with Deserialize, and GetInstance then returns a different object holding the same PIN, time
''' span, UI mode, nested user setting, link list and per-UID PIN state. With encryption on, the UID
''' must not appear in the file text. Reading encrypted text as plain, or plain text as encrypted,
''' throws and leaves the UID already in the instance in place. Dispose deletes the file after each
''' test.
''' </summary>
Public Class ConfigurationTests
    Implements IDisposable

    Private ReadOnly file As String = AppDomain.CurrentDomain.BaseDirectory & "\config.json"

    ' The next run would start from the file written here (GetInstance reads it first).
    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(file)
    End Sub

    ' As CommonAPIGlobals.SaveConfig and LoadConfig write and read it.
    Private Function RoundTrip(encrypt As Boolean) As AppConfiguration
        IO.File.WriteAllText(file, AppConfiguration.Serialize(encrypt))
        AppConfiguration.Deserialize(IO.File.ReadAllText(file), encrypt)
        Return AppConfiguration.GetInstance()
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ConfigJsonRoundTrips(encrypt As Boolean)
        Dim cfg = AppConfiguration.GetInstance()
        cfg.UID = "7379SNFZ"
        cfg.PIN = "4321"
        cfg.AuditInterval = TimeSpan.FromSeconds(90)
        cfg.UserInterfaceMode = AppConfiguration.ui_modes.simple
        cfg.UserSettings.QrCodeShortenerEnabled = True
        cfg.CloudServiceBackupLinks = New List(Of String) From {"http://127.0.0.1:1/updater"}
        cfg.SdcPinConfigs("7379SNFZ") = New SdcPinConfig With {.StatusCode = "63C2", .FailCount = 1}

        Dim loaded = RoundTrip(encrypt)

        Assert.NotSame(cfg, loaded)
        Assert.Equal(encrypt, Not IO.File.ReadAllText(file).Contains("7379SNFZ"))
        Assert.Equal("4321", loaded.PIN)
        Assert.Equal(TimeSpan.FromSeconds(90), loaded.AuditInterval)
        Assert.Equal(AppConfiguration.ui_modes.simple, loaded.UserInterfaceMode)
        Assert.True(loaded.UserSettings.QrCodeShortenerEnabled)
        Assert.Equal({"http://127.0.0.1:1/updater"}, loaded.CloudServiceBackupLinks)
        Assert.Equal(1, loaded.SdcPinConfigs("7379SNFZ").FailCount)
    End Sub

    <Fact>
    Public Sub EncryptedConfigReadAsPlainIsRefusedAndKeepsTheSettings()
        AppConfiguration.GetInstance().UID = "KEEPME01"
        Dim encrypted = AppConfiguration.Serialize(True)
        Assert.ThrowsAny(Of Exception)(Sub() AppConfiguration.Deserialize(encrypted, False))
        Assert.ThrowsAny(Of Exception)(Sub() AppConfiguration.Deserialize(AppConfiguration.Serialize(False), True))
        Assert.Equal("KEEPME01", AppConfiguration.GetInstance().UID)
    End Sub

End Class
