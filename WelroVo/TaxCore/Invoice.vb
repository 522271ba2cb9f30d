' Enumerations for the transaction, invoice and payment kinds an invoice can carry, each ending
' with Unknown fixed at 999.
Imports System.Net.Http
Imports Newtonsoft.Json

Namespace TaxCore
''' <summary>
''' Sale is 0 and Refund is 1; Unknown's explicit 999 keeps it clear of them.
''' </summary>
Public Enum TransactionType
    Sale
    Refund
    Unknown = 999
End Enum
Public Enum InvoiceType
    Normal
    ProForma
    Copy
    Training
    Advance
    Unknown = 999
End Enum
Public Enum PaymentType
    Other
    Cash
    Card
    Check
    WireTransfer
    Voucher
    MobileMoney
    Unknown = 999
End Enum

End Namespace
