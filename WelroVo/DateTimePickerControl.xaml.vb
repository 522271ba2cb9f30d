' A WPF date and time picker control plus two value converters that split a DateTime into hour and
' minute and rebuild it. Text assigned to TestProp is parsed, and a valid value is passed on to
' DateValue and HourValue through the property setter or the change callback; text that does not
' parse is ignored or coerced back to the current value. The converters read the hour or minute
' for display. On the way back, they combine a picked hour or minute, taken from a
' ListBoxTimeItem's Content, with that item's DateTime.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class DateTimePickerControl

    Public Shared ReadOnly TestPropProperty As DependencyProperty = DependencyProperty.Register("TestProp",
                                                 GetType(String),
                                                 GetType(DateTimePickerControl),
                                                 New UIPropertyMetadata(Nothing, AddressOf OnTestPropChanged, AddressOf CoerceTestProp))

    Public Shared ReadOnly DateValueProperty As DependencyProperty = DependencyProperty.Register("DateValue",
                                                 GetType(DateTime),
                                                 GetType(DateTimePickerControl),
                                                 New UIPropertyMetadata(Nothing))

    Public Shared ReadOnly HourValueProperty As DependencyProperty = DependencyProperty.Register("HourValue",
                                                 GetType(Integer),
                                                 GetType(DateTimePickerControl),
                                                 New UIPropertyMetadata(Nothing))

    Public Shared ReadOnly MinuteValueProperty As DependencyProperty = DependencyProperty.Register("MinuteValue",
                                                 GetType(Integer),
                                                 GetType(DateTimePickerControl),
                                                 New UIPropertyMetadata(Nothing))

    Public Property TestProp As String
        Get
            Return GetValue(TestPropProperty)
        End Get
        Set(ByVal value As String)
            ' Setting TestProp through this wrapper also triggers the coerce and change callbacks,
            ' so DateValue and HourValue are written twice with the same values; MinuteValue is
            ' not updated from the text.
            Dim val = New DateTime()
            If DateTime.TryParse(value, val) Then
                SetValue(TestPropProperty, value)
                SetValue(DateValueProperty, val)
                SetValue(HourValueProperty, val.Hour)
            End If
        End Set
    End Property

    ''' <summary>
    ''' A binding, style or markup sets TestProp without the setter above: text that does not parse
    ''' keeps the current text, and parseable text sets the date and the hour as the setter does.
    ''' </summary>
    Private Shared Function CoerceTestProp(d As DependencyObject, value As Object) As Object
        Dim val = New DateTime()
        Return If(DateTime.TryParse(CStr(value), val), value, d.GetValue(TestPropProperty))
    End Function

    Private Shared Sub OnTestPropChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim val = New DateTime()
        If DateTime.TryParse(CStr(e.NewValue), val) Then
            d.SetValue(DateValueProperty, val)
            d.SetValue(HourValueProperty, val.Hour)
        End If
    End Sub

    ''' <summary>
    ''' The wrapper is typed String while the stored value is a DateTime: the getter returns the
    ''' DateTime converted to text, and the setter stores only text that parses.
    ''' </summary>
    Public Property DateValue As String
        Get
            Return GetValue(DateValueProperty)
        End Get
        Set(ByVal value As String)
            Dim val = New DateTime()
            If DateTime.TryParse(value, val) Then
                SetValue(DateValueProperty, val)
            End If
        End Set
    End Property

    Public Property HourValue As Integer
        Get
            ' The stored value goes through CStr and back through CInt, so it must be a whole
            ' number or numeric text.
            Return CInt(CStr(GetValue(HourValueProperty)))
        End Get
        Set(ByVal value As Integer)
            SetValue(HourValueProperty, value)
        End Set
    End Property

    Public Property MinuteValue As Integer
        Get
            Return CInt(CStr(GetValue(MinuteValueProperty)))
        End Get
        Set(ByVal value As Integer)
            SetValue(MinuteValueProperty, value)
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub
End Class

Public Class DateTimeToHourConverter
    Implements IValueConverter
    ''' <summary>
    ''' Returns the hour of a DateTime, and 0 for Nothing or any other type.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            If value.[GetType]() Is GetType(DateTime) Then
                Return CType(value, DateTime).Hour
            End If
        End If
        Return 0
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value IsNot Nothing Then
            If value.[GetType]() Is GetType(DateTime) Then
                ' For a DateTime, the hour and minute are kept and only the seconds are dropped:
                ' 14:35:20 becomes 00:35:00 plus 14 hours, giving 14:35:00.
                Dim selectedTime As DateTime? = CDate(value)

                If selectedTime.HasValue Then
                    Dim hour = CStr(selectedTime.Value.Hour)
                    selectedTime = New DateTime(selectedTime.Value.Year, selectedTime.Value.Month, selectedTime.Value.Day, 0, selectedTime.Value.Minute, 0)
                    Return selectedTime.Value.AddHours(CInt(hour))
                End If

            Else
                If value.[GetType]() Is GetType(Integer) Then
                    ' An Integer is read as an hour on today's date with minute 0, so 9 gives
                    ' 09:00:00 today.
                    Return New DateTime(Now.Year, Now.Month, Now.Day, CType(value, Integer), 0, 0)
                End If

                ' Any other non-null value must be a ListBoxTimeItem, or CType throws. The item's
                ' date and minute are kept and the hour comes from its Content, which must be
                ' numeric text; Content 9 on an item at 14:35:20 gives 09:35:00.
                Dim selectedTime = CType(value, ListBoxTimeItem).DateTime

                If selectedTime.HasValue Then
                    Dim content = value.Content.ToString()
                    selectedTime = New DateTime(selectedTime.Value.Year, selectedTime.Value.Month, selectedTime.Value.Day, 0, selectedTime.Value.Minute, 0)
                    Return selectedTime.Value.AddHours(CInt(content))
                End If

            End If

        End If
        ' Nothing, or an item without a DateTime, yields the default DateTime, DateTime.MinValue.
        Return New DateTime()
    End Function
End Class

Public Class DateTimeToMinuteConverter
    Implements IValueConverter
    ''' <summary>
    ''' Returns the minute of a DateTime, and 0 otherwise.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            If value.[GetType]() Is GetType(DateTime) Then
                Return CType(value, DateTime).Minute
            End If
        End If
        Return 0
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value IsNot Nothing Then
            ' Every non-null value is cast to ListBoxTimeItem. The item's date and hour are kept,
            ' seconds are dropped and the minute is read from Content, so Content 45 on an item at
            ' 14:10:30 gives 14:45:00. Nothing, or an item without a DateTime, gives the default
            ' DateTime.
            Dim selectedTime = CType(value, ListBoxTimeItem).DateTime

            If selectedTime.HasValue Then
                Dim content = value.Content.ToString()
                selectedTime = New DateTime(selectedTime.Value.Year, selectedTime.Value.Month, selectedTime.Value.Day, selectedTime.Value.Hour, 0, 0)
                Return selectedTime.Value.AddMinutes(CInt(content))
            End If

        End If
        Return New DateTime()
    End Function
End Class
