' Finalizes an audited invoice by looking up its verification URL on the SDC service and posting
' it, with the invoice id, to the cloud QR generation endpoint. Process runs the steps in order:
' it checks the user setting, then does the lookup, then posts. Each network step uses its own
' HttpClient, disposed after its Try. Lookup failures are logged and posting failures are
' swallowed, so neither reaches the caller.
Imports System.Linq.Expressions
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json

Public Class QrCodeShortener
Implements IServiceFinalizer(Of String)
    ''' <summary>
    ''' AuditWorker's callers discard the return value.
    ''' </summary>
    Public Function Process(invoiceId As String) As String Implements IServiceFinalizer(Of String).Process
        If Not AppConfiguration.GetInstance.UserSettings.QrCodeShortenerEnabled Then
            Return False
        End If
        Dim verificationUrl = GetQrCodeVerificationUrl(invoiceId)
        ' A failed lookup posts nothing.
        If String.IsNullOrEmpty(verificationUrl) Then Return False
        PostQrCodeVerification(invoiceId, verificationUrl)
    End Function

    Public Function GetQrCodeVerificationUrl(invoiceId As String) As String
        ' Each lookup uses its own client. Any failure is logged and leaves the URL empty.
        Dim sdcClient As New HttpClient
        ' Requests use paths relative to the SDC address from Common.
        sdcClient.BaseAddress = New Uri(Common.GetSDCUri())
        Dim verificationUrl = ""
        Try
            sdcClient.DefaultRequestHeaders.UserAgent.Add(New Headers.ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance.Version))
            Dim response As String = sdcClient.GetStringAsync("/api/v3/invoices/" & invoiceId).Result

            If response IsNot Nothing Then
                Dim parsedResponse As Object = JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(response)

                If parsedResponse IsNot Nothing Then
                    If parsedResponse IsNot Nothing Then
                        ' Read late-bound from the ExpandoObject. A reply without verificationUrl
                        ' throws, and the failure is logged below.
                        verificationUrl = parsedResponse.verificationUrl
                    End If
                End If
            End If
        Catch ex As Exception
            NetworkWorker.GetInstance.Log("QR code lookup of " & invoiceId & " failed: " & ex.Message)
        End Try

        ' Disposal sits after the Try so it also runs when the lookup failed.
        sdcClient.Dispose()
        Return verificationUrl

    End Function

    Public Sub PostQrCodeVerification(invoiceId As String, url As String)
        Dim cloudClient As New HttpClient

        Dim cloudUri As String = Common.GetCloudUri
        Dim apiRootPath As String = ""

        If cloudUri.Contains("/updater") Or cloudUri.Contains("updatehost.example") Then
            apiRootPath = "/updater"

            cloudClient.BaseAddress = New Uri("https://" & New Uri(cloudUri).Host)
        Else
            cloudClient.BaseAddress = New Uri(cloudUri)
        End If

        Try
            cloudClient.DefaultRequestHeaders.UserAgent.Add(New Headers.ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance.Version))

            Dim qrRequest = New QrCodeRequest()
            qrRequest.FiscalId = invoiceId
            Dim idParts = invoiceId.Split("-"c)

            ' The UID is set only for ids with exactly three dash parts: "AB12-XY-5" gives "AB12",
            ' while "AB12-5" leaves it unset.
            If idParts.Length = 3 Then
                qrRequest.UID = idParts(0)
            End If

            qrRequest.VerificationUrl = url

            Dim request = JsonConvert.SerializeObject(qrRequest)

            ' The response is not inspected, and any exception is swallowed below.
            Dim response = cloudClient.PostAsync(apiRootPath & "/api/qr/generate", New StringContent(request, Encoding.UTF8, "application/json")).Result

        Catch ex As Exception

        End Try

        cloudClient.Dispose()

    End Sub

    ''' <summary>
    ''' The parameterless overload does no work and returns Nothing.
    ''' </summary>
    Public Function Process() As String Implements IServiceFinalizer(Of String).Process
        Return Nothing
    End Function
End Class
