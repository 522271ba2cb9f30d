Imports System.Windows.Documents

''' <summary>
''' Lays out a contract's text as a WPF document: its paragraphs (parted by blank lines) with the
''' card holder's remaining placeholders filled, then one signature line per name in signatures.
''' </summary>
Public Class ContractHelper

    Public Shared Property signatures As New List(Of String)
    Public Shared Property defaultFontSize As Double = 12
    ''' <summary>The size of the contract's paragraphs.</summary>
    Public Shared Property FontSize As Double = 12

    Public Shared Function parse(text As String, info As CardInfo) As FlowDocument
        text = text.Replace("{uid}", info.UID).Replace("{location}", info.Location).Replace("{city}", info.City).Replace("{district}", info.District)
        Dim doc As New FlowDocument() With {.FontSize = defaultFontSize}
        For Each part In text.Replace(vbCrLf, vbLf).Split(New String() {vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries)
            doc.Blocks.Add(New Paragraph(New Run(part.Trim())) With {.FontSize = FontSize})
        Next
        For Each signature In signatures
            doc.Blocks.Add(New Paragraph(New Run("________________________" & vbLf & signature)) With {.FontSize = FontSize})
        Next
        Return doc
    End Function

End Class
