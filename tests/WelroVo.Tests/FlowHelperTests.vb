''' <summary>
''' The data side of the printed reports: FlowHelper's column, width and label rules as
''' GenerateFlowContent and GenerateFlowArticlesContent use them (the FlowDocument side needs WPF).
''' </summary>
Public Class FlowHelperTests

    ' GenerateFlowContent: cv = GetColumnsFromMillimeters(GetMillimetersFromPixels(GetPixelsFromMillimeters(PageWidth)), 10)
    Private Shared Function Columns(pageWidth As Double) As Integer
        Return CInt(FlowHelper.GetColumnsFromMillimeters(FlowHelper.GetMillimetersFromPixels(FlowHelper.GetPixelsFromMillimeters(pageWidth)), 10))
    End Function

    <Fact>
    Public Sub RollWidthsGiveTheirColumnCounts()
        Assert.Equal(32, Columns(55))
        Assert.Equal(33, Columns(58))
        Assert.Equal(40, Columns(80))
        Assert.Equal(302.4, FlowHelper.GetPixelsFromMillimeters(80), 1)
    End Sub

    <Fact>
    Public Sub ReportLinesFillTheColumnsExactly()
        Dim cv = Columns(80)
        Dim line = FlowHelper.FormatLine("Total:", cv - 12, " "c) + FlowHelper.FormatLineReverse(1234.5.ToString("N2"), 12, " "c)
        Assert.Equal(cv, line.Length)
        Assert.StartsWith("Total:", line)
        Assert.EndsWith(1234.5.ToString("N2"), line)
        ' PadRight never truncates: a long name pushes the amount on
        Assert.Equal(50, FlowHelper.FormatLine(New String("x"c, 50), cv - 12, " "c).Length)
    End Sub

    <Fact>
    Public Sub PaymentTypesGetTheirPrintedLabels()
        Assert.Equal("Keš", FlowHelper.GetPaymentTypeLabel("Cash"))
        Assert.Equal("Prenos na račun", FlowHelper.GetPaymentTypeLabel("WIRETRANSFER"))
        Assert.Equal("-", FlowHelper.GetPaymentTypeLabel("Barter"))
    End Sub
End Class
