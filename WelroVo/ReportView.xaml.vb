' Lets the user pick, edit and save report definitions held in ReportsConfiguration, then fetches
' sales statistics from the configured web service and shows them as a printable FlowDocument.
' Pressing Show saves the current settings and stores the selected report as the
' PrintingSessionManager session context. A worker thread then runs GetData, whose OnDataReceived
' event is marshalled back to the UI thread. GenerateFlow then filters the data by the report's
' tax group, payment type and transaction type and builds the document on another worker thread.
' OnContentGeneratedEvent hands the finished document to OnContentGenerated, which rebuilds it on
' the UI thread for display. The session context is the shared state between these steps, so
' SaveReport and SetSessionContext must run before the fetch starts.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Markup
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Printing
Imports System.Windows.Controls
Imports WelroVo.TaxCore
Imports System.Windows

Imports System.Windows.Media.Animation

Imports FontAwesome.WPF
Imports WPFExxerCube
Imports APDUSimulator
Imports WelroVo.Core
Imports System.Net.Http
Imports Newtonsoft.Json

Public Class ReportView
    Implements IPage

    ''' <summary>
    ''' Frame hosting this page; btnBack_Click navigates back through it, so it must be set before
    ''' that button is used.
    ''' </summary>
    Public Property Host As Controls.Frame Implements IPage.Host
    ''' <summary>
    ''' Raised from the worker thread in GetData with the summary object and the optional item list;
    ''' either may be Nothing when a request returns no content.
    ''' </summary>
    Public Event OnDataReceived(e As Dynamic.ExpandoObject, b As List(Of Dynamic.ExpandoObject))
    ''' <summary>
    ''' Raised from a background thread, so handlers must not touch controls directly; the
    ''' constructor wires it to OnContentGenerated.
    ''' </summary>
    Public Event OnContentGeneratedEvent(flow As FlowDocument)

    ''' <summary>
    ''' SetDataSource selects the first report, which runs reportName_SelectionChanged and loads
    ''' that report's settings into the option fields during construction.
    ''' </summary>
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler OnContentGeneratedEvent, AddressOf OnContentGenerated

        ' Ensures the printing subfolder under the application base directory exists before
        ' anything else in the program writes there.
        If Not Directory.Exists(AppDomain.CurrentDomain.BaseDirectory & "\src\printing\") Then
            Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\src\printing\")
        End If

        FillTimeLists()
        FillTaxGroups()
        FillTransactionTypes()
        FillPaymentTypes()
        SetDataSource()
        FillSystemObjects()
    End Sub

    ''' <summary>
    ''' Lists the print queue names from the local print server and the system font names, and fills
    ''' both size lists from 8 to 32 in half-point steps, which is 49 entries each.
    ''' </summary>
    Public Sub FillSystemObjects()
        Dim printServer As PrintServer = New PrintServer()
        Dim printers = printServer.GetPrintQueues()
        For Each p In printers
            OptionsPrinterName.Items.Add(p.Name)
        Next

        Dim fontFamilies = Fonts.SystemFontFamilies()
        For Each font In fontFamilies
            OptionsFontFamily.Items.Add(font.Source)
        Next
        ' The loop variable is inferred as Double from 8.0, so the 0.5 step is kept rather than
        ' truncated.
        For i = 8.0 To 32 Step 0.5
            OptionsFontSize.Items.Add(i)
        Next
        For i = 8.0 To 32 Step 0.5
            OptionsHeaderSize.Items.Add(i)
        Next
    End Sub

    ''' <summary>
    ''' Binds the report selector to the shared Reports list, so edits and deletions on that list
    ''' are what the combo shows.
    ''' </summary>
    Public Sub SetDataSource()
        reportName.Items.Clear()
        reportName.ItemTemplate = Nothing
        reportName.DisplayMemberPath = "Name"
        reportName.ItemsSource = Nothing
        reportName.ItemsSource = ReportsConfiguration.GetInstance.Reports
        reportName.DisplayMemberPath = "Name"
        reportName.Items.Refresh()
        reportName.SelectedIndex = 0
    End Sub

    Public Sub FillTimeListsEx()

    End Sub

    Public Sub FillTimeLists()
        FillTimeListsEx()
    End Sub

    ''' <summary>
    ''' Fills the InvoiceType combo from the TransactionType enum: each member's name becomes Header
    ''' and its integer value becomes Value. SaveReport stores that Value as rep.TransactionType,
    ''' and ApplyTransactionFilterToDataSource later compares it with each total's transactionType.
    ''' </summary>
    Sub FillTransactionTypes()
        Dim lista = New List(Of ComboCheckboxItem)
        For Each c As Integer In [Enum].GetValues(GetType(WelroVo.TaxCore.TransactionType))
            Dim cl As New ComboCheckboxItem
            cl.Header = [Enum].GetName(GetType(WelroVo.TaxCore.TransactionType), c)
            cl.Value = c
            lista.Add(cl)
        Next
        InvoiceType.DisplayMemberPath = "Header"
        InvoiceType.SelectedValuePath = "Value"
        InvoiceType.ItemsSource = Nothing
        ' Items.Clear is allowed only while ItemsSource is Nothing, which is why the source is
        ' reset before clearing.
        InvoiceType.Items.Clear()
        InvoiceType.ItemsSource = Nothing
        InvoiceType.ItemsSource = lista
    End Sub

    ''' <summary>
    ''' Targets the same InvoiceType combo as FillTransactionTypes but uses the InvoiceType enum, so
    ''' calling it replaces the transaction type list.
    ''' </summary>
    Sub FillInvoiceTypes()
        Dim lista = New List(Of ComboCheckboxItem)
        For Each c As Integer In [Enum].GetValues(GetType(WelroVo.TaxCore.InvoiceType))
            Dim cl As New ComboCheckboxItem
            cl.Header = [Enum].GetName(GetType(WelroVo.TaxCore.InvoiceType), c)
            cl.Value = c
            lista.Add(cl)
        Next
        InvoiceType.DisplayMemberPath = "Header"
        InvoiceType.SelectedValuePath = "Value"
        InvoiceType.ItemsSource = Nothing
        InvoiceType.Items.Clear()
        InvoiceType.ItemsSource = Nothing
        InvoiceType.ItemsSource = lista
    End Sub

    ''' <summary>
    ''' Values come from the PaymentType enum; ApplyPaymentsFilterToDataSource compares them with
    ''' the index that Resolver.ResolvePaymentToIndex returns for each payment name.
    ''' </summary>
    Sub FillPaymentTypes()
        Dim lista = New List(Of ComboCheckboxItem)
        For Each c As Integer In [Enum].GetValues(GetType(WelroVo.TaxCore.PaymentType))
            Dim cl As New ComboCheckboxItem
            cl.Header = [Enum].GetName(GetType(WelroVo.TaxCore.PaymentType), c)
            cl.Value = c
            lista.Add(cl)
        Next
        PaymentType.DisplayMemberPath = "Header"
        PaymentType.SelectedValuePath = "Value"
        PaymentType.ItemsSource = Nothing
        PaymentType.Items.Clear()
        PaymentType.ItemsSource = Nothing
        PaymentType.ItemsSource = lista
    End Sub

    ''' <summary>
    ''' Reads the late-bound status from OwinManager. Each tax category's Value is its position in
    ''' taxCategories, so with categories [A, B] the item B gets Value 1. Every rate label is
    ''' registered with Resolver under its category name, which lets ApplyTaxFilterToDataSource map
    ''' an invoice tax label back to a category index. With no status the combo is left unchanged;
    ''' with no current tax rates it gets an empty list.
    ''' </summary>
    Sub FillTaxGroups()
        Dim status As Object = CommonAPIGlobals.OwinManager.GetStatus
        Dim lista = New List(Of ComboCheckboxItem)
        If Not (status Is Nothing) Then
            If status.currentTaxRates IsNot Nothing Then
                For Each c In status.currentTaxRates.taxCategories
                    Dim cl As New ComboCheckboxItem
                    cl.Header = c.name
                    cl.Value = status.currentTaxRates.taxCategories.IndexOf(c)
                    lista.Add(cl)
                    For Each x In c.taxRates
                        WelroVo.TaxCore.Resolver.AddLabel(c.name, x.label)
                    Next
                Next

            End If

            TaxGroup.DisplayMemberPath = "Header"
            TaxGroup.SelectedValuePath = "Value"
            TaxGroup.ItemsSource = Nothing
            TaxGroup.Items.Clear()
            TaxGroup.ItemsSource = Nothing
            TaxGroup.ItemsSource = lista
        End If
    End Sub

    Public Sub Validate() Implements IPage.Validate

    End Sub

    Public Sub Update(old As Object, [new] As Object) Implements IPage.Update

    End Sub

    ''' <summary>
    ''' Builds a TimeSpan from hour and minute text, dropping each out-of-range part on its own. For
    ''' example, "25" and "30" give 00:30, "7" and "75" give 07:00, and non-numeric input gives
    ''' zero.
    ''' </summary>
    Function ValidateTime(hour As String, minute As String) As TimeSpan
        ValidateTime = New TimeSpan
        If IsNumeric(hour) And IsNumeric(minute) Then
            'Check hour/minute boundary
            If (CInt(hour) < 24) And (CInt(hour) >= 0) Then
                ValidateTime = ValidateTime.Add(TimeSpan.FromHours(CInt(hour)))
            End If
            If (CInt(minute) < 60) And (CInt(minute) >= 0) Then
                ValidateTime = ValidateTime.Add(TimeSpan.FromMinutes(CInt(minute)))
            End If

        End If

    End Function

    ''' <summary>
    ''' Reads the late-bound dt member of the ExpandoObject that SetDateTime put in DatePicker1's
    ''' DataContext. Unlike GetDateTimeTo, it does not apply the hour and minute members. With no
    ''' context it returns the current time.
    ''' </summary>
    Function GetDateTimeFrom() As DateTime
        Dim picked = DatePicker1.DataContext
        If Not picked Is Nothing Then
            Return picked.dt
        Else
            Return Now
        End If

    End Function

    ''' <summary>
    ''' Combines the date part of dt with the context's hour and minute, using 59 seconds so the
    ''' whole end minute is included. For example, hour 23 and minute 59 give 23:59:59 on the picked
    ''' day.
    ''' </summary>
    Function GetDateTimeTo() As DateTime
        Dim picked = DatePicker2.DataContext
        If Not picked Is Nothing Then
            Dim dv As DateTime = picked.dt
            Return New DateTime(dv.Year, dv.Month, dv.Day, picked.hour, picked.minute, 59)
        Else
            Return Now
        End If

    End Function

    ''' <summary>
    ''' Copies the UI state into the report that CreateReport returns for the typed name, persists
    ''' everything, then rebinds the selector. A Nothing result from CreateReport aborts without
    ''' saving.
    ''' </summary>
    Sub SaveReport()
        ' The index is captured before rebinding, because resetting ItemsSource clears the
        ' selection; it is restored at the end.
        Dim selectedIndex = reportName.Items.IndexOf(reportName.SelectedItem)

        ' Used only for the debug log line; the report itself is looked up by the raw combo text.
        Dim displayName = If(String.IsNullOrEmpty(Me.reportName.Text), "Default", Me.reportName.Text)
        WelroVo.Core.Debug.WriteLine("Saving report #" & displayName)

        Dim rep As ReportsConfiguration.Report = ReportsConfiguration.GetInstance.CreateReport(Me.reportName.Text)
        If (rep Is Nothing) Then
            Exit Sub
        End If

        rep.DateFrom = GetDateTimeFrom()
        rep.DateTo = GetDateTimeTo()
        ' Start and end hour and minute are copied from the full date values read from the
        ' pickers.
        If (rep.DateFrom.HasValue) Then
            rep.StartingHour = rep.DateFrom.Value.Hour
        End If
        If (rep.DateFrom.HasValue) Then
            rep.StartingMinute = rep.DateFrom.Value.Minute
        End If

        If (rep.DateTo.HasValue) Then
            rep.EndingHour = rep.DateTo.Value.Hour
        End If
        If rep.DateTo.HasValue Then
            rep.EndingMinute = rep.DateTo.Value.Minute
        End If

        'ReportType
        rep.ReportType = If(report1.IsChecked, ReportsConfiguration.Report.ReportTypes.Periodic, ReportsConfiguration.Report.ReportTypes.Daily)

        ' The title is chosen from the report type, so any text in OptionsDocumentTitle is not
        ' stored.
        Dim reportTypeName As String = ""
        If rep.ReportType = ReportsConfiguration.Report.ReportTypes.Periodic Then
            reportTypeName = "Periodični izveštaj"
        Else
            reportTypeName = "Dnevni izveštaj"
        End If
        rep.Title = reportTypeName

        If String.IsNullOrEmpty(OptionsDocumentTitle.Text) Then
        Else
        End If
        ' Daily reports ignore the picked range and always cover today, from 00:00:00 to 23:59:59.
        If rep.ReportType = ReportsConfiguration.Report.ReportTypes.Daily Then
            rep.DateFrom = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)
            rep.StartingHour = 0
            rep.StartingMinute = 0
            rep.EndingHour = 23
            rep.EndingMinute = 59
            rep.DateTo = New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        Else

        End If

        'Print Settings
        rep.PrintSettings.FontFamily = OptionsFontFamily.Text
        rep.PrintSettings.Logo = OptionsLogo.Text
        ' GenerateFlow uses this width to choose the layout: 80 or less gives the narrow layout,
        ' and a larger value gives the A4 layout.
        rep.PrintSettings.PageWidth = TextWidth.Text.ToDouble(80)
        rep.PrintSettings.Margin = OptionsPageMargin.Text.ToThickness(New Thickness(5))
        rep.PrintSettings.PrinterName = OptionsPrinterName.Text

        ' CType(Nothing, Integer?) makes If() produce a nullable result; otherwise Nothing would
        ' become 0. An empty selection therefore stores Nothing, which the filter methods treat as
        ' no filtering.
        rep.PaymentType = If(PaymentType.SelectedItem IsNot Nothing, CInt(PaymentType.SelectedItem.Value), CType(Nothing, Integer?))
        rep.TransactionType = If(InvoiceType.SelectedItem IsNot Nothing, CInt(InvoiceType.SelectedItem.Value), CType(Nothing, Integer?))
        rep.TaxGroup = If(TaxGroup.SelectedItem IsNot Nothing, CInt(TaxGroup.SelectedItem.Value), CType(Nothing, Integer?))

        Dim cfg = ReportsConfiguration.GetInstance()
        ' IndexOf returns -1 if rep is not an element of the Reports list.
        cfg.SelectedReport = ReportsConfiguration.GetInstance.Reports.IndexOf(rep)

        'Set report options
        cfg.SetOptions(Of Double)(Me.reportName.Text, "HeaderFontSize", OptionsHeaderSize.Text.ToDouble(21))
        cfg.SetOptions(Of Double)(Me.reportName.Text, "DefaultFontSize", OptionsFontSize.Text.ToDouble(12))

        ' A failed save only raises a notification; the selector is still rebound afterwards.
        If Not ReportsConfiguration.Save() Then NotificationsController.Notify("Report settings could not be saved.", "Error", NotificationsController.NotificationIcon.Error)
        'Refill reportName
        reportName.ItemsSource = Nothing
        reportName.ItemsSource = ReportsConfiguration.GetInstance.Reports
        reportName.DisplayMemberPath = "Name"
        reportName.ItemTemplate = Nothing



        ' When nothing was selected before the save, the last item in the list is selected.
        reportName.SelectedIndex = If(selectedIndex >= 0, selectedIndex, reportName.Items.Count - 1)
        WelroVo.Core.Debug.WriteLine("Report successfully saved")
    End Sub

    ''' <summary>
    ''' Saves first so the session context carries the current settings. The dates and the include
    ''' flag are read here because the worker lambda must not touch controls. It then switches to
    ''' the first tab.
    ''' </summary>
    Private Sub btnShow_Click(sender As Object, e As RoutedEventArgs) Handles btnShow.Click
        Try
            SaveReport()
            PrintingSessionManager.SetSessionContext(reportName.SelectedItem)

            Dim dateFrom As DateTime = GetDateTimeFrom()
            Dim dateTo As DateTime = GetDateTimeTo()
            ' Either checkbox requests the item-level data; which of them appears is decided later
            ' by the report's ShowProducts and ShowInvoices.
            Dim _includeArticles As Boolean = Me.includeArticles.IsChecked Or Me.includeInvoices.IsChecked

            FlowHelper.ExecuteInThread(
                Sub()
                    Try

                        GetData(Core.AppConfiguration.GetInstance.UID, dateFrom, dateTo, _includeArticles)
                    Catch ex As Exception

                    End Try

                End Sub, False)
            If (tabControl.SelectedIndex = 1) Then
                tabControl.SelectedIndex = 0
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a worker thread, so blocking on .Result does not freeze the UI. A server of "*"
    ''' means this machine.
    ''' </summary>
    Public Sub GetData(uid As String, dateFrom As DateTime, dateTo As DateTime, additional As Boolean)
        Dim server As String = AppConfiguration.GetInstance.ServerAddress
        If (server = "*") Then
            server = "localhost"
        End If

        Dim client As New HttpClient
        client.BaseAddress = New Uri("http://" & server & ":" & AppConfiguration.GetInstance.WebServicePort)

        Dim all As Dynamic.ExpandoObject = Nothing
        Dim items As List(Of Dynamic.ExpandoObject) = Nothing

        ' The item request sends dates at day granularity (yyyy-MM-dd). A non-200 answer returns
        ' without raising OnDataReceived, so nothing is displayed.
        If (additional) Then

            Dim responseItems = client.GetAsync("/api/v3/db/stats/invoice/items?UID=" & AppConfiguration.GetInstance.UID & "&fromDate=" & dateFrom.ToString("yyyy-MM-dd") & "&toDate=" & dateTo.ToString("yyyy-MM-dd")).Result
            If (responseItems.StatusCode = 200) Then
                Dim responseItemsContent = responseItems.Content.ReadAsStringAsync.Result
                If Not String.IsNullOrEmpty(responseItemsContent) Then
                    items = JsonConvert.DeserializeObject(Of List(Of Dynamic.ExpandoObject))(responseItemsContent)
                End If
            Else
                Return

            End If
        End If

        ' The summary request uses the round-trip "o" format, which sends the full date, time and
        ' offset. A failed or empty response still raises the event, with all left as Nothing.
        Dim response = client.GetAsync("/api/v3/db/stats/all?UID=" & AppConfiguration.GetInstance.UID & "&fromDate=" & dateFrom.ToString("o") & "&toDate=" & dateTo.ToString("o")).Result

        If (response.StatusCode = 200) Then
            Dim responseContent = response.Content.ReadAsStringAsync.Result
            If Not String.IsNullOrEmpty(responseContent) Then
                all = JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(responseContent)
            End If
        End If

        RaiseEvent OnDataReceived(all, items)
    End Sub

    ''' <summary>
    ''' Marshals to the UI thread because GenerateFlow reads txtFilter and the session settings
    ''' before starting its own worker.
    ''' </summary>
    Public Sub GotData(e As Dynamic.ExpandoObject, b As List(Of Dynamic.ExpandoObject)) Handles Me.OnDataReceived
        Dispatcher.Invoke(
            Sub()
                GenerateFlow(e, b)
            End Sub)
    End Sub

    ''' <summary>
    ''' Keeps only the invoiceTaxes entries whose label resolves to the report's TaxGroup, and keeps
    ''' all of them when TaxGroup is Nothing. It relies on Newtonsoft deserializing JSON arrays
    ''' inside an ExpandoObject as List(Of Object), and it replaces the list on e in place.
    ''' </summary>
    Public Sub ApplyTaxFilterToDataSource(e As Dynamic.ExpandoObject)
        Dim ctx As PrintingContext = PrintingSessionManager.GetSessionContext()
        Dim lx = CType(CObj(e).invoiceTaxes, List(Of Object)).Where(Function(z As Object)
                                                                       Dim txID = WelroVo.TaxCore.Resolver.ResolveTaxToIndex(z.label)
                                                                       Return ctx.CurrentReport.TaxGroup Is Nothing OrElse txID = ctx.CurrentReport.TaxGroup
                                                                   End Function)
        CObj(e).invoiceTaxes = lx.ToList
    End Sub

    ''' <summary>
    ''' Works the same way as the tax filter, but on invoicePayments, resolving each entry's name
    ''' through Resolver.ResolvePaymentToIndex.
    ''' </summary>
    Public Sub ApplyPaymentsFilterToDataSource(e As Dynamic.ExpandoObject)
        Dim ctx As PrintingContext = PrintingSessionManager.GetSessionContext()
        Dim lx = CType(CObj(e).invoicePayments, List(Of Object)).Where(Function(z As Object)
                                                                          Dim txID = WelroVo.TaxCore.Resolver.ResolvePaymentToIndex(z.name)
                                                                          Return ctx.CurrentReport.PaymentType Is Nothing OrElse txID = ctx.CurrentReport.PaymentType
                                                                      End Function)
        CObj(e).invoicePayments = lx.ToList
    End Sub

    ''' <summary>
    ''' Keeps the invoiceTotals entries whose transactionType equals the report's TransactionType,
    ''' or all of them when that setting is Nothing.
    ''' </summary>
    Public Sub ApplyTransactionFilterToDataSource(e As Dynamic.ExpandoObject)
        Dim ctx As PrintingContext = PrintingSessionManager.GetSessionContext()
        Dim lx = CType(CObj(e).invoiceTotals, List(Of Object)).Where(Function(z As Object)
                                                                        Return z.transactionType = ctx.CurrentReport.TransactionType Or ctx.CurrentReport.TransactionType Is Nothing
                                                                    End Function)
        CObj(e).invoiceTotals = lx.ToList
    End Sub

    ''' <summary>
    ''' Reads all settings into locals and applies the three filters on the UI thread, then builds
    ''' the document on a worker. For example, a width of 80 gives the narrow layout with an
    ''' optional articles and invoices section, and 210 gives the A4 layout without that section.
    ''' </summary>
    Public Sub GenerateFlow(e As Dynamic.ExpandoObject, additional As List(Of Dynamic.ExpandoObject))
        Dim context As PrintingContext = PrintingSessionManager.GetSessionContext()
        Flow.Padding = New Thickness(10)
        Dim pageWidth As Double = context.CurrentReport.PrintSettings.PageWidth
        Dim fontName = context.CurrentReport.PrintSettings.FontFamily
        Dim dateFrom As DateTime? = context.CurrentReport.DateFrom
        Dim dateTo As DateTime? = context.CurrentReport.DateTo
        Dim showProducts As Boolean = context.CurrentReport.ShowProducts
        Dim showInvoices As Boolean = context.CurrentReport.ShowInvoices
        Dim _filterBy = txtFilter.Text


        ApplyTaxFilterToDataSource(e)
        ApplyPaymentsFilterToDataSource(e)
        ApplyTransactionFilterToDataSource(e)

        FlowHelper.ExecuteInThread(
            Sub()
                Try
                    ' The session context is set again inside the worker before any FlowHelper
                    ' call.
                    PrintingSessionManager.SetSessionContext(context.CurrentReport)
                    If (pageWidth <= 80) Then
                        Dim fl As FlowDocument
                        fl = FlowHelper.GenerateFlowContent(e, pageWidth, fontName, dateFrom, dateTo, AppConfiguration.GetInstance.UID)

                        If showInvoices Or showProducts Then
                            fl = FlowHelper.GenerateFlowArticlesContent(fl, additional, pageWidth, fontName, dateFrom, dateTo, AppConfiguration.GetInstance.UID, _filterBy, showProducts, showInvoices)
                        End If

                        FlowHelper.AppendFooter(fl)
                        RaiseEvent OnContentGeneratedEvent(fl)
                    Else
                        Dim fl As FlowDocument
                        fl = FlowHelper.GenerateFlowContentA4(e, pageWidth, fontName, dateFrom, dateTo, AppConfiguration.GetInstance.UID)
                        FlowHelper.AppendFooter(fl)

                        RaiseEvent OnContentGeneratedEvent(fl)
                    End If
                Catch ex As Exception

                End Try
            End Sub, True)


    End Sub

    ''' <summary>
    ''' Saving the document to XAML and parsing it on the UI thread creates a copy owned by the UI
    ''' dispatcher. The original was built on a worker thread and cannot be assigned to the viewer.
    ''' PageWidth is reapplied after parsing.
    ''' </summary>
    Public Sub OnContentGenerated(fl As FlowDocument)
        Dim xaml = Markup.XamlWriter.Save(fl)
        Dim pageWidth As Double = fl.PageWidth
        Dispatcher.Invoke(
        Sub()
            Flow.Document = Windows.Markup.XamlReader.Parse(xaml)
            Flow.Document.PageWidth = pageWidth
            GlobalGUI._MainWindow.Animate(0, 100, 100)
        End Sub)
    End Sub

    Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs) Handles btnBack.Click
        Me.Host.GoBack()
    End Sub

    Private Sub btnPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPrint.Click

        ' TextWidth.Text is converted implicitly for the subtraction, so non-numeric text throws
        ' here.
        FlowHelper.PrintDocument(OptionsPrinterName.Text, Flow.Document, TextWidth.Text - 5)
    End Sub

    Private Sub btnCalculateHeight_Click(sender As Object, e As RoutedEventArgs) Handles btnCalculateHeight.Click
        ' Fixes the page height to the value FlowHelper computes for the document currently shown.
        Flow.Document.PageHeight = FlowHelper.CalculateFlowHeight(Flow.Document)
    End Sub

    ''' <summary>
    ''' Makes the selected report the DataContext and loads its stored options into the fields. The
    ''' save button shows the Save icon when nothing is selected and the file icon otherwise.
    ''' </summary>
    Private Sub reportName_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles reportName.SelectionChanged
        DataContext = reportName.SelectedItem
        Try
            If DataContext Is Nothing Then
                CType(buttonSave.Content, ImageAwesome).Icon = FontAwesomeIcon.Save
                Exit Sub
            End If
            CType(buttonSave.Content, ImageAwesome).Icon = FontAwesomeIcon.FileTextOutline
            Dim rep As ReportsConfiguration.Report = DataContext
            OptionsFontSize.Text = ReportsConfiguration.GetInstance.GetOptions(Of Double)(rep.Name, "DefaultFontSize", 12)
            OptionsHeaderSize.Text = ReportsConfiguration.GetInstance.GetOptions(Of Double)(rep.Name, "HeaderFontSize", 21)
            OptionsLogo.Text = rep.PrintSettings.Logo
            OptionsFontFamily.Text = rep.PrintSettings.FontFamily
            OptionsPageMargin.Text = rep.PrintSettings.Margin.ToString
            OptionsPrinterName.Text = rep.PrintSettings.PrinterName
            OptionsDocumentTitle.Text = rep.Title

            SetDateTime(rep)
            If rep.ReportType = ReportsConfiguration.Report.ReportTypes.Daily Then

            Else

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Creates the ExpandoObject contexts whose dt, hour and minute members GetDateTimeFrom and
    ''' GetDateTimeTo read later, and also pushes the same values into the picker properties.
    ''' DateFrom and DateTo must have values, otherwise .Value throws.
    ''' </summary>
    Public Sub SetDateTime(rep As ReportsConfiguration.Report)
        Dim dynObj As Object = New Dynamic.ExpandoObject
        dynObj.dt = rep.DateFrom
        dynObj.hour = rep.StartingHour
        dynObj.minute = rep.StartingMinute
        dtp.DataContext = dynObj
        dtp.TestProp = Now.ToString
        DatePicker1.DataContext = dynObj

        ' DataContexts
        Dim dynObj2 As Object = New Dynamic.ExpandoObject
        dynObj2.dt = rep.DateTo
        dynObj2.hour = rep.EndingHour
        dynObj2.minute = rep.EndingMinute
        DatePicker2.DataContext = dynObj2

        DatePicker2.HourValue = rep.EndingHour
        DatePicker2.MinuteValue = rep.EndingMinute
        DatePicker1.HourValue = rep.StartingHour
        DatePicker1.MinuteValue = rep.StartingMinute
        DatePicker1.DateValue = CStr(rep.DateFrom.Value)
        DatePicker2.DateValue = CStr(rep.DateTo.Value)
    End Sub

    ''' <summary>
    ''' Unlike btnShow_Click, reports an exception from SaveReport to the user with its message.
    ''' </summary>
    Private Sub buttonSave_Click(sender As Object, e As RoutedEventArgs) Handles buttonSave.Click
        Try
            SaveReport()
        Catch ex As Exception
            NotificationsController.Notify("Report settings could not be saved: " & ex.Message, "Error", NotificationsController.NotificationIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' After confirmation, removes the report from the list bound to the selector. The change is
    ''' not written to storage here; ReportsConfiguration.Save runs on the next SaveReport.
    ''' </summary>
    Private Sub buttonDel_Click(sender As Object, e As RoutedEventArgs) Handles buttonDel.Click
        If (reportName.SelectedItem IsNot Nothing) Then
            If (MsgBox("Da li ste sigurni da želite da obrišete izveštaj?", MsgBoxStyle.YesNo, "Upozorenje") = MsgBoxResult.Yes) Then
                Dim cfg = reportName.ItemsSource
                If Not cfg Is Nothing Then
                    CType(cfg, IList).Remove(reportName.SelectedItem)
                End If

            End If
        End If
        reportName.Items.Refresh()
    End Sub

    Private Sub tabControl_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tabControl.SelectionChanged

    End Sub

    Private Sub includeArticles_Checked(sender As Object, e As RoutedEventArgs) Handles includeArticles.Checked

    End Sub

    ''' <summary>
    ''' Integer and name pair type; the combos in this view are filled with ComboCheckboxItem
    ''' instead.
    ''' </summary>
    Public Class ComboBoxValue
        Public Property Value As Integer
        Public Property Name As String

    End Class

End Class
