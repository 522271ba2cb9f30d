' Stand-in for the SDC's HTTP API (/api/v3/..., a fiscal device behind the licensed module), not the
' device. An HttpListener server on 127.0.0.1 that fiscalizes the invoices it is posted with the tax
' rates it applies, keeps them, their rows and their audit packages in memory (each package also
' written to AuditFolder, where the SDC leaves it for a local export), and the token it is sent, and
' answers from them, for the routes that ZaldeVio and the control panel's OwinManagerExtensions and
' ReportView call. One route is one Case in Handle.
Imports System.Text
Imports Newtonsoft.Json

Public Class Server
    Private ReadOnly listener As New HttpListener
    Private ReadOnly gate As New Object

    ''' <summary>Base address without the trailing slash.</summary>
    Public ReadOnly Property Url As String
    ''' <summary>The secure element's UID: the first part of every invoice number.</summary>
    Public Property Uid As String = "AAAA0000"
    Public Property Pin As String = "0000"
    ''' <summary>When set, each audit package is also written there as &lt;invoice number&gt;.json.</summary>
    Public Property AuditFolder As String
    ''' <summary>Rows of /api/v3/db: id, filename, uid, status (1 new, 4 delivered), ordinalNumber, dateAndTime.</summary>
    Public ReadOnly Property Db As New List(Of JObject)
    ''' <summary>Fiscalized invoices (the reply to their POST) and audit packages, by invoice number.</summary>
    Public ReadOnly Property Invoices As New Dictionary(Of String, JObject)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property Packages As New Dictionary(Of String, JObject)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>File names of the audit packages sent on (auditpost), in order.</summary>
    Public ReadOnly Property Uploaded As New List(Of String)
    Public Property PinVerified As Boolean
    ''' <summary>The tax rates it applies, shown as currentTaxRates of /api/v3/status: categories, each with its labels and rates (%, included in the price).</summary>
    Public Property TaxRates As JObject = JObject.Parse("{""taxCategories"":[{""name"":""VAT"",""taxRates"":[{""label"":""A"",""rate"":20},{""label"":""B"",""rate"":10}]}," &
                                                        "{""name"":""No VAT"",""taxRates"":[{""label"":""C"",""rate"":0}]}]}")
    ''' <summary>The token last set through /api/v3/token/set: token, duration and, when sent, validTo.</summary>
    Public Property Token As JObject

    ''' <summary>prefix like http://127.0.0.1:5081/ ; without one, a free port on 127.0.0.1.</summary>
    Public Sub New(Optional prefix As String = Nothing)
        If String.IsNullOrEmpty(prefix) Then
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            prefix = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
            probe.Stop()
        End If
        If Not prefix.EndsWith("/") Then prefix &= "/"
        listener.Prefixes.Add(prefix)
        Url = prefix.TrimEnd("/"c)
    End Sub

    Public Sub Start()
        listener.Start()
        Dim loopThread As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        loopThread.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Serve()
        Do While listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Try
                SyncLock gate
                    Handle(ctx)
                End SyncLock
            Catch ex As Exception
                Console.Error.WriteLine(ex)
                AnswerJson(ctx, New JObject From {{"Message", ex.Message}}, 500)
            End Try
        Loop
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req = ctx.Request
        Dim route = req.Url.AbsolutePath.Substring(New Uri(Url & "/").AbsolutePath.Length - 1)
        Dim p = route.ToLowerInvariant().TrimEnd("/"c)
        Dim q = req.QueryString
        Dim body = New StreamReader(req.InputStream, Encoding.UTF8).ReadToEnd()
        Select Case True
            Case p = "/api/v3/status"
                AnswerJson(ctx, New JObject From {{"uid", Uid}, {"sdcDateTime", Date.Now}, {"isPinVerified", PinVerified}, {"currentTaxRates", TaxRates},
                                                  {"invoicesIssued", Db.Count}, {"lastInvoiceNumber", Db.Select(Function(r) r("filename")).LastOrDefault()}})
            Case p = "/api/v3/version"
                AnswerJson(ctx, New JObject From {{"softwareVersion", GetType(Server).Assembly.GetName().Version.ToString()}})
            Case p = "/api/v3/pin"
                PinVerified = body.Trim().Trim(""""c) = Pin
                AnswerJson(ctx, If(PinVerified, "ok", "wrong pin"))
            Case p = "/api/v3/invoices" AndAlso req.HttpMethod = "POST"
                Fiscalize(ctx, body)
            Case p.StartsWith("/api/v3/invoices/")
                ' by invoice number or by the request id it was posted with
                Dim id = Uri.UnescapeDataString(route.Substring(17))
                Dim found = Invoices.Values.FirstOrDefault(Function(i) Same(i("invoiceNumber"), id) OrElse Same(i("requestId"), id))
                If found Is Nothing Then NotFound(ctx, id) Else AnswerJson(ctx, found)
            Case p = "/api/v3/db"
                ' days: the rows of the last so many days; -1 or none, all
                Dim status = If(q("invoiceStatus"), "-1")
                Dim days = CInt(If(q("days"), "-1"))
                AnswerJson(ctx, Db.Where(Function(r) (status = "-1" OrElse CStr(r("status")) = status) AndAlso
                                             (days < 0 OrElse CDate(r("dateAndTime")) >= Date.Now.AddDays(-days))).ToList())
            Case p = "/api/v3/db/stats/all"
                ' the report's totals of the invoices issued from fromDate to toDate (both sent in the "o" format)
                Dim rows = Issued(q("UID"), ParseDate(q("fromDate")), ParseDate(q("toDate")))
                Dim totals = rows.Select(Function(r) Typed(r, New JObject From {{"totalAmount", r("amount")}}))
                Dim payments = rows.SelectMany(Function(r) r("payment").Select(Function(pay) Typed(r, New JObject From {{"name", PaymentName(pay("paymentType"))}, {"totalAmount", pay("amount")}})))
                Dim taxes = rows.SelectMany(Function(r) r("taxItems").Select(Function(t) Typed(r, CType(t.DeepClone(), JObject))))
                AnswerJson(ctx, New JObject From {{"invoiceTotals", Summed(totals, "totalAmount")}, {"invoicePayments", Summed(payments, "totalAmount")},
                                                  {"invoiceTaxes", Summed(taxes, "totalAmount", "amount")}})
            Case p = "/api/v3/db/stats/invoice/items"
                ' the invoices with their items, whole days from fromDate to toDate (sent as yyyy-MM-dd)
                AnswerJson(ctx, Issued(q("UID"), ParseDate(q("fromDate")), ParseDate(q("toDate")).AddDays(1).AddTicks(-1)))
            Case p = "/api/v3/token/set"
                Token = JObject.Parse(body)
                AnswerJson(ctx, New JObject From {{"status", "ok"}, {"duration", Token("duration")}, {"validTo", Token("validTo")}})
            Case p = "/api/v3/db/stats"
                Dim rows = Db.Where(Function(r) q("uid") Is Nothing OrElse Same(r("uid"), q("uid"))).ToList()
                Dim sent = rows.Where(Function(r) CInt(r("status")) = 4).Count()
                AnswerJson(ctx, New JObject From {{"total", rows.Count}, {"sent", sent}, {"unsent", rows.Count - sent}})
            Case p = "/api/v3/db/update"
                Dim row = Db.FirstOrDefault(Function(r) Same(r("filename"), q("fileName")))
                If row Is Nothing Then
                    NotFound(ctx, q("fileName"))
                Else
                    row("status") = CInt(q("status"))
                    AnswerJson(ctx, New JObject From {{"status", "ok"}})
                End If
            Case p = "/api/v3/auditpost"
                ' sends the package on to the tax authority: here it is recorded and its row marked delivered
                Dim fileName = q("fileName")
                If Not Packages.ContainsKey(If(fileName, "")) Then
                    NotFound(ctx, fileName)
                Else
                    Uploaded.Add(fileName)
                    Db.First(Function(r) Same(r("filename"), fileName))("status") = 4
                    AnswerJson(ctx, New JObject From {{"status", "ok"}, {"fileName", fileName}})
                End If
            Case p = "/api/v3/proof", p = "/api/v3/proof/local"
                ' the proof of audit: what this SDC has issued and delivered, as a base64 payload
                Dim proof As New JObject From {{"uid", Uid}, {"issued", Db.Count}, {"delivered", Db.Where(Function(r) CInt(r("status")) = 4).Count()},
                                                {"lastInvoiceNumber", Db.Select(Function(r) r("filename")).LastOrDefault()}, {"dateAndTime", Date.Now}}
                AnswerJson(ctx, New JObject From {{"payload", Convert.ToBase64String(Encoding.UTF8.GetBytes(proof.ToString(Formatting.None)))}})
            Case p = "/api/v3/audit/get", p.StartsWith("/api/v3/audit/")
                Dim fileName = If(p = "/api/v3/audit/get", q("fileName"), Uri.UnescapeDataString(route.Substring(14)))
                If Packages.ContainsKey(If(fileName, "")) Then AnswerJson(ctx, Packages(fileName)) Else NotFound(ctx, fileName)
            Case Else
                NotFound(ctx, route)
        End Select
    End Sub

    Private Sub Fiscalize(ctx As HttpListenerContext, body As String)
        Dim request As JObject
        Try
            request = JObject.Parse(body)
        Catch ex As JsonException
            AnswerJson(ctx, New JObject From {{"Message", "The request is invalid: " & ex.Message}}, 400)
            Return
        End Try
        ' each item's tax at the rate of its label, the rate being included in its totalAmount
        Dim rates = TaxRates("taxCategories").SelectMany(Function(c) c("taxRates").Select(Function(r) New With {.Category = c("name"), .Label = r("label"), .Rate = CDec(r("rate"))})).ToList()
        Dim taxes As New List(Of JObject)
        For Each item In If(request("items"), New JArray())
            For Each label In If(item("labels"), New JArray())
                Dim rate = rates.FirstOrDefault(Function(r) Same(r.Label, label))
                If rate Is Nothing Then
                    AnswerJson(ctx, New JObject From {{"Message", "Invalid tax label " & label.ToString()}}, 400)
                    Return
                End If
                Dim gross = CDec(item("totalAmount"))
                taxes.Add(New JObject From {{"label", label}, {"categoryName", rate.Category}, {"rate", rate.Rate},
                                            {"totalAmount", gross}, {"amount", Math.Round(gross * rate.Rate / (100 + rate.Rate), 4)}})
            Next
        Next
        Dim counter = Db.Count + 1
        Dim number = Uid & "-" & Uid & "-" & counter
        Dim issued = Date.Now
        Dim result As New JObject From {
            {"requestId", request("requestId")}, {"invoiceNumber", number}, {"invoiceCounter", counter}, {"mrc", "00-" & Uid},
            {"sdcDateTime", issued}, {"verificationUrl", Url & "/v/?" & Uri.EscapeDataString(number)},
            {"totalAmount", If(request("items"), New JArray()).Sum(Function(i) CDec(i("totalAmount")))}, {"taxItems", Summed(taxes, "totalAmount", "amount")}}
        Invoices(number) = result
        Packages(number) = New JObject From {{"invoiceNumber", number}, {"uid", Uid}, {"request", request}, {"result", result}}
        If Not String.IsNullOrEmpty(AuditFolder) Then
            Directory.CreateDirectory(AuditFolder)
            File.WriteAllText(Path.Combine(AuditFolder, number & ".json"), Packages(number).ToString())
        End If
        Db.Add(New JObject From {{"id", counter}, {"filename", number}, {"uid", Uid}, {"status", 1}, {"ordinalNumber", counter}, {"dateAndTime", issued}})
        AnswerJson(ctx, result)
    End Sub

    ''' <summary>Invoices of this UID issued from..until, as the reports read them, with their items, payments and taxes.</summary>
    Private Function Issued(forUid As String, from As Date, until As Date) As List(Of JObject)
        Return Db.Where(Function(r) Same(r("uid"), forUid) AndAlso CDate(r("dateAndTime")) >= from AndAlso CDate(r("dateAndTime")) <= until).Select(Function(r)
                     Dim inv = Packages(CStr(r("filename")))
                     Return New JObject From {
                         {"fileName", r("filename")}, {"dateAndTime", r("dateAndTime")}, {"status", r("status")}, {"amount", inv("result")("totalAmount")},
                         {"transactionType", TypeNumber(inv("request")("transactionType"), "Sale", "Refund")},
                         {"invoiceType", TypeNumber(inv("request")("invoiceType"), "Normal", "ProForma", "Copy", "Training", "Advance")},
                         {"items", If(inv("request")("items"), New JArray())}, {"payment", If(inv("request")("payment"), New JArray())}, {"taxItems", inv("result")("taxItems")}}
                 End Function).ToList()
    End Function

    ''' <summary>The row with the transaction and invoice type of its invoice.</summary>
    Private Shared Function Typed(invoice As JObject, row As JObject) As JObject
        row("transactionType") = invoice("transactionType")
        row("invoiceType") = invoice("invoiceType")
        Return row
    End Function

    ''' <summary>A date of a query; an offset's "+" comes as a space, as the control panel does not escape it.</summary>
    Private Shared Function ParseDate(value As String) As Date
        Return Date.Parse(value.Replace(" ", "+"), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The number of a TaxCore type sent by name or number; none is 0.</summary>
    Private Shared Function TypeNumber(value As JToken, ParamArray names As String()) As Integer
        If value Is Nothing Then Return 0
        Dim i = Array.FindIndex(names, Function(n) Same(n, value))
        Return If(i >= 0, i, CInt(value))
    End Function

    Private Shared Function PaymentName(value As JToken) As String
        Dim names = {"Other", "Cash", "Card", "Check", "WireTransfer", "Voucher", "MobileMoney"}
        Return If(IsNumeric(value.ToString()), names(CInt(value)), value.ToString())
    End Function

    ''' <summary>Rows alike in all other fields as one row, with these fields added up.</summary>
    Private Shared Function Summed(rows As IEnumerable(Of JObject), ParamArray sums As String()) As JArray
        Return New JArray(rows.GroupBy(Function(r) String.Join("|", r.Properties().Where(Function(f) Not sums.Contains(f.Name)).Select(Function(f) f.Value.ToString()))).Select(Function(g)
                     Dim row = CType(g.First().DeepClone(), JObject)
                     For Each field In sums
                         row(field) = g.Sum(Function(r) CDec(r(field)))
                     Next
                     Return row
                 End Function))
    End Function

    Private Shared Function Same(have As Object, wanted As Object) As Boolean
        Return String.Equals(If(have Is Nothing, "", have.ToString()), If(wanted Is Nothing, "", wanted.ToString()), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Sub NotFound(ctx As HttpListenerContext, what As String)
        AnswerJson(ctx, New JObject From {{"status", "not found"}, {"Message", "Not found: " & what}}, 404)
    End Sub

    Private Shared Sub AnswerJson(ctx As HttpListenerContext, value As Object, Optional status As Integer = 200)
        Dim data = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(value))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json"
        ctx.Response.ContentLength64 = data.Length
        ctx.Response.OutputStream.Write(data, 0, data.Length)
        ctx.Response.Close()
    End Sub
End Class

Module Program
    ''' <summary>SdcServer.exe &lt;prefix&gt; [uid] [pin] [audit folder]</summary>
    Sub Main(args As String())
        Dim srv As New Server(If(args.Length > 0, args(0), "http://127.0.0.1:5081/"))
        If args.Length > 1 Then srv.Uid = args(1)
        If args.Length > 2 Then srv.Pin = args(2)
        If args.Length > 3 Then srv.AuditFolder = args(3)
        srv.Start()
        Console.WriteLine("SDC stand-in " & srv.Uid & " on " & srv.Url & "/. Press Enter to stop.")
        ' Without a console (started in the background) it runs until it is killed.
        If Console.ReadLine() Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite)
        srv.Stop()
    End Sub
End Module
