' Keeps report definitions and their print settings in one shared object that is read from and
' written to a JSON file under the application folder. GetInstance loads the file on first call
' and falls back to an empty configuration. Save writes that same instance back. Reports are found
' by name without regard to case, and each one carries a dictionary of free-form options read and
' written through generic helpers.
Imports System.Windows
Imports Newtonsoft.Json

Public Class ReportsConfiguration
	Private Shared Property Instance As ReportsConfiguration
	Public Property SelectedReport As Integer = -1
	Public Property Reports As New List(Of Report)

	Public Function CreateReport(name As String) As Report
		' An existing report with the same name in any letter case is returned instead, so no
		' duplicate name is added.
		Dim report As Report = GetReport(name)
		If report IsNot Nothing Then
			Return report
		Else
			report = New Report With {
				.Name = name
			}
		End If
		Reports.Add(report)
		Return report
	End Function
	Public Function GetReport(name As String) As Report
		' Both sides are lowercased, so "Daily" and "DAILY" match; the first match in list order
		' wins.
		Return Reports.FirstOrDefault(Function(r) r.Name.ToLower = name.ToLower)
	End Function
	Public Shared Function GetInstance() As ReportsConfiguration
		If Instance Is Nothing Then
			If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\src\printing\reportsConfiguration.json") Then
				Try
					' Any exception here is swallowed; if nothing was deserialized, the check
					' below supplies an empty configuration.
					Instance = JsonConvert.DeserializeObject(Of ReportsConfiguration)(IO.File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory & "\src\printing\reportsConfiguration.json"))

					For Each report In Instance.Reports
						' Reports saved without a name get a placeholder, so name lookups have a
						' value to compare.
						If String.IsNullOrEmpty(report.Name) Then
							report.Name = "New report"
						End If
					Next
				Catch ex As Exception

				End Try
			End If
		End If

		If Instance Is Nothing Then
			Instance = New ReportsConfiguration()
		End If

		Return Instance
	End Function

	Public Shared Function Save() As Boolean
		Try
			' WriteAllText does not create folders, so the directory comes first; a failed write
			' gives False.
			If Not IO.Directory.Exists(AppDomain.CurrentDomain.BaseDirectory & "\src\printing\") Then
				IO.Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\src\printing\")
			End If

			' GetInstance loads or creates the configuration first, so a save before any load
			' still writes a valid file.
			IO.File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & "\src\printing\reportsConfiguration.json", JsonConvert.SerializeObject(GetInstance(), Formatting.Indented))
			Return True
		Catch ex As Exception

		End Try
		Return False
	End Function

	''' <summary>
	''' Sets an option on the named report, adding the key on first use and overwriting it
	''' afterwards; an unknown report name does nothing.
	''' </summary>
	Public Sub SetOptions(Of T)(report As String, prop As String, Optional value As T = Nothing)
		Dim r = GetReport(report)
		If r IsNot Nothing Then
			If r.Options.ContainsKey(prop) = False Then
				Try
					r.Options.Add(prop, value)
				Catch ex As Exception

				End Try
			Else
				Try
					r.Options.Item(prop) = value
				Catch ex As Exception

				End Try
			End If
		End If
	End Sub

	Public Function GetOptions(Of T)(report As String, prop As String, Optional [default] As T = Nothing) As T
		Dim r = GetReport(report)

		If r IsNot Nothing Then
			If r.Options.ContainsKey(prop) Then
				Try
					' The stored Object is converted to T at run time; if that conversion throws,
					' the error is dropped and the default is returned.
					Return r.Options.Item(prop)
				Catch ex As Exception

				End Try
			End If

			Return [default]
		Else
			Return [default]
		End If
	End Function

	Public Class Report
		Public Enum ReportTypes
			Periodic
			Daily
		End Enum

		Public Property Name As String
		Public Property Title As String
		Public Property Filter As String
		Public Property PaymentType As Integer? = Nothing
		Public Property TransactionType As Integer? = Nothing
		Public Property TaxGroup As Integer? = Nothing
		Public Property Script As String
		Public Property DateFrom As DateTime?
		Public Property DateTo As DateTime?
		''' <summary>
		''' These defaults make the time window cover the whole day, from 00:00 to 23:59.
		''' </summary>
		Public Property StartingHour As Integer = 0
		Public Property StartingMinute As Integer = 0
		Public Property EndingHour As Integer = 23
		Public Property EndingMinute As Integer = 59
		Public Property ShowProducts As Boolean = False
		Public Property ShowInvoices As Boolean = False
		Public Property PrintSettings As New PrintSettings()
		Public Property ReportType As ReportTypes = ReportTypes.Daily
		''' <summary>
		''' Values are typed Object, so after a JSON round trip they come back as Newtonsoft types,
		''' such as Long for integers and JObject for nested data, rather than their original types.
		''' </summary>
		Public Property Options As New Dictionary(Of String, Object)

		''' <summary>
		''' Works like the outer GetOptions but on this report, with no name lookup.
		''' </summary>
		Public Function GetOptions(Of T)(prop As String, Optional [default] As T = Nothing) As T
			If Options.ContainsKey(prop) Then
				Try
					Return Options.Item(prop)
				Catch ex As Exception

				End Try
			End If

			Return [default]
		End Function

		Public Sub SetOptions(Of T)(prop As String, Optional value As T = Nothing)
			If Options.ContainsKey(prop) = False Then
				Try
					Options.Add(prop, value)
				Catch ex As Exception

				End Try
			Else
				Try
					Options.Item(prop) = value
				Catch ex As Exception

				End Try
			End If
		End Sub
	End Class

	Public Class PrintSettings
		Public Property PrinterName As String
		Public Property FontFamily As String
		Public Property Margin As Thickness
		Public Property PageWidth As Double
		Public Property PageHeight As Double?
		Public Property Logo As String
	End Class
End Class
