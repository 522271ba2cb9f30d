' Provides WPF value converters that derive brushes and flags from application resources and from
' CommonAPIGlobals manager status. None of them reads the bound value, so a binding re-evaluates
' only when its source changes. The resource keys and managers must exist before a binding runs.
' Every ConvertBack throws, which limits these converters to one-way bindings.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports CommonAPI
Imports WelroVo.Core
Imports FontAwesome.WPF

Friend Class ColorConverter
    Implements IValueConverter

    ''' <summary>
    ''' Always returns white. The virtual-card check only logs a warning, and it does so on each
    ''' conversion.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If (CType(Windows.Application.Current.Resources("IsUsingVirtualCard"), Boolean) = True) Then
            CommonAPI.Debugger.Log("Warning!!!! Using virtual smart card...")
        End If

        Return Brushes.White
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()

    End Function
End Class
Friend Class TextColorConverter
    Implements IValueConverter

    ''' <summary>
    ''' Returns a fixed black brush whatever the input is.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return Brushes.Black
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()

    End Function
End Class
Friend Class ServiceRunningToBoolConverter
    Implements IValueConverter

    ''' <summary>
    ''' Returns True when ServiceManager is RUNNING and IsUsingVirtualCard is false. If the
    ''' ConverterParameter equals 2, it returns the isUsbAvailable resource instead, so such a
    ''' control also needs USB availability. With the service stopped or a virtual card in use, the
    ''' result is False.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        If (CommonAPIGlobals.ServiceManager.Status = ServiceStatus.RUNNING And Not Windows.Application.Current.Resources("IsUsingVirtualCard")) Then
            If Not parameter Is Nothing Then
                If (parameter = 2) Then
                    Return Windows.Application.Current.Resources("isUsbAvailable")
                End If
            End If
            Return True
        End If

        Return False
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()

    End Function
End Class

Friend Class SdcRunningToBoolConverter
    Implements IValueConverter

    ''' <summary>
    ''' Works like ServiceRunningToBoolConverter but checks OwinManager, and it skips the
    ''' virtual-card test. With parameter 2 it again returns isUsbAvailable.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        If (CommonAPIGlobals.OwinManager.Status = ServiceStatus.RUNNING) Then
            If Not parameter Is Nothing Then
                If (parameter = 2) Then
                    Return Windows.Application.Current.Resources("isUsbAvailable")
                End If
            End If
            Return True
        End If

        Return False
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()

    End Function
End Class
Friend Class BoolConverter
    Implements IValueConverter

    ''' <summary>
    ''' Returns False only when IsUsingVirtualCard and isAuthenticated are both true. For example, a
    ''' virtual card that is not yet authenticated gives True.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        If (Windows.Application.Current.Resources("IsUsingVirtualCard") And Windows.Application.Current.Resources("isAuthenticated")) Then
            Return False
        End If

        Return True
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()

    End Function
End Class
Friend Class InternetAvailableConverter
    Implements IValueConverter

    ''' <summary>
    ''' Returns LimeGreen when IsInternetAvailable is true and LightPink otherwise. A missing
    ''' resource converts to False, so it shows pink.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        If (CType(Windows.Application.Current.Resources("IsInternetAvailable"), Boolean)) Then
            Return Brushes.LimeGreen
        End If

        Return Brushes.LightPink
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()

    End Function
End Class
