' Maps tax labels to group names, and payment or transaction names to positions. AddLabel fills a
' shared dictionary from group to labels. The tax lookups scan it in enumeration order and give ""
' or -1 when nothing matches. The enum helpers count positions in the order Enum.GetValues yields.
Namespace TaxCore
Class Resolver
	Private Shared taxGroups As New Dictionary(Of String, List(Of String))

	Shared Function ResolveTax(label As String) As String

		For Each kvp In taxGroups
			If taxGroups(kvp.Key).Contains(label) Then
				Return kvp.Key
			End If
		Next
		Return ""
	End Function

	Shared Function ResolveTaxToIndex(label As String) As Integer
		Dim index = 0
		For Each kvp In taxGroups
			If taxGroups(kvp.Key).Contains(label) Then
				Return index
			End If
			index += 1
		Next
		Return -1
	End Function

	Shared Function ResolvePaymentToIndex(paymentName As String) As Integer
		Dim index = 0
		For Each kvp As Object In System.Enum.GetValues(GetType(PaymentType))
			If [Enum].GetName(GetType(PaymentType), kvp) = paymentName Then
				Return index
			End If
			index += 1
		Next
		Return -1
	End Function

	Shared Function ResolveTransactionToIndex(transactionType As String) As Integer
		Dim index = 0
		For Each kvp As Object In System.Enum.GetValues(GetType(TransactionType))
			If [Enum].GetName(GetType(TransactionType), kvp) = transactionType Then
				Return index
			End If
			index += 1
		Next
		Return -1
	End Function

	Shared Sub AddLabel(taxGroup As String, label As String)
		If Not taxGroups.ContainsKey(taxGroup) Then
			taxGroups.Add(taxGroup, New List(Of String))
		End If

		' A label is stored once per group but may sit in several groups, in which case lookups
		' return the first group found.
		If Not taxGroups(taxGroup).Contains(label) Then
			taxGroups(taxGroup).Add(label)
		End If
	End Sub
End Class
End Namespace
