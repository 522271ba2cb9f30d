''' <summary>
''' Holds a single module-wide web host setting that can be changed at run time.
''' </summary>
Module GlobalConfig
    Public Property WebCoreHost As String = "WebCoreHost"
End Module
