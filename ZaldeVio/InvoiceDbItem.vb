''' <summary>
''' One row of the SDC's invoice database as /api/v3/db lists it: the invoice's audit package is
''' filename, and status 4 marks it as delivered.
''' </summary>
Public Class InvoiceDbItem
    Public Property id As Integer
    Public Property filename As String
    Public Property uid As String
    Public Property status As Integer
    Public Property ordinalNumber As Integer
    Public Property dateAndTime As DateTime
End Class
