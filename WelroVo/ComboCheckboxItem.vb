''' <summary>
''' Plain data holder pairing a checked flag with header text and an optional integer value.
''' </summary>
Public Class ComboCheckboxItem
    Public Sub New()

    End Sub

    Public Property IsChecked As Boolean
    Public Property Header As String
    Public Property Value As Integer?
End Class
