''' <summary>
''' Command kinds numbered 0–2, 4–5 and 7–8; 3 and 6 are unused.
''' </summary>
Public Enum CommandsType
    AllTaxRates
    UpdateNTPServiceUrl
    UpdateVerificationURL
    TaxCorePublicKey = 4
    EndProofOfAudit
    TaxCoreConfiguration = 7
    SecureElementCommand
End Enum
