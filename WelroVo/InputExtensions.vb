' Extension functions turn text into a Double, a nullable Double or a WPF Thickness. They check
' the text with IsNumeric before Double.TryParse, and fall back to the caller's default when
' either test fails.
Imports System.Windows
Imports System.Runtime.CompilerServices

Public Module InputExtensions
	<Extension>
	Public Function ToDouble(str As String, Optional [default] As Double = 0) As Double
		If IsNumeric(str) Then
			Dim result As Double = 0.0
			If Double.TryParse(str, result) Then
				Return result
			End If
		End If

		Return [default]
	End Function

	<Extension>
	Public Function ToDouble(str As String, Optional [default] As Double? = Nothing) As Double?

		If IsNumeric(str) Then
			Dim result As Double = 0.0
			If Double.TryParse(str, result) Then
				Return result
			End If
		End If

		Return [default]
	End Function

	<Extension>
	Public Function ToThickness(str As String, Optional [default] As Thickness = Nothing) As Thickness

		If Not str.Contains(",") Then
			Debug.WriteLine("numeric")
			If IsNumeric(str) Then
				' A single number sets all four sides, and the string is converted to Double
				' implicitly.
				Return New Thickness(str, str, str, str)
			End If
		ElseIf str.Contains(",") Then
			Dim nums = str.Split(",")
			' The parts are joined without commas to test them all at once, so "1,2,3,4" is
			' checked as "1234"; any count other than four returns the default.
			If IsNumeric(String.Join("", nums)) And nums.Count = 4 Then
				Return New Thickness(
						nums(0),
						nums(1),
						nums(2),
						nums(3))
			End If
		End If

		Return [default]
	End Function
End Module
