Imports System.Runtime.CompilerServices

Module SqlReaderExtensions

    <Extension>
    Public Function GetValue(c As Object, column As String) As Object
        If System.DBNull.Value.Equals(c(column)) Then
            Return 0
        End If
        Return c(column)
    End Function

    ''' <summary>
    ''' DbNull Safe retrieval for primitives types
    ''' </summary>
    <Extension>
    Public Function GetValue(Of S As Structure)(c As SqlClient.SqlDataReader, column As String) As S
        ' DBNull gives the default of S, for example 0 for Integer and False for Boolean.
        If System.DBNull.Value.Equals(c(column)) Then
            Return New S
        End If
        ' The stored value must convert to S, otherwise the cast throws.
        Return CType(c(column), S)
    End Function

    ''' <summary>
    ''' DbNull Safe retrieval for reference types
    ''' </summary>
    <Extension>
    Public Function GetNullableValue(Of S)(c As SqlClient.SqlDataReader, column As String) As S
        Dim retVal As S
        ' DBNull gives Nothing, which for Nullable(Of Integer) means no value.
        If System.DBNull.Value.Equals(c(column)) Then
            retVal = CType(Nothing, S)
        Else
            retVal = CType(c(column), S)
        End If

        Return retVal
    End Function

    <Extension>
    Public Function GetValue(Of S As Structure)(c As Object, column As String) As S
        If System.DBNull.Value.Equals(c(column)) Then
            Return New S
        End If
        Return CType(c(column), S)
    End Function

    'Used when passing Database values to the DB as Parameters. just return the Object value of the Nullable structure Being passed in.
    'as no nullable primitive values support NOTHING, only null.
    <Extension>
    Public Function NullableValue(c As Object) As Object
        ' Nothing becomes DBNull.Value, so the parameter is sent as SQL NULL. Any other value
        ' passes through unchanged.
        If c Is Nothing Then Return DBNull.Value
        Return c
    End Function
End Module
