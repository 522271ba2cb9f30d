' Sets the Windows clock by filling a SYSTEMTIME structure and passing it to kernel32
' SetLocalTime. Any exception from the call is caught and discarded.
Imports System

Class TimeSync
    Private Declare Function SetLocalTime Lib "kernel32.dll" (ByRef time As SYSTEMTIME) As Boolean
    'Structure for the API function call
    Private Structure SYSTEMTIME
        ''' <summary>
        ''' Eight 16-bit fields in the same order as the Win32 SYSTEMTIME layout that SetLocalTime
        ''' reads.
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
        Dim time As SYSTEMTIME
        'set the members of the structure time
        time.year = year
        time.month = month
        time.dayOfWeek = dotw
        time.day = day
        time.hour = hour
        time.minute = minute
        time.second = second
        time.milliseconds = ms
        Try

            ' SetLocalTime reads these fields as local time, so NTPHelper converts to local first.
            SetLocalTime(time) 'Call the function
        Catch ex As Exception

        End Try
    End Sub

End Class
