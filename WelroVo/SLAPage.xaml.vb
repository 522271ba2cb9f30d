Imports WelroVo.Core
Imports WelroVo.Core.log
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports Newtonsoft.Json
Imports System.Text
Imports System.IO
Imports System.AppDomain

''' <summary>
''' Shows a contract built from a template file and filled with company details read from a smart
''' card. It also lets the user sign the contract, rebuild it and send it. The constructor and the
''' confirm handler run the same fill-and-parse steps. Confirm also puts the signer fields into the
''' second signature and sets ContractHelper's shared signature list and font sizes. Printing
''' serializes whatever document is currently shown, so confirm must run first if the signed text is
''' to be sent.
''' </summary>
Public Class SLAPage
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Frame used by the back button; it must be assigned before that click, or GoBack is called on
    ''' Nothing.
    ''' </summary>
    Public Property Host As Frame


    Public Sub New()

        Me.InitializeComponent()

        Dim sm = New WelroVo.Core.SmartCardManager(False)


        ' GetInfo is called before any cardInfo field is read for the placeholders below.
        Dim res = sm.GetInfo(True)

        ' Empties the shared signature list so this preview parse carries no signatures from an
        ' earlier confirm.
        ContractHelper.signatures.Clear()

        Dim contractDataStr As String = System.IO.File.ReadAllText("P:\LPFR\Contract\ContractB.txt")

        contractDataStr = contractDataStr.Replace("{companyId}", sm.cardInfo.Name)
        contractDataStr = contractDataStr.Replace("{companyTin}", sm.cardInfo.Tin)
        contractDataStr = contractDataStr.Replace("{companyRegNum}", sm.cardInfo.UID)
        ' Quotes are stripped and the result trimmed, so an address stored as "Main St 1 " in
        ' quotes becomes Main St 1.
        contractDataStr = contractDataStr.Replace("{companyAddress}", sm.cardInfo.Address.Replace("""", "").Trim)

        contractDataStr = contractDataStr.Replace("{signatureA}", "Marko Novak, Direktor").Trim
        ' Leaves a blank line for the second party until the user confirms their name.
        contractDataStr = contractDataStr.Replace("{signatureB}", "________________").Trim
        Try

            Dim contractText As FlowDocument = ContractHelper.parse(contractDataStr, sm.cardInfo)

            AgreementText.HorizontalContentAlignment = HorizontalAlignment.Stretch
            AgreementText.VerticalContentAlignment = VerticalAlignment.Top

            ' Top padding scales with page width: an 800-unit page gets 80 on top, while the sides
            ' and bottom stay at 20.
            contractText.PagePadding = New Thickness(20, contractText.PageWidth * 0.1, 20, 20)
            AgreementText.Document = contractText

        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs) Handles btnBack.Click

        Host.GoBack()

    End Sub

    Private Sub btnConfirm_Click(sender As Object, e As RoutedEventArgs) Handles btnConfirm.Click

        Dim sm = New WelroVo.Core.SmartCardManager(False)


        Dim res = sm.GetInfo(True)


        ' Joins name and function with a comma, so Ana and CEO give "Ana, CEO", and an empty
        ' function leaves just the name.
        ContractHelper.signatures = {signerName.Text & If(signerFunction.Text = "", "", ", " & signerFunction.Text)}.ToList()
        ' These shared sizes are not reset in this class, so they stay in effect for later parses,
        ' including the constructor's.
        ContractHelper.FontSize = 10
        ContractHelper.defaultFontSize = 10
        Dim contractDataStr As String = System.IO.File.ReadAllText("P:\LPFR\Contract\ContractB.txt")

        contractDataStr = contractDataStr.Replace("{companyId}", sm.cardInfo.Name)
        contractDataStr = contractDataStr.Replace("{companyTin}", sm.cardInfo.Tin)
        contractDataStr = contractDataStr.Replace("{companyRegNum}", sm.cardInfo.UID)
        contractDataStr = contractDataStr.Replace("{companyAddress}", sm.cardInfo.Address.Replace("""", "").Trim)

        contractDataStr = contractDataStr.Replace("{signatureA}", "Marko Novak, Direktor").Trim
        Dim signB = signerName.Text
        If signerFunction.Text.Trim <> "" Then signB &= ", " & signerFunction.Text.Trim
        contractDataStr = contractDataStr.Replace("{signatureB}", signB).Trim
        Try

            Dim contractText As FlowDocument = ContractHelper.parse(contractDataStr, sm.cardInfo)

            AgreementText.HorizontalContentAlignment = HorizontalAlignment.Stretch
            AgreementText.VerticalContentAlignment = VerticalAlignment.Top

            contractText.PagePadding = New Thickness(20, contractText.PageWidth * 0.1, 20, 20)
            AgreementText.Document = contractText

        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPrint.Click

        ' Replaces the global card manager so the UID posted below comes from a fresh card read.
        CommonAPIGlobals.SmartCardManager = New WelroVo.Core.SmartCardManager(False)
        Dim res = CommonAPIGlobals.SmartCardManager.GetInfo(True)

        Dim httpClient = New HttpClient
        ' Saves the shown document as XAML, then Base64-encodes its UTF-8 bytes so it can travel
        ' as a JSON string.
        Dim contractText = System.Windows.Markup.XamlWriter.Save(AgreementText.Document)
        contractText = Convert.ToBase64String(Encoding.UTF8.GetBytes(contractText))

        ' The expando is typed as Object for late binding, so the assignments below become the
        ' JSON properties uid, email, blob and clientId.
        Dim machineInfo As Object = New Dynamic.ExpandoObject

        machineInfo.uid = CommonAPIGlobals.SmartCardManager.cardInfo.UID
        machineInfo.email = ""
        machineInfo.blob = contractText
        machineInfo.clientId = 1

        Try
            ' Result blocks the UI thread until the service answers.
            Dim cres = httpClient.PostAsync("http://cloud.example/api/contracts/post", New StringContent(JsonConvert.SerializeObject(machineInfo), Encoding.UTF8, "application/json")).Result
            Dim vres = cres.Content.ReadAsStringAsync.Result
            ' An empty body or a literal null means there is nothing to save.
            If vres <> "" And vres <> "null" Then

                ' The reply is a JSON string holding Base64 PDF bytes, so surrounding quotes and
                ' NUL characters are trimmed before decoding.
                vres = vres.Trim({""""c, Chr(0)})
                ' The same tick value is reused in every path below, so the existence check and
                ' the launch both target the file just written.
                Dim tm As String = Now.Ticks
                File.WriteAllBytes(System.AppDomain.CurrentDomain.BaseDirectory & "\contract_" & tm & ".pdf", System.Convert.FromBase64String(vres))

                If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "\contract_" & tm & ".pdf") Then
                    Try
                        ' Passing a file path opens the PDF through its file association.
                        System.Diagnostics.Process.Start(System.AppDomain.CurrentDomain.BaseDirectory & "\contract_" & tm & ".pdf")
                    Catch ex As Exception

                    End Try
                End If

            End If

        Catch ex As Exception

        End Try
    End Sub
End Class
