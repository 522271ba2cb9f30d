Namespace Areas.HelpPage
    ''' <summary>
    ''' Indicates whether the sample is a request or a response.
    ''' </summary>
    Public Enum SampleDirection
        ''' <summary>
        ''' Request is 0, so an unset value means Request and Response is 1.
        ''' </summary>
        Request = 0
        Response
    End Enum
End Namespace
