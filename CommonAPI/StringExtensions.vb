Imports System
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Text.RegularExpressions

Public Module StringExtensions

    ''' <summary>
    ''' The pattern is used as an unescaped regex. A Nothing string gives False and a Nothing
    ''' pattern gives True. An exact, case-sensitive match returns before any regex runs.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function [Like](ByVal str As String, ByVal pattern As String) As Boolean
        If str Is Nothing Then Return False
        If pattern Is Nothing Then Return True

        If str = pattern Then
            Return True
        End If

        Dim madeIt As Boolean = New Regex("^" + pattern + "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline).IsMatch(str)

        Dim isExt As Boolean = False
        Dim ext = IO.Path.GetExtension(pattern)
        If ext <> "" Then
            If pattern.EndsWith("*") = False And pattern.StartsWith("*.") = True Then
                isExt = True
            End If
        End If
        ' Patterns such as *.txt skip this retry. For others, each * becomes .*, and the match may
        ' fall anywhere in str. For example, a*c becomes a.*c.
        If madeIt = False And pattern.Contains("*") = True And isExt = False Then

            madeIt = New Regex(pattern.Replace("*", ".*"), RegexOptions.IgnoreCase Or RegexOptions.Singleline).IsMatch(str)
        End If

        Return madeIt
    End Function

End Module
