' Binds a report's ReportTypes value to Boolean controls, where the binding parameter 1 means
' Periodic and 2 means Daily. Convert is True only when the value matches that parameter.
Imports System.Globalization
Imports System.Windows.Data

Public Class ReportTypeToBoolConverter
	Implements IValueConverter
	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		If value Is Nothing Then
			Return False
		End If

		If value.GetType = GetType(ReportsConfiguration.Report.ReportTypes) Then
			' The parameter may arrive as a string such as "1", and the late-bound comparison
			' converts it to a number.
			If CInt(value) = ReportsConfiguration.Report.ReportTypes.Periodic And parameter = 1 Then
				Return True
			End If
			If CInt(value) = ReportsConfiguration.Report.ReportTypes.Daily And parameter = 2 Then
				Return True
			End If

			Return False
		End If

		Return False
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		If value Is Nothing Then
			Return False
		End If

		' Only a True value maps back to a report type; False or an unknown parameter gives back
		' False instead of a ReportTypes value.
		If value = True And parameter = 2 Then
			Return ReportsConfiguration.Report.ReportTypes.Daily
		End If

		If value = True And parameter = 1 Then
			Return ReportsConfiguration.Report.ReportTypes.Periodic
		End If

		Return False
	End Function
End Class
