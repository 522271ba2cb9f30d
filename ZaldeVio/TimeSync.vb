Imports System

Class TimeSync
    ''' <summary>
    ''' The call returns False instead of throwing when it is refused, for example when the process
    ''' lacks the right to change the clock.
    ''' </summary>
    Private Declare Function SetLocalTime Lib "kernel32.dll" (ByRef time As SYSTEMTIME) As Boolean
    'Structure for the API function call
    Private Structure SYSTEMTIME
        ''' <summary>
        ''' The order and the Short size of these fields must match the eight WORD fields of the
        ''' Win32 SYSTEMTIME structure.
        ''' </summary>
        Dim year As Short
        Dim month As Short
        Dim dayOfWeek As Short
        Dim day As Short
        Dim hour As Short
        Dim minute As Short
        Dim second As Short
        Dim milliseconds As Short
    End Structure

    Public Sub SetNewTime(ByVal year As Short, ByVal month As Short, ByVal dotw As Short, ByVal day As Short, ByVal hour As Short, ByVal minute As Short, ByVal second As Short, ByVal ms As Short)
        Dim x As SYSTEMTIME
        'set the members of the structure x
        x.year = year
        x.month = month
        ' 0 means Sunday, which matches the .NET DayOfWeek values.
        x.dayOfWeek = dotw
        x.day = day
        x.hour = hour
        x.minute = minute
        x.second = second
        x.milliseconds = ms
        Try

            SetLocalTime(x) 'Call the function
        Catch ex As Exception

        End Try
    End Sub

End Class
