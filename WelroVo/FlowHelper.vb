' Builds and prints WPF flow documents for sales reports: a narrow receipt layout, an A4 layout
' made of tables, and an optional listing by invoice and by item. All three are filled from
' late-bound report data whose totals are signed by transaction type. Receipt text is laid out in
' fixed character columns. A page width in millimetres becomes a column count, and the padding
' helpers align each field so a line fills that count. The generators put everything into one
' Section that is the document's first block, and the footer, the article listing and the print
' routine all cast Blocks(0) to Section. Printing clones the document through XAML, sizes its page
' from a measured content height and sends it to a print queue matched by name.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports System.Windows.Controls
Imports System.Printing
Imports System.Windows.Media.Imaging
Imports System.IO
Public Module FlowHelper
    ''' <summary>
    ''' Runs the action on a new background thread and returns at once without waiting. Because
    ''' IsBackground is set, the thread does not keep the process alive at exit. Pass isSta as True
    ''' when the action creates or touches WPF objects, since those need a single-threaded
    ''' apartment. An exception thrown by the action is caught inside the thread and never reaches
    ''' the caller.
    ''' </summary>
    Public Sub ExecuteInThread(action As Action, Optional ByVal isSta As Boolean = False)
        Dim worker As New System.Threading.Thread(Sub()
                                                      Try
                                                          action.Invoke()
                                                      Catch ex As Exception

                                                      End Try
                                                  End Sub)

        worker.IsBackground = True
        If isSta = True Then
            ' The apartment state has to be set before Start, because SetApartmentState throws
            ' once the thread is running.
            worker.SetApartmentState(System.Threading.ApartmentState.STA)
        End If
        worker.Start()

    End Sub
    ''' <summary>
    ''' Returns the laid-out height of an empty, wrapping TextBlock that uses the given font and is
    ''' constrained to the given width. CalculateFlowHeight uses it as a fallback line height when a
    ''' paragraph's character rectangle has no finite height.
    ''' </summary>
    Public Function GetTextHeight(fontfamily As String, fontsize As Double, pageWidth As Double) As Double
        Dim sampleText As New System.Windows.Controls.TextBlock
        sampleText.FontSize = fontsize
        sampleText.FontFamily = New System.Windows.Media.FontFamily(fontfamily)
        sampleText.Width = pageWidth
        sampleText.TextWrapping = System.Windows.TextWrapping.Wrap

        ' Measure followed by Arrange is what sets ActualHeight; without the arrange pass the
        ' returned height stays 0.
        sampleText.Measure(New System.Windows.Size(Double.PositiveInfinity, Double.PositiveInfinity))
        sampleText.Arrange(New System.Windows.Rect(sampleText.DesiredSize))

        Return sampleText.ActualHeight

    End Function
    ''' <summary>
    ''' Estimates the content height of a flow document by laying out a copy as one endless page and
    ''' then summing heights. For each Run in each Paragraph it adds a text line height, and for
    ''' each BlockUIContainer it adds the image height. Each top-level block must be a Section.
    ''' PrintDocument uses the result as the page height of a receipt.
    ''' </summary>
    Public Function CalculateFlowHeight(flow As Documents.FlowDocument) As Double

        ' totalHeight is an Integer, so each sum of it and a Double height is rounded back to a
        ' whole number when assigned.
        Dim totalHeight As Integer = 0

        Dim reader As New FlowDocumentReader
        ' The document is copied through XAML so that the reader hosts the copy and the caller's
        ' document stays unattached. A FlowDocument can belong to only one host at a time.
        Dim nFlow As FlowDocument = XamlReader.Parse(XamlWriter.Save(flow))

        reader.Document = nFlow
        Dim paginator As DocumentPaginator = CType(nFlow, IDocumentPaginatorSource).DocumentPaginator
        ' The width is kept and the height is made infinite, so pagination puts all content on one
        ' page. ComputePageCount then forces the layout that GetCharacterRect needs below.
        Dim mySize As Size = New Size(paginator.PageSize.Width, Double.PositiveInfinity)
        paginator.PageSize = mySize
        paginator.ComputePageCount()

        Dim pageHeight As Double
        ' The height of this single page is used only when a block's rectangle comes back with an
        ' infinite Y.
        pageHeight = paginator.GetPage(0).Size.Height

        For Each outerBlock As Block In nFlow.Blocks

            Dim blockRect As Rect
            blockRect = outerBlock.ElementStart.GetCharacterRect(LogicalDirection.Forward)

            If blockRect.Y < 0 Then
                blockRect.Y = blockRect.Height
            End If

            If Double.IsInfinity(blockRect.Y) Then
                blockRect = New Rect(0, 0, pageHeight, pageHeight)
            End If

            If blockRect <> Nothing Then

            End If

            If True Then
                ' Each top-level block is cast to Section, so a top-level block of any other type
                ' raises InvalidCastException.
                For Each blok As Block In CType(outerBlock, Section).Blocks
                    Dim rc As Rect
                    rc = blok.ElementEnd.GetCharacterRect(LogicalDirection.Forward)

                    Debug.WriteLine(blok.GetType().ToString)
                    ' Only Paragraph and BlockUIContainer children add height; tables, lists and
                    ' other block types add nothing.
                    If blok.GetType = GetType(System.Windows.Documents.Paragraph) Then
                        ' The loop adds one height per Run, each taken from the paragraph's first
                        ' character. A paragraph with three Runs whose first line is 16 high
                        ' therefore adds 48, and LineBreak inlines add nothing.
                        For Each ln As Inline In CType(blok, Paragraph).Inlines
                            If ln.GetType = GetType(Run) Then
                                ' The fallback size is the family's line spacing times the run's
                                ' font size. A line spacing of 1.2 at size 10 gives 12.
                                Dim lineHeight As Double = CType(ln, Run).FontFamily.LineSpacing * CType(ln, Run).FontSize

                                Dim roct As Rect
                                roct = blok.ElementStart.GetCharacterRect(LogicalDirection.Forward)

                                ' When the position has no finite height, an empty TextBlock is
                                ' measured instead. It uses the original document's font family
                                ' and page width, with the line height computed above as its font
                                ' size.
                                If Double.IsInfinity(roct.Height) Then

                                    totalHeight = totalHeight + GetTextHeight(flow.FontFamily.ToString, lineHeight, flow.PageWidth)

                                Else
                                    totalHeight = totalHeight + roct.Height
                                End If

                            Else

                            End If
                        Next
                    Else
                        If blok.GetType = GetType(BlockUIContainer) Then
                            ' The container's child must be an Image, or the cast throws. Its
                            ' ActualHeight is read as it stands and is not remeasured here.
                            totalHeight = totalHeight + CType(CType(blok, BlockUIContainer).Child, Image).ActualHeight
                        End If
                        Debug.WriteLine("Stop")
                    End If
                Next
            End If


        Next


        Debug.WriteLine("*** Total Height: " & totalHeight)

        Return totalHeight
    End Function
    ''' <summary>
    ''' Chooses a paper width in device units from a column count. Up to 32 columns gives 55 mm
    ''' (about 207.87), up to 40 gives 80 mm (about 302.36), and above 40 the result is 0 because
    ''' pixels is never assigned. The margin argument does not take part.
    ''' </summary>
    Public Function GetPixelsFromColumnNum(columns As Integer, margin As Double) As Double
        Dim pixels As Double
        If columns <= 32 Then
            pixels = GetPixelsFromMillimeters(55)
        Else
            If columns <= 40 Then
                pixels = GetPixelsFromMillimeters(80)
            Else

            End If
        End If
        Return pixels
    End Function
    ''' <summary>
    ''' Converts a paper width in millimetres to a number of monospaced columns. It subtracts the
    ''' margin and divides by a character width that grows with the paper width. Examples with
    ''' margin 10: 55 mm gives Floor(45/1.4) = 32, 58 mm gives Floor(48/1.45) = 33, 60 mm gives
    ''' Floor(50/1.5) = 33, and 70 mm gives Floor(60/1.75) = 34.
    ''' </summary>
    Public Function GetColumnsFromMillimeters(mm As Double, margin As Double) As Double
        If mm <= 55 Then
            Return Math.Floor((mm - margin) / 1.4)
        Else
            If mm <= 58 Then
                Return Math.Floor((mm - margin) / 1.45)
            Else
                If mm <= 60 Then
                    Return Math.Floor((mm - margin) / 1.5)
                Else
                    If mm <= 70 Then
                        Return Math.Floor((mm - margin) / 1.75)
                    End If
                    ' Above 70 mm the result is not floored. 80 mm gives exactly 40, but 90 mm
                    ' gives 80/1.75 = 45.71, which callers storing it in an Integer round to 46.
                    Return (mm - margin) / 1.75
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Multiplies by a fixed factor, so 80 mm gives about 302.36 units and 210 mm about 793.70.
    ''' </summary>
    Public Function GetPixelsFromMillimeters(mm As Double) As Double
        Return mm * 3.7795275591
    End Function
    ''' <summary>
    ''' This is the exact inverse of GetPixelsFromMillimeters. The report generators chain the two,
    ''' which returns the original millimetre width up to floating-point rounding.
    ''' </summary>
    Public Function GetMillimetersFromPixels(pixels As Double) As Double
        Return pixels / 3.7795275591
    End Function
    ''' <summary>
    ''' Sets the section's font family and then its font size. A size configured for the current
    ''' report takes priority. Otherwise the size is picked from a small table keyed by family and
    ''' column count.
    ''' </summary>
    Public Sub SetFontSettings(s As Section, FontFamily As String, lineWidth As Double)


        s.FontFamily = New System.Windows.Media.FontFamily(FontFamily)

        ' When a session context with a current report exists, the report's DefaultFontSize option
        ' is used, with 12 passed as the fallback. The early Return skips the family table
        ' entirely.
        Dim cctx As PrintingContext = PrintingSessionManager.GetSessionContext()
        If cctx IsNot Nothing Then
            If cctx.CurrentReport IsNot Nothing Then
                Dim f As Double = ReportsConfiguration.GetInstance.GetOptions(Of Double)(cctx.CurrentReport.Name, "DefaultFontSize", 12)
                s.FontSize = f
                Return
            End If

        End If
        ' lineWidth is a column count. For example, Consolas gets 10 at 32 columns, 9 at 33 to 35
        ' columns and 12 above that. Any family not listed leaves FontSize unset, so the section
        ' inherits its size.
        Select Case FontFamily
            Case "Consolas"
                If lineWidth <= 32 Then
                    s.FontSize = 10
                Else
                    If lineWidth <= 35 Then
                        s.FontSize = 9
                    Else
                        s.FontSize = 12
                    End If
                End If
            Case "Unifont"
                If lineWidth <= 32 Then
                    s.FontSize = 10
                Else
                    If lineWidth <= 35 Then
                        s.FontSize = 10.5
                    Else
                        s.FontSize = 13
                    End If
                End If
            Case "Fira Mono"
                If lineWidth <= 32 Then
                    s.FontSize = 9
                Else
                    If lineWidth <= 35 Then
                        s.FontSize = 9
                    Else
                        s.FontSize = 11
                    End If
                End If

        End Select


    End Sub

    ''' <summary>
    ''' Prints a copy of the document on the first queue whose name contains printerName. Pagewidth
    ''' is in millimetres. Widths above 80 switch to an A4-sized page; smaller widths get a receipt
    ''' page whose height comes from CalculateFlowHeight.
    ''' </summary>
    Public Sub PrintDocument(printerName As String, doc As FlowDocument, Pagewidth As Double)

        ' The XAML round trip gives a separate document to resize and print, leaving the caller's
        ' document untouched.
        Dim docStream = XamlWriter.Save(doc)
        Dim textReader As New StringReader(docStream)
        Dim docReader As Xml.XmlReader = Xml.XmlReader.Create(textReader)
        Dim nDoc As FlowDocument = XamlReader.Load(docReader)

        Dim pdialog As New System.Windows.Controls.PrintDialog
        Dim server As New PrintServer
        ' String.Contains is ordinal and case-sensitive. If no queue name matches, the dialog
        ' keeps its default queue.
        For Each printer As PrintQueue In server.GetPrintQueues
            If printer.Name.Contains(printerName) Then
                pdialog.PrintQueue = printer
                Exit For
            End If
        Next
        ' The height is measured on the original document, not on the copy.
        nDoc.PageHeight = FlowHelper.CalculateFlowHeight(doc)
        ' In this branch the measured height is replaced. The height ends at 297 mm (about 1122.5
        ' units), with a 210 mm column width and 20 units of padding. The page width is not
        ' changed here.
        If Pagewidth > 80 Then

            nDoc.PageHeight = GetPixelsFromMillimeters(210)
            nDoc.ColumnWidth = GetPixelsFromMillimeters(210)

            nDoc.PageHeight = GetPixelsFromMillimeters(297)
            nDoc.PagePadding = New System.Windows.Thickness(20)
        Else
            nDoc.PageWidth = FlowHelper.GetPixelsFromMillimeters(Pagewidth)


            ' The match on "pdf" ignores case. Such queues get 5 units of padding and 160 extra
            ' units of height.
            If printerName.ToLower.Contains("pdf") Then
                nDoc.PagePadding = New System.Windows.Thickness(5)
                nDoc.PageHeight += 160
            Else
            End If
        End If
        ' The first block must be a Section, as the report generators create it; any other block
        ' type raises InvalidCastException.
        CType(nDoc.Blocks(0), Section).Padding = New System.Windows.Thickness(5)
        ' This prints straight to the selected queue without showing the dialog. The string is the
        ' job description.
        pdialog.PrintDocument(CType(nDoc, System.Windows.Documents.IDocumentPaginatorSource).DocumentPaginator, "Printing FlowDocument")
    End Sub
    ''' <summary>
    ''' Appends a footer paragraph to the first Section of the document. The footer holds the
    ''' current local date and time and the file version of the executable in the application base
    ''' directory, both at size 9.
    ''' </summary>
    Public Sub AppendFooter(flow As FlowDocument)
        Dim ffooter As New Paragraph()
        ffooter.TextAlignment = TextAlignment.Left

        ffooter.Inlines.Add(New LineBreak())

        ffooter.Inlines.Add(New Run("Datum i vreme: " & Now().ToString("dd.MM.yyyy HH:mm:ss")) With {
            .FontSize = 9
        })


        ffooter.Inlines.Add(New LineBreak())
        ' FileVersionInfo.GetVersionInfo throws FileNotFoundException when the executable is not
        ' at that path.
        ffooter.Inlines.Add(New Run("WelroVo-CP verzija: " & System.Diagnostics.FileVersionInfo.GetVersionInfo(AppDomain.CurrentDomain.BaseDirectory & "\WelroVo-CP.exe").FileVersion.ToString) With {
            .FontSize = 9
        })
        ffooter.Inlines.Add(New LineBreak())

        ffooter.Inlines.Add(New Run(" "))
        ffooter.Inlines.Add(New LineBreak())
        ' After a line holding only a space, a 2-point "." run forms the footer's last line, so
        ' that line has visible content.
        ffooter.Inlines.Add(New Run(".") With {
            .FontSize = 2
        })


        ' Requires the document's first block to be a Section.
        CType(flow.Blocks(0), Section).Blocks.Add(ffooter)

    End Sub
    ''' <summary>
    ''' Sums sold and refunded quantities and amounts per item name over the invoices e. Each
    ''' invoice is optionally limited to a date range, and each item to a name filter. Sales
    ''' (transactionType 0) add and refunds (1) subtract. Only invoiceType "0" or "4" is counted.
    ''' Optionally it lists each matching invoice, the item totals and a grand total. Everything
    ''' goes into one paragraph appended to the first Section of fl.
    ''' </summary>
    Public Function GenerateFlowArticlesContent(fl As FlowDocument, e As List(Of Dynamic.ExpandoObject),
                                ByVal PageWidth As Double,
                                ByVal FontName As String,
                                DateFrom As DateTime,
                                dateTo As DateTime,
                                uid As String,
                                Optional filter As String = "",
                                Optional ByVal showArticles As Boolean = False,
                                Optional ByVal showInvoices As Boolean = False)

        ' cv is the line width in characters. 80 mm gives 40 columns and 58 mm gives 33.
        Dim cv As Integer = GetColumnsFromMillimeters(GetMillimetersFromPixels(GetPixelsFromMillimeters(PageWidth)), 10)

        Dim f As New Paragraph
        f.TextAlignment = TextAlignment.Left

        If showInvoices Then
            AddInlineWithBoldTextAndLineBreak(f, "Promet po računima")
            AddInlineWithLineBreak(f, FormatLine("", cv, "="c))
        End If
        Dim articles As New Dictionary(Of String, Double)
        Dim articlesQty As New Dictionary(Of String, Double)
        Dim total As Double = 0.0
        For Each t As Object In e
            Dim sellInv As Boolean = False
            ' The date filter applies only when both bounds are set; Date.MinValue means no bound.
            ' Both ends are inclusive.
            If DateFrom <> Date.MinValue And dateTo <> Date.MinValue Then
                ' DateTime.Parse uses the current culture and throws FormatException on text it
                ' cannot read.
                Dim invD As DateTime = DateTime.Parse(t.dateAndTime)
                If invD >= DateFrom And invD <= dateTo Then
                Else
                    Continue For
                End If
            End If
            ' invoiceType is compared with the strings "0" and "4" through late binding. Invoices
            ' of other types, or with other transaction types, are skipped entirely.
            If t.transactionType = 0 And (t.invoiceType = "0" Or t.invoiceType = "4") Then

                For Each ls In t.items
                    ' The match ignores case, and an empty filter matches every item because any
                    ' string contains the empty string.
                    If ls.name.ToLower.Contains(filter.ToLower) Then


                        ' Both dictionaries gain a key together, so they always hold the same
                        ' names. The listing loop relies on this when it reads articlesQty(k.Key).
                        ' Keys are exact names, so names differing only in case are kept apart.
                        If Not articlesQty.ContainsKey(ls.name) Then

                            articlesQty.Add(ls.name, 0)
                            articles.Add(ls.name, 0)


                        End If
                        articlesQty(ls.name) += ls.quantity
                        articles(ls.name) += ls.totalAmount
                        total = total + ls.totalAmount
                        ' Only invoices with at least one matching item are listed.
                        sellInv = True

                    End If
                Next
                If sellInv And showInvoices Then
                    ' Above 35 columns each invoice takes two lines: the file name padded to cv -
                    ' 12 plus the amount right-aligned in 12, then the time plus a 10-character
                    ' status. At 40 columns that is 28 + 12.
                    If cv > 35 Then
                        AddInlineWithLineBreak(f, FlowHelper.FormatLine(t.fileName, cv - 12, " "c) + FlowHelper.FormatLineReverse(CDbl(t.amount).ToString("N2"), 12, " "c))
                        AddInlineWithLineBreak(f, FlowHelper.FormatLine(" " & DateTime.Parse(t.dateAndTime.ToString).ToString("dd.MM.yyyy HH:mm:ss"), cv - 10, " "c) + FlowHelper.FormatLineReverse(If(t.status = "4", "Poslato", "U obradi"), 10, " "c))
                    Else
                        ' Narrow layout: file name, time, amount and status each go on their own
                        ' line, with the amount and status right-aligned to the full width.
                        AddInlineWithLineBreak(f, FlowHelper.FormatLine(t.fileName, cv - 12, " "c))
                        AddInlineWithLineBreak(f, FlowHelper.FormatLine(" - " & DateTime.Parse(t.dateAndTime.ToString).ToString("dd.MM.yyyy HH:mm:ss"), cv - 10, " "c))
                        AddInlineWithLineBreak(f, FlowHelper.FormatLineReverse(CDbl(t.amount).ToString("N2"), cv, " "c))

                        AddInlineWithLineBreak(f, FlowHelper.FormatLineReverse(If(t.status = "4", "Poslato", "U obradi"), cv, " "c))

                    End If

                End If
            Else
                ' Refunds mirror the sale branch but subtract. The wide layout starts above 32
                ' columns here, not 35, and the status text for anything other than "4" differs.
                If t.transactionType = 1 And (t.invoiceType = "0" Or t.invoiceType = "4") Then
                    Dim refinv As Boolean = False
                    For Each ls In t.items
                        If ls.name.ToLower.Contains(filter.ToLower) Then
                            If Not articlesQty.ContainsKey(ls.name) Then
                                articlesQty.Add(ls.name, 0)
                                articles.Add(ls.name, 0)
                            End If
                            articlesQty(ls.name) -= ls.quantity
                            articles(ls.name) -= ls.totalAmount
                            total = total - ls.totalAmount
                            refinv = True
                        End If
                    Next
                    If refinv And showInvoices Then
                        If cv > 32 Then
                            AddInlineWithLineBreak(f, FlowHelper.FormatLine(t.fileName, cv - 12, " "c) + FlowHelper.FormatLineReverse(CDbl(t.amount).ToString("N2"), 12, " "c))
                            AddInlineWithLineBreak(f, FlowHelper.FormatLine(" " & DateTime.Parse(t.dateAndTime.ToString).ToString("dd.MM.yyyy HH:mm:ss"), cv - 10, " "c) + FlowHelper.FormatLineReverse(If(t.status = "4", "Poslato", "Nije poslato"), 10, " "c))

                        Else

                            AddInlineWithLineBreak(f, FlowHelper.FormatLine(t.fileName, cv - 12, " "c))
                            AddInlineWithLineBreak(f, FlowHelper.FormatLine(" - " & DateTime.Parse(t.dateAndTime.ToString).ToString("dd.MM.yyyy HH:mm:ss"), cv - 10, " "c))
                            ' Only this narrow refund layout prints the amount negated; the wide
                            ' refund layout prints t.amount as stored.
                            AddInlineWithLineBreak(f, FlowHelper.FormatLineReverse(CDbl(-t.amount).ToString("N2"), cv, " "c))

                            AddInlineWithLineBreak(f, FlowHelper.FormatLineReverse(If(t.status = "4", "Poslato", "Nije poslato"), cv, " "c))

                        End If

                    End If
                End If
            End If
        Next
        ' The invoice section closes with a rule and the signed total of the matching items, not
        ' the sum of the invoice amounts.
        If showInvoices Then
            AddInlineWithLineBreak(f, FlowHelper.FormatLine("", cv, "="c))
            AddInlineWithLineBreak(f, FlowHelper.FormatLine("Total:", cv - 12, " "c) + FlowHelper.FormatLineReverse(total.ToString("N2"), 12, " "c))
            f.Inlines.Add(New LineBreak())
            f.Inlines.Add(New LineBreak())
        End If
        ' Item totals are listed in first-seen order, which is the order in which the dictionaries
        ' received their keys.
        If showArticles Then
            f.Inlines.Add(New Run("Promet po stavkama") With {
                .FontWeight = FontWeights.Bold
            })

            f.Inlines.Add(New LineBreak())
            f.Inlines.Add(New Run(FormatLine("", cv, "="c)))
            f.Inlines.Add(New LineBreak())


            For Each k In articles
                ' Below 60 columns each item takes two lines. From 60 up, one line holds the name
                ' in cv - 20, the quantity in 8 and the amount in 12, so 64 columns splits as 44 +
                ' 8 + 12.
                If (cv - 20) < 40 Then
                    AddInlineWithLineBreak(f, FlowHelper.FormatLine(k.Key, cv, " "))
                    ' The second line right-aligns "X " and the quantity in 10 characters and the
                    ' amount in the remaining cv - 10.
                    AddInlineWithLineBreak(f, FlowHelper.FormatLineReverse("X " & articlesQty(k.Key), 10, " "c) + FlowHelper.FormatLineReverse(k.Value.ToString("N2"), cv - 10, " "c))
                Else
                    AddInlineWithLineBreak(f, FlowHelper.FormatLine(k.Key, cv - 20, " "c) + FlowHelper.FormatLine("X " & articlesQty(k.Key), 8, " "c) + FlowHelper.FormatLineReverse(k.Value.ToString("N2"), 12, " "c))

                End If
            Next

            AddInlineWithLineBreak(f, FlowHelper.FormatLine("", cv, "="c))

            ' With Unifont the total is right-aligned in 19 characters, so the line is cv - 1
            ' wide; other fonts use 20 and fill all cv columns.
            If FontName = "Unifont" Then
                f.Inlines.Add(New Run(FlowHelper.FormatLine("Grand total:", cv - 20, " "c) + FlowHelper.FormatLineReverse(total.ToString("N2"), 19, " "c)) With {
                    .FontWeight = FontWeights.Bold
                })


            Else


                f.Inlines.Add(New Run(FlowHelper.FormatLine("Grand total:", cv - 20, " "c) + FlowHelper.FormatLineReverse(total.ToString("N2"), 20, " "c)) With {
            .FontWeight = FontWeights.Bold
                })


            End If

        End If
        ' fl must already have a Section as its first block, as the report generators create it.
        CType(fl.Blocks(0), Section).Blocks.Add(f)

        Return fl

    End Function

    ''' <summary>
    ''' PadRight never truncates, so text longer than length comes back whole and the line grows. A
    ''' negative length throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Function FormatLine(e As String, length As Integer, paddingChar As Char) As String
        Return e.PadRight(length, paddingChar)
    End Function
    ''' <summary>
    ''' This is the right-aligning counterpart, with the same no-truncation and negative-length
    ''' rules as FormatLine.
    ''' </summary>
    Public Function FormatLineReverse(e As String, length As Integer, paddingChar As Char) As String
        Return e.PadLeft(length, paddingChar)
    End Function
    ''' <summary>
    ''' Maps a payment type key, ignoring case, to its display label. Unknown keys return "-", and a
    ''' null key throws on ToLower.
    ''' </summary>
    Public Function GetPaymentTypeLabel(e As String) As String
        Select Case e.ToLower
            Case "cash"
                Return "Keš"
            Case "card"
                Return "Kartica"
            Case "wiretransfer"
                Return "Prenos na račun"
            Case "other"
                Return "Drugo bezg. plaćanje"
            Case "mobilemoney"
                Return "Instant plaćanje"
            Case "voucher"
                Return "Vaučer"
            Case "check"
                Return "Ček"
        End Select
        Return "-"
    End Function
    ''' <summary>
    ''' Builds the A4 version of the report as one Section. It contains an optional company header
    ''' with a logo, a title and date range, and three tables: taxes, payments and transaction
    ''' types. Each table has a header row, signed data rows and a bold total row. data is
    ''' late-bound and must expose invoiceTaxes, invoicePayments and invoiceTotals.
    ''' </summary>
    Public Function GenerateFlowContentA4(e As Dynamic.ExpandoObject,
                                ByVal PageWidth As Double,
                                ByVal FontName As String,
                                DateFrom As DateTime,
                                dateTo As DateTime,
                                uid As String) As FlowDocument

        Dim data As Object = e

        Dim pp As PrintingContext = PrintingSessionManager.GetSessionContext

        Dim fl As New Documents.FlowDocument
        fl.FontFamily = New System.Windows.Media.FontFamily(FontName)

        fl.Foreground = Media.Brushes.Black
        ' The page is 5 mm narrower than PageWidth and has no page padding; the section padding
        ' supplies the margins.
        fl.PageWidth = GetPixelsFromMillimeters(PageWidth - 5)


        fl.PagePadding = New Windows.Thickness(0, 0, 0, 0)
        ' Here the column count only feeds SetFontSettings, which CInt rounds to a whole number.
        Dim cv As Double = GetColumnsFromMillimeters(GetMillimetersFromPixels(GetPixelsFromMillimeters(PageWidth)), 10)

        Dim ns As New Documents.Section
        ns.Background = Media.Brushes.White
        ns.Padding = New Windows.Thickness(10, 15, 0, 0)
        SetFontSettings(ns, FontName, CInt(cv))

        ' This total counts only invoiceType 0 or 4: sales add and every other transaction type
        ' subtracts. Other invoice types contribute 0. The payment table compares against it.
        Dim invoicesTotal As Double = Linq.Enumerable.Sum(CType(data.invoiceTotals, List(Of Object)),
    Function(tot As Object) As Double
        If tot.transactionType = 0 Then

            If tot.invoiceType = 4 Or tot.invoiceType = 0 Then
                Return tot.totalAmount
            End If
        Else
            If tot.invoiceType = 4 Or tot.invoiceType = 0 Then
                Return -CDbl(tot.totalAmount)
            End If
        End If
        Return 0
    End Function)

        Dim cmp As Object = Nothing

        ' The company header is built only when company.json exists in the Invoices folder under
        ' the configured web service path.
        If System.IO.File.Exists(WelroVo.Core.AppConfiguration.GetInstance.WebServicePath & "\Invoices\company.json") Then
            Dim companyTable As New System.Windows.Documents.Table

            companyTable.Columns.Add(New System.Windows.Documents.TableColumn)
            companyTable.Columns.Add(New System.Windows.Documents.TableColumn)

            Dim companyRows As New System.Windows.Documents.TableRowGroup
            companyTable.RowGroups.Add(companyRows)


            Dim companyRow As New System.Windows.Documents.TableRow

            ' The JSON is read as an ExpandoObject, so Name, Address and TaxNumber are read
            ' late-bound and must exist in the file.
            cmp = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(System.IO.File.ReadAllText(WelroVo.Core.AppConfiguration.GetInstance.WebServicePath & "\Invoices\company.json"))
            ' When deserialization yields nothing, the row holds only the logo cell.
            If Not cmp Is Nothing Then
                Dim prj As New Paragraph

                prj.Inlines.Add(New Run(cmp.Name) With {
                    .FontSize = 18
                })

                prj.Inlines.Add(New LineBreak())
                prj.Inlines.Add(New Run(cmp.Address) With {
                    .FontSize = 18
                })

                prj.Inlines.Add(New LineBreak())

                prj.Inlines.Add(New Run(cmp.TaxNumber) With {
                    .FontSize = 18
                })
                prj.Inlines.Add(New LineBreak())
                prj.Inlines.Add(New Run(WelroVo.Core.AppConfiguration.GetInstance.UID) With {
                    .FontSize = 18
                })
                prj.Inlines.Add(New LineBreak())

                companyRow.Cells.Add(New TableCell(prj))
            End If


            Dim logoContainer As New BlockUIContainer
            logoContainer.Margin = New Windows.Thickness(10)
            ' The report's PrintSettings.Logo file name replaces the default logo.jpg when a
            ' session context, current report and print settings are all present.
            Dim logoPath As String = AppDomain.CurrentDomain.BaseDirectory & "\src\printing\logo.jpg"

            If Not pp Is Nothing Then
                If Not pp.CurrentReport Is Nothing Then
                    If Not pp.CurrentReport.PrintSettings Is Nothing Then
                        logoPath = AppDomain.CurrentDomain.BaseDirectory & "\src\printing\" & pp.CurrentReport.PrintSettings.Logo
                    End If
                End If
            End If
            ' If the logo file is missing, a remote image is loaded instead, at width 100 rather
            ' than 180.
            If System.IO.File.Exists(logoPath) Then
                logoContainer.Child = New Controls.Image() With {.Source = New BitmapImage(New Uri(logoPath)), .HorizontalAlignment = HorizontalAlignment.Right, .Width = 180}

            Else
                logoContainer.Child = New Controls.Image() With {.Source = New BitmapImage(New Uri("https://assets.vendor.example/updater/content/images/logo.png")), .HorizontalAlignment = HorizontalAlignment.Right, .Width = 100}

            End If

            companyRow.Cells.Add(New TableCell(logoContainer))
            companyRows.Rows.Add(companyRow)
            ns.Blocks.Add(companyTable)
        End If

        ' Requires a session context with a current report; the title is read from it directly.
        ns.Blocks.Add(New Paragraph(New Run(pp.CurrentReport.Title) With {.FontSize = 21}))
        ns.Blocks.Add(New Paragraph(New Run("Datum: " & DateFrom.ToString("dd.MM.yyyy") & "-" & dateTo.ToString("dd.MM.yyyy.")) With {.FontSize = 14}))


        ns.Blocks.Add(New Paragraph(New Run("Porez") With {
            .FontSize = 15
        }))

        Dim table1 As Table = New Table()

        ' The three equal star widths split the table width into thirds.
        table1.Columns.Add(New TableColumn() With {.Width = New GridLength(0.5, GridUnitType.Star)})
        table1.Columns.Add(New TableColumn() With {.Width = New GridLength(0.5, GridUnitType.Star)})
        table1.Columns.Add(New TableColumn() With {.Width = New GridLength(0.5, GridUnitType.Star)})

        Dim invoiceTotal As Double = 0

        Dim tbg As New TableRowGroup

        tbg.Rows.Add(CreateA4Header3ColumnRow("Poreska stopa", "Operacija", "Iznos"))
        ' ptf is reused by all three tables, so the grey striping continues from one table to the
        ' next rather than restarting.
        Dim ptf As Boolean = False
        For Each tax In data.invoiceTaxes
            Dim ltr As New TableRow
            ptf = Not ptf
            If ptf Then
                ltr.Background = Brushes.LightGray
            End If
            table1.BorderThickness = New Thickness(0, 0, 0, 1)
            table1.BorderBrush = Brushes.Black
            ' Sales print "(+)" with the amount as stored. Any other transaction type prints "(-)"
            ' with the amount negated and is subtracted from invoiceTotal.
            If tax.transactionType = 0 Then
                ltr.Cells.Add(New TableCell(New Paragraph(New Run(tax.label))) With {
                    .BorderThickness = New Thickness(0, 0, 0, 0),
                      .BorderBrush = Brushes.Black,
                    .Padding = New Thickness(5)
                    })

                ltr.Cells.Add(New TableCell(New Paragraph(New Run("(+)"))) With {
                    .BorderThickness = New Thickness(0, 0, 0, 0),
                      .BorderBrush = Brushes.Black,
                    .Padding = New Thickness(5)
                    })

                ltr.Cells.Add(New TableCell(New Paragraph(New Run(CDbl(tax.totalAmount).ToString("N2")))) With {
                    .BorderThickness = New Thickness(0, 0, 0, 0),
                      .BorderBrush = Brushes.Black,
                    .Padding = New Thickness(5),
                    .TextAlignment = TextAlignment.Right
                    })
                ' invoiceTotal sums tax rows only and is shown solely in this table's total row.
                invoiceTotal += tax.totalAmount
            Else
                ltr.Cells.Add(New TableCell(New Paragraph(New Run(tax.label))) With {
            .BorderThickness = New Thickness(0, 0, 0, 0),
              .BorderBrush = Brushes.Black,
            .Padding = New Thickness(5)
            })

                ltr.Cells.Add(New TableCell(New Paragraph(New Run("(-)"))) With {
            .BorderThickness = New Thickness(0, 0, 0, 0),
              .BorderBrush = Brushes.Black,
            .Padding = New Thickness(5)
            })

                ltr.Cells.Add(New TableCell(New Paragraph(New Run(CDbl(-tax.totalAmount).ToString("N2")))) With {
            .BorderThickness = New Thickness(0, 0, 0, 0),
              .BorderBrush = Brushes.Black,
            .Padding = New Thickness(5),
            .TextAlignment = TextAlignment.Right
            })
                invoiceTotal -= tax.totalAmount
            End If

            tbg.Rows.Add(ltr)
        Next

        tbg.Rows.Add(CreateA4Header3ColumnRow("", "Total:", invoiceTotal.ToString("N2")))
        ns.Blocks.Add(table1)


        ns.Blocks.Add(New Paragraph(New Run("Način plaćanja")) With {
    .FontSize = 15
})


        Dim table2 As Table = New Table()

        table2.BorderThickness = New Thickness(0, 0, 0, 1)
        table2.BorderBrush = Brushes.Black
        table2.Columns.Add(New TableColumn() With {.Width = New GridLength(0.5, GridUnitType.Star)})
        table2.Columns.Add(New TableColumn() With {.Width = New GridLength(0.5, GridUnitType.Star)})
        table2.Columns.Add(New TableColumn() With {.Width = New GridLength(0.5, GridUnitType.Star)})

        Dim tbg2 As New TableRowGroup

        tbg2.Rows.Add(CreateA4Header3ColumnRow("Način plaćanja", "Operacija", "Iznos"))

        Dim paymentTotal As Double = 0
        ' Payments follow the same sign rule and feed paymentTotal. The label comes from
        ' GetPaymentTypeLabel.
        For Each pym In data.invoicePayments
            Dim ltr As New TableRow
            ptf = Not ptf
            If ptf Then
                ltr.Background = Brushes.LightGray
            End If
            If pym.transactionType = 0 Then

                ltr.Cells.Add(New TableCell(New Paragraph(New Run(GetPaymentTypeLabel(pym.name)))) With {
                    .BorderThickness = New Thickness(0, 0, 0, 0),
                      .BorderBrush = Brushes.Black,
                    .Padding = New Thickness(5)
                    })

                ltr.Cells.Add(New TableCell(New Paragraph(New Run("(+)"))) With {
                    .BorderThickness = New Thickness(0),
                      .BorderBrush = Brushes.Black,
                    .Padding = New Thickness(5)
                    })

                ltr.Cells.Add(New TableCell(New Paragraph(New Run(CDbl(pym.totalAmount).ToString("N2")))) With {
                    .BorderThickness = New Thickness(0),
                      .BorderBrush = Brushes.Black,
                    .Padding = New Thickness(5),
                    .TextAlignment = TextAlignment.Right
                    })

                paymentTotal += pym.totalAmount
            Else
                ltr.Cells.Add(New TableCell(New Paragraph(New Run(GetPaymentTypeLabel(pym.name)))) With {
                       .BorderThickness = New Thickness(0),
                    .BorderBrush = Brushes.Black,
                    .Padding = New Thickness(5)
                    })

                ltr.Cells.Add(New TableCell(New Paragraph(New Run("(-)"))) With {
                     .BorderThickness = New Thickness(0),
                    .BorderBrush = Brushes.Black,
                    .Padding = New Thickness(5)
                    })

                ltr.Cells.Add(New TableCell(New Paragraph(New Run(CDbl(-pym.totalAmount).ToString("N2")))) With {
                     .BorderThickness = New Thickness(0),
                    .BorderBrush = Brushes.Black,
                    .Padding = New Thickness(5),
                    .TextAlignment = TextAlignment.Right
                    })
                paymentTotal -= pym.totalAmount
            End If

            tbg2.Rows.Add(ltr)
        Next
        ' The difference row shows invoicesTotal minus paymentTotal. Payments of 100 against
        ' invoices of 120 show 20.00.
        tbg2.Rows.Add(CreateA4Header3ColumnRow("Razlika", "(-)", (-(paymentTotal - invoicesTotal)).ToString("N2")))
        ' This simplifies to invoicesTotal, so with the figures above the total row shows 120.00.
        tbg2.Rows.Add(CreateA4Header3ColumnRow("", "Total:", ((paymentTotal) - (paymentTotal - invoicesTotal)).ToString("N2")))
        ns.Blocks.Add(table2)


        ns.Blocks.Add(New Paragraph(New Run("Vrsta transakcije")) With {
    .FontSize = 15
})


        Dim table3 As Table = New Table()

        table3.BorderThickness = New Thickness(0, 0, 0, 1)
        table3.BorderBrush = Brushes.Black
        table3.Columns.Add(New TableColumn() With {.Width = New GridLength(0.5, GridUnitType.Star)})
        table3.Columns.Add(New TableColumn() With {.Width = New GridLength(0.5, GridUnitType.Star)})
        table3.Columns.Add(New TableColumn() With {.Width = New GridLength(0.5, GridUnitType.Star)})

        Dim tbg3 As New TableRowGroup

        tbg3.Rows.Add(CreateA4Header3ColumnRow("Transakcija", "Operacija", "Iznos"))

        Dim transactionTypeTotal As Double = 0
        ' Rows are labelled as advance or regular by invoiceType 4. Unlike invoicesTotal, this
        ' total counts every invoice type.
        For Each pym In data.invoiceTotals
            Dim ltr As New TableRow
            ptf = Not ptf
            If ptf Then
                ltr.Background = Brushes.LightGray
            End If
            If pym.transactionType = 0 Then

                If pym.invoiceType = 4 Then
                    ltr.Cells.Add(New TableCell(New Paragraph(New Run("Avans Prodaja"))) With {
                        .BorderThickness = New Thickness(0, 0, 0, 0),
                          .BorderBrush = Brushes.Black,
                        .Padding = New Thickness(5)
                        })
                Else
                    ltr.Cells.Add(New TableCell(New Paragraph(New Run("Prodaja"))) With {
                      .BorderThickness = New Thickness(0, 0, 0, 0),
                        .BorderBrush = Brushes.Black,
                      .Padding = New Thickness(5)
                      })
                End If

                ltr.Cells.Add(New TableCell(New Paragraph(New Run("(+)"))) With {
                    .BorderThickness = New Thickness(0, 0, 0, 0),
                      .BorderBrush = Brushes.Black,
                    .Padding = New Thickness(5)
                    })

                ltr.Cells.Add(New TableCell(New Paragraph(New Run(CDbl(pym.totalAmount).ToString("N2")))) With {
                    .BorderThickness = New Thickness(0, 0, 0, 0),
                      .BorderBrush = Brushes.Black,
                    .Padding = New Thickness(5),
                    .TextAlignment = TextAlignment.Right
                    })

                transactionTypeTotal += pym.totalAmount
            Else
                If pym.invoiceType = 4 Then
                    ltr.Cells.Add(New TableCell(New Paragraph(New Run("Avans Refundacija"))) With {
                        .BorderThickness = New Thickness(0, 0, 0, 0),
                          .BorderBrush = Brushes.Black,
                        .Padding = New Thickness(5)
                        })
                Else
                    ltr.Cells.Add(New TableCell(New Paragraph(New Run("Refundacija"))) With {
                         .BorderThickness = New Thickness(0, 0, 0, 0),
                           .BorderBrush = Brushes.Black,
                         .Padding = New Thickness(5)
                         })
                End If


                ltr.Cells.Add(New TableCell(New Paragraph(New Run("(-)"))) With {
                     .BorderThickness = New Thickness(0, 0, 0, 0),
                    .BorderBrush = Brushes.Black,
                    .Padding = New Thickness(5)
                    })

                ltr.Cells.Add(New TableCell(New Paragraph(New Run(CDbl(-pym.totalAmount).ToString("N2")))) With {
                     .BorderThickness = New Thickness(0, 0, 0, 0),
                    .BorderBrush = Brushes.Black,
                    .Padding = New Thickness(5),
                    .TextAlignment = TextAlignment.Right
                    })
                transactionTypeTotal -= pym.totalAmount
            End If

            tbg3.Rows.Add(ltr)
        Next

        tbg3.Rows.Add(CreateA4Header3ColumnRow("", "Total:", transactionTypeTotal.ToString("N2")))

        ns.Blocks.Add(table3)

        ' Row groups are attached after the tables were added to the section. That still works
        ' because the section holds the same table objects.
        table1.RowGroups.Add(tbg)
        table2.RowGroups.Add(tbg2)
        table3.RowGroups.Add(tbg3)


        fl.Blocks.Add(ns)

        Return fl


    End Function
    ''' <summary>
    ''' Builds a bold three-cell row with the last cell right-aligned. The tables use it for
    ''' headers, totals and the difference row.
    ''' </summary>
    Public Function CreateA4Header3ColumnRow(col1 As String, col2 As String, col3 As String)
        Dim ltr As New TableRow
        ltr.Cells.Add(New TableCell(New Paragraph(New Run(col1))) With {
            .Padding = New Thickness(5),
            .FontWeight = FontWeights.Bold
            })


        ltr.Cells.Add(New TableCell(New Paragraph(New Run(col2))) With {
                .Padding = New Thickness(5),
            .FontWeight = FontWeights.Bold
            })

        ltr.Cells.Add(New TableCell(New Paragraph(New Run(col3))) With {
            .TextAlignment = TextAlignment.Right,
            .Padding = New Thickness(5),
            .FontWeight = FontWeights.Bold
            })
        Return ltr

    End Function
    ''' <summary>
    ''' Builds the narrow receipt version of the report: a logo and one monospaced paragraph listing
    ''' taxes, payments and transaction types. Each list has signed lines, a rule and a total, all
    ''' padded to cv columns. It requires a session context whose current report has print settings.
    ''' </summary>
    Public Function GenerateFlowContent(e As Dynamic.ExpandoObject,
                                ByVal PageWidth As Double,
                                ByVal FontName As String,
                                DateFrom As DateTime,
                                dateTo As DateTime,
                                uid As String) As FlowDocument

        Dim data As Object = e

        Dim articleTotal As Double = 0.0

        Dim pp As PrintingContext = PrintingSessionManager.GetSessionContext

        Dim fl As New Documents.FlowDocument
        fl.FontFamily = New System.Windows.Media.FontFamily(FontName)

        fl.Foreground = Media.Brushes.Black

        ' The report's left margin is taken off the page width and used again as page and section
        ' padding.
        Dim mx As Double = pp.CurrentReport.PrintSettings.Margin.Left
        fl.PageWidth = GetPixelsFromMillimeters(PageWidth - mx)

        fl.PagePadding = New Windows.Thickness(mx, 0, 0, 0)

        ' The column count is based on the full PageWidth, not on the width left after the margin.
        Dim cv As Integer = GetColumnsFromMillimeters(GetMillimetersFromPixels(GetPixelsFromMillimeters(PageWidth)), 10)

        Dim ns As New Documents.Section
        ns.Background = Media.Brushes.White
        ns.Padding = New Windows.Thickness(mx, 15, 0, 0)
        SetFontSettings(ns, FontName, cv)


        Dim contentHeaderP As Paragraph = New Paragraph()
        contentHeaderP.Inlines.Add(New LineBreak())


        Dim ct As BlockUIContainer = New BlockUIContainer()
        ct.Margin = New Windows.Thickness(10)

        ' Without a local logo.jpg, a remote image at a fixed 51 x 29 size is used.
        If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\src\printing\logo.jpg") Then
            ct.Child = New Controls.Image() With {.Source = New BitmapImage(New Uri(AppDomain.CurrentDomain.BaseDirectory & "\src\printing\logo.jpg")), .HorizontalAlignment = HorizontalAlignment.Right, .Width = 121}

        Else
            ct.Child = New Controls.Image() With {.Source = New BitmapImage(New Uri("https://assets.vendor.example/updater/content/images/logo.png")), .HorizontalAlignment = HorizontalAlignment.Right, .Width = 51, .Height = 29}

        End If
        contentHeaderP.Inlines.Add(New Run(pp.CurrentReport.Title) With {
            .FontSize = 21
        })
        contentHeaderP.Inlines.Add(New LineBreak())
        contentHeaderP.Inlines.Add(New Run(FormatLine("", cv, "="c)))
        contentHeaderP.Inlines.Add(New LineBreak())
        ' The date range "dd.MM.yyyy-dd.MM.yyyy." is 10 + 1 + 11 = 22 characters, so padding the
        ' label to cv - 22 ends the dates exactly at column cv.
        AddInlineWithLineBreak(contentHeaderP, FormatLine("Datum: ", cv - 22, " "c) & DateFrom.ToString("dd.MM.yyyy") & "-" & dateTo.ToString("dd.MM.yyyy."))
        ' Padding to cv minus the identifier's length right-aligns the identifier at column cv.
        AddInlineWithLineBreak(contentHeaderP, FormatLine("BE: ", cv - WelroVo.Core.AppConfiguration.GetInstance.UID.Length, " "c) & WelroVo.Core.AppConfiguration.GetInstance.UID)
        AddInlineWithLineBreak(contentHeaderP, FormatLine("", cv, "-"c))

        AddInlineWithBoldTextAndLineBreak(contentHeaderP, "Porez")
        AddInlineWithLineBreak(contentHeaderP, FormatLine("", cv, "="c))
        ns.Blocks.Add(ct)
        ns.Blocks.Add(contentHeaderP)
        ' The section is added before the lines below are written. They still appear in the
        ' document because contentHeaderP is the same object already inside it.
        fl.Blocks.Add(ns)
        ' Each tax line holds the label and sign in cv - 12, then the signed amount in 12. Refund
        ' taxes are shown negated and subtracted.
        For Each pym In data.invoiceTaxes
            If pym.transactionType = 0 Then
                AddInlineWithLineBreak(contentHeaderP, FormatLine(pym.label & " (+)", cv - 12, " "c) + FormatLineReverse(CDbl(pym.totalAmount).ToString("N2"), 12, " "c))
                articleTotal += pym.totalAmount
            Else
                AddInlineWithLineBreak(contentHeaderP, FormatLine(pym.label & " (-)", cv - 12, " "c) + FormatLineReverse(CDbl(-pym.totalAmount).ToString("N2"), 12, " "c))
                articleTotal -= pym.totalAmount
            End If

        Next


        AddInlineWithLineBreak(contentHeaderP, FormatLine("", cv, "="c))

        AddInlineWithLineBreak(contentHeaderP, FormatLine("Total:", cv - 12, " "c) + FormatLineReverse(articleTotal.ToString("N2"), 12, " "c))
        AddInlineWithLineBreak(contentHeaderP, FormatLine("", cv, "-"c))
        AddInlineWithBoldTextAndLineBreak(contentHeaderP, "Način plaćanja:")
        AddInlineWithLineBreak(contentHeaderP, FormatLine("", cv, "="c))


        Dim invoiceTotal As Double = 0

        ' invoiceTotal is the signed sum of invoiceType 0 and 4 totals, computed the same way as
        ' in GenerateFlowContentA4.
        invoiceTotal = Linq.Enumerable.Sum(CType(data.invoiceTotals, List(Of Object)),
    Function(x As Object) As Double
        If x.transactionType = 0 Then

            If x.invoiceType = 4 Or x.invoiceType = 0 Then
                Return x.totalAmount
            End If
        Else
            If x.invoiceType = 4 Or x.invoiceType = 0 Then
                Return -CDbl(x.totalAmount)
            End If
        End If
        Return 0
    End Function)

        Dim paymentsTotal As Double = 0
        For Each pym In data.invoicePayments
            ' transactionType is compared with the string "0" through late binding.
            If pym.transactionType = "0" Then
                Dim t1 = FormatLine(GetPaymentTypeLabel(pym.name) & " (+)", cv - 12, " "c) + FormatLineReverse(CDbl(pym.totalAmount).ToString("N2"), 12, " "c)
                ' When the label is too long, the line is split into label and amount inside one
                ' Run. At 32 columns "Drugo bezg. plaćanje (+)" is 24 characters; PadRight leaves
                ' it at 24, so 24 + 12 = 36 exceeds 32 and the line is split.
                If t1.Length > cv Then
                    t1 = FormatLine(GetPaymentTypeLabel(pym.name) & " (+)", cv, " "c) & vbCrLf & FormatLineReverse(CDbl(pym.totalAmount).ToString("N2"), cv, " "c)
                End If
                ' Payments of any invoice type other than 0 or 4 are neither printed nor added to
                ' paymentsTotal.
                If pym.invoiceType <> 0 And pym.invoiceType <> 4 Then
                    Debug.WriteLine(1)
                Else
                    AddInlineWithLineBreak(contentHeaderP, t1)

                    paymentsTotal += pym.totalAmount
                End If


            Else
                Dim t1 = FormatLine(GetPaymentTypeLabel(pym.name) & " refundacija (-)", cv - 12, " "c) + FormatLineReverse(CDbl(-pym.totalAmount).ToString("N2"), 12, " "c)
                If t1.Length > cv Then
                    ' In the refund split the label is still padded to cv - 12, not to cv.
                    t1 = FormatLine(GetPaymentTypeLabel(pym.name) & " refundacija (-)", cv - 12, " "c) & vbCrLf & FormatLineReverse(CDbl(-pym.totalAmount).ToString("N2"), cv, " "c)
                End If

                If pym.invoiceType <> 0 And pym.invoiceType <> 4 Then
                    Debug.WriteLine(1)
                Else
                    AddInlineWithLineBreak(contentHeaderP, t1)
                    paymentsTotal -= pym.totalAmount
                End If

            End If

        Next
        ' The difference line shows invoiceTotal minus paymentsTotal. The total line below
        ' simplifies to invoiceTotal.
        AddInlineWithLineBreak(contentHeaderP, FormatLine("Razlika", cv - 12, " "c) + FormatLineReverse((-(paymentsTotal - invoiceTotal)).ToString("N2"), 12, " "c))
        AddInlineWithLineBreak(contentHeaderP, FormatLine("", cv, "="c))
        AddInlineWithLineBreak(contentHeaderP, FormatLine("Total:", cv - 12, " "c) + FormatLineReverse(((paymentsTotal) - (paymentsTotal - invoiceTotal)).ToString("N2"), 12, " "c))


        AddInlineWithLineBreak(contentHeaderP, FormatLine("", cv, "-"c))
        AddInlineWithBoldTextAndLineBreak(contentHeaderP, "Tip transakcije:")
        AddInlineWithLineBreak(contentHeaderP, FormatLine("", cv, "="c))
        Dim txnTotal As Double = 0
        ' Every invoice type is printed and counted here. Amounts are printed as stored, while
        ' refunds are subtracted from txnTotal.
        For Each pym In data.invoiceTotals

            If pym.invoiceType = 4 Then

                AddInlineWithLineBreak(contentHeaderP, FormatLine(If(pym.transactionType = 0, "Avans Prodaja", "Avans Refundacija"), cv - 12, " "c) + FormatLineReverse(CDbl(pym.totalAmount).ToString("N2"), 12, " "c))


            Else
                ' A type other than 0 or 4 only writes to debug output and is still printed with a
                ' regular label.
                If pym.invoiceType <> 0 Then
                    Debug.WriteLine("Error")
                End If
                AddInlineWithLineBreak(contentHeaderP, FormatLine(If(pym.transactionType = 0, "Prodaja", "Refundacija"), cv - 12, " "c) + FormatLineReverse(CDbl(pym.totalAmount).ToString("N2"), 12, " "c))

            End If
            If pym.transactionType = 0 Then
                txnTotal += pym.totalAmount
            Else
                txnTotal -= pym.totalAmount
            End If


        Next
        AddInlineWithLineBreak(contentHeaderP, FormatLine("", cv, "="c))
        AddInlineWithLineBreak(contentHeaderP, FormatLine("Total:", cv - 12, " "c) + FormatLineReverse(txnTotal.ToString("N2"), 12, " "c))
        Return fl

    End Function
    ''' <summary>
    ''' Appends the text as a Run followed by a LineBreak, so each call produces exactly one line of
    ''' output. Text containing vbCrLf spans several lines.
    ''' </summary>
    Public Sub AddInlineWithLineBreak(parent As System.Windows.Documents.Paragraph, content As String)
        parent.Inlines.Add(New Run(content))
        parent.Inlines.Add(New LineBreak())
    End Sub
    ''' <summary>
    ''' This is the bold variant, used for section headings in the receipt and article layouts.
    ''' </summary>
    Public Sub AddInlineWithBoldTextAndLineBreak(parent As System.Windows.Documents.Paragraph, content As String)
        parent.Inlines.Add(New Run(content) With {
            .FontWeight = FontWeights.Bold
        })
        parent.Inlines.Add(New LineBreak())
    End Sub

End Module
