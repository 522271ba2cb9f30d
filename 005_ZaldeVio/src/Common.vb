''' <summary>
''' The base addresses the service calls, from the shared configuration.
''' </summary>
Public Module Common
    ''' <summary>The SDC's web service: ServerAddress on WebServicePort, with a trailing slash.</summary>
    Public Function GetSDCUri() As String
        Return "http://" & AppConfiguration.GetInstance.ServerAddress & ":" & AppConfiguration.GetInstance.WebServicePort & "/"
    End Function

    Public Function GetCloudUri() As String
        Return AppConfiguration.GetInstance.CloudService
    End Function
End Module
