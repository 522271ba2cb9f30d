''' <summary>
''' What the post-scripts send to the cloud for an invoice: its number, its SDC's UID and the
''' verification URL of its QR code.
''' </summary>
Public Class QrCodeRequest
    Public Property FiscalId As String
    Public Property UID As String
    Public Property VerificationUrl As String
End Class
