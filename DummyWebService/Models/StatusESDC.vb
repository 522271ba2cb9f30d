''' <summary>
''' The answer of api/v3/status, with the tax rates that the control panel lists as tax groups.
''' </summary>
Public Class StatusESDC
    Public Property currentTaxRates As New TaxRateGroup
End Class

Public Class TaxRateGroup
    Public Property taxCategories As New List(Of TaxCategory)
End Class

Public Class TaxCategory
    Public Property name As String
    Public Property taxRates As New List(Of TaxRate)
End Class

Public Class TaxRate
    Public Property label As String
End Class
