''' <summary>
''' What of ReportsConfiguration loads under Mono: a report itself cannot be made here, since its
''' PrintSettings.Margin is a WPF Thickness (PresentationFramework is not on these machines).
''' </summary>
Public Class ReportsConfigurationTests
    <Fact>
    Public Sub SaveWritesTheFileTheScreenReadsAndUnknownReportsGiveDefaults()
        Dim folder = AppDomain.CurrentDomain.BaseDirectory & "\src\printing\"
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Dim cfg = ReportsConfiguration.GetInstance()
        ' ReportView's font size box falls back to 12 when the report has no option
        Assert.Equal(12.0, cfg.GetOptions(Of Double)("no such report", "DefaultFontSize", 12))
        Assert.Null(cfg.GetReport("no such report"))
        ReportsConfiguration.Save()
        Dim saved = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(folder & "reportsConfiguration.json"))
        Assert.Equal(-1, CInt(saved("SelectedReport")))
        Assert.Empty(saved("Reports"))
    End Sub

    ' ReportView's save tells the user when the file cannot be written (here a folder holds its name).
    <Fact>
    Public Sub SaveThatCannotWriteTheFileSaysSo()
        Dim folder = AppDomain.CurrentDomain.BaseDirectory & "\src\printing\"
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder & "reportsConfiguration.json")
        Try
            Assert.False(ReportsConfiguration.Save())
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
