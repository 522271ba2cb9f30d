''' <summary>
''' The base addresses the service calls, from the shared configuration.
''' </summary>
Public Module Common
    ''' <summary>The SDC's web service, as the control panel reaches it, with a trailing slash.</summary>
    Public Function GetSDCUri() As String
        Return NetworkHelper.GetIpAddress(AppConfiguration.GetInstance.ServerAddress, AppConfiguration.GetInstance.WebServicePort, "http") & "/"
    End Function

    Public Function GetCloudUri() As String
        Return AppConfiguration.GetInstance.CloudService
    End Function
End Module
