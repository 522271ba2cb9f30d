Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' The control panel's jobs that reach the SDC and the cloud, called as its screens call them
''' (OwinManagerExtensions on CommonAPIGlobals.OwinManager; the screens themselves need WPF), against
''' the SDC stand-in and the cloud stand-in: reports, invoices by days, the token push, the SDC
''' status, the cloud's commands and a release's notes.
''' </summary>
Public Class StandInRoutesTests
    Implements IDisposable

    Private ReadOnly sdc As New SdcServer.Server()
    Private ReadOnly cloud As UpdateServer.Server
    Private ReadOnly om As New OwinManager(AppDomain.CurrentDomain.BaseDirectory, "WebCoreHost.exe", "WebCoreHost")

    Public Sub New()
        sdc.Start()
        ' made once the SDC listens, so that the two do not take the same free port
        cloud = New UpdateServer.Server()
        cloud.Start()
        Dim cfg = AppConfiguration.GetInstance()
        cfg.ServerAddress = "127.0.0.1"
        cfg.WebServicePort = New Uri(sdc.Url).Port
        cfg.UID = sdc.Uid
        cfg.CloudService = cloud.Url & "/updater"
        ' the primary cloud, as when the program starts
        OwinManagerExtensions.CurrentControlPanelCloudServer = ""
        OwinManagerExtensions.CloudServiceFailCount = 0
        WebHelper.FailedRequestCount = 0
        CommonAPIGlobals.OwinManager = om
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        sdc.Stop()
        cloud.Stop()
        Directory.Delete(cloud.FilesRoot, True)
    End Sub

    ''' <summary>A point of sale has the SDC fiscalize a sale paid in one payment.</summary>
    Private Sub Sell(payment As String, ParamArray items As JObject())
        Dim invoice As New JObject From {{"invoiceType", "Normal"}, {"transactionType", "Sale"}, {"items", New JArray(items)},
                                         {"payment", New JArray(New JObject From {{"paymentType", payment}, {"amount", items.Sum(Function(i) CDec(i("totalAmount")))}})}}
        Using hc As New HttpClient()
            hc.PostAsync(sdc.Url & "/api/v3/invoices", New StringContent(invoice.ToString(), Encoding.UTF8, "application/json")).Result.EnsureSuccessStatusCode()
        End Using
    End Sub

    Private Shared Function Item(name As String, quantity As Integer, unitPrice As Decimal, label As String) As JObject
        Return New JObject From {{"name", name}, {"quantity", quantity}, {"unitPrice", unitPrice}, {"labels", New JArray(label)}, {"totalAmount", quantity * unitPrice}}
    End Function

    <Fact>
    Public Sub DailyReportTotalsTwoInvoicesByTaxGroup()
        Sell("Cash", Item("Bread", 2, 50, "B"), Item("Juice", 1, 120, "A"))
        Sell("Card", Item("Bread", 1, 50, "B"))

        ' ReportView's constructor (FillTaxGroups): the tax groups and their labels from the SDC's status
        Dim resolver = GetType(FlowHelper).Assembly.GetType("WelroVo.TaxCore.Resolver")
        Dim groups As New List(Of String)
        Dim status As Object = om.GetStatus()
        For Each c In status.currentTaxRates.taxCategories
            groups.Add(c.name)
            For Each x In c.taxRates
                resolver.GetMethod("AddLabel").Invoke(Nothing, {c.name, x.label})
            Next
        Next
        Assert.Equal({"VAT", "No VAT"}, groups.ToArray())

        ' "Prikaži" on a daily report: today from 00:00:00 to 23:59:59
        Dim data As Object = om.GetAllSalesDetails(Date.Today, Date.Today.AddDays(1).AddSeconds(-1))
        ' each label in the group that ApplyTaxFilterToDataSource finds for it, with its turnover and tax
        Dim taxes = CType(data.invoiceTaxes, List(Of Object))
        Dim b As Object = taxes.Single(Function(t) t.label = "B")
        Dim a As Object = taxes.Single(Function(t) t.label = "A")
        Assert.Equal(0, resolver.GetMethod("ResolveTaxToIndex").Invoke(Nothing, {b.label}))
        Assert.Equal({150.0, 13.6364}, {CDbl(b.totalAmount), CDbl(b.amount)})
        Assert.Equal({120.0, 20.0}, {CDbl(a.totalAmount), CDbl(a.amount)})
        ' the receipt's sections as GenerateFlowContent prints and sums them: taxes, payments and sales all come to 270
        Dim payments = CType(data.invoicePayments, List(Of Object))
        Assert.Equal({"Keš", "Kartica"}, payments.Select(Function(p) FlowHelper.GetPaymentTypeLabel(p.name)).ToArray())
        Assert.Equal(270.0, payments.Sum(Function(p) CDbl(p.totalAmount)))
        Assert.Equal(270.0, taxes.Sum(Function(t) CDbl(t.totalAmount)))
        Dim sales As Object = CType(data.invoiceTotals, List(Of Object)).Single()
        Assert.Equal({0.0, 0.0, 270.0}, {CDbl(sales.transactionType), CDbl(sales.invoiceType), CDbl(sales.totalAmount)})
    End Sub

    <Fact>
    Public Sub InvoiceViewerListsTheInvoicesOfTheChosenDays()
        Sell("Cash", Item("Bread", 1, 50, "B"))
        Sell("Cash", Item("Juice", 1, 120, "A"))
        ' the first was fiscalized ten days ago
        sdc.Db(0)("dateAndTime") = Date.Now.AddDays(-10)

        Assert.Equal(2, om.GetInvoices(-1, -1).Count)
        Assert.Equal(2, om.GetInvoices(-1, 14).Count)
        Dim lastWeek As Object = om.GetInvoices(1, 7).Single()
        Assert.Equal(sdc.Db(1)("filename").ToString(), CStr(lastWeek.filename))
    End Sub

    <Fact>
    Public Sub TokenPushedWithCtrlF8IsHeldByTheSdc()
        ' Ctrl+F8 hands the token it read to SetTokenSafely; none was read through the token reader
        ' in this run, so it has no expiry and goes for eight hours
        Try
            Assert.Equal("ok", om.SetTokenSafely("token-of-" & sdc.Uid))
        Finally
            ' the token reader's domain that asking for the expiry loaded
            om.ResetTokenReader()
        End Try
        Assert.Equal("token-of-" & sdc.Uid, CStr(sdc.Token("token")))
        Assert.Equal("08:00:00", CStr(sdc.Token("duration")))
    End Sub

    <Fact>
    Public Sub SettingsSaveSendsTheSdcStatusToTheCloud()
        Sell("Cash", Item("Bread", 1, 50, "B"))
        ' DevPage's UpdateStatusTest, with an SDC version before 1.0.2.96: counts from the invoice list
        Dim sdcStatus As Object = New Dynamic.ExpandoObject()
        sdcStatus.clientId = AppConfiguration.GetInstance().ClientId
        sdcStatus.status = om.Status
        sdcStatus.uid = AppConfiguration.GetInstance().UID
        sdcStatus.auditsTotal = om.GetInvoices(-1, -1).Count
        sdcStatus.softwareVersion = CObj(om.GetVersion()).softwareVersion

        Assert.Equal(CInt(om.Status).ToString(), om.UpdateSdcStatusOnline(sdcStatus))
        Dim received = cloud.Statuses.Single()
        Assert.Equal(sdc.Uid, CStr(received("uid")))
        Assert.Equal(1, CInt(received("auditsTotal")))
    End Sub

    <Fact>
    Public Sub CloudCommandIsShownAndItsStatusReportedBack()
        cloud.AddCommand(New JObject From {{"uid", sdc.Uid}, {"clientId", AppConfiguration.GetInstance().ClientId}, {"type", "message"},
                                           {"title", "Audit"}, {"content", "An audit is due tomorrow."}})
        ' the Dashboard's poll for new commands, and what ShowCommand reads of one
        Dim cmd As Object = om.GetControlPanelCommands(0).Single()
        Assert.Equal({"message", "Audit", "An audit is due tomorrow."}, {CStr(cmd.type), CStr(cmd.title), CStr(cmd.content)})

        ' MessageView: shown (100), then closed by the user (200)
        om.UpdateCPCommandStatus(cmd, 100)
        Assert.Empty(om.GetControlPanelCommands(0))
        Dim closed As Object = om.UpdateCPCommandStatus(cmd, 200).Single()
        Assert.Equal(200L, closed.status)
        Assert.Equal(200, CInt(cloud.Commands.Single()("status")))
        ' and a status by the command's id
        Dim timedOut As Object = om.UpdateControlPanelCommandsStatus(CInt(cmd.id), 400).Single()
        Assert.Equal(400L, timedOut.status)
    End Sub

    <Fact>
    Public Sub UpdateWizardShowsTheNotesOfTheChosenVersion()
        cloud.AddVersionNotes("1", "WebCoreHost", "1.0.2", "1.0.2: invoices by days")
        Assert.Equal("1.0.2: invoices by days", om.GetReadmeFile("1.0.2"))
        ' a version without notes opens no window
        Assert.Null(om.GetReadmeFile("1.0.3"))
    End Sub
End Class
