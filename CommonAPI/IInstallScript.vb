''' <summary>
''' Contract for an install script: reads and writes a PayloadConfig between paths, runs
''' pre-install, install, validation and post-install steps on a payload, each returning Boolean,
''' and raises StatusUpdate with text.
''' </summary>
Public Interface IInstallScript
    Function UpdateConfig(source As String, destination As String, data As PayloadConfig) As Boolean
    Function GetConfig(source As String) As PayloadConfig
    Function PreInstall(data As JaltavelPayload) As Boolean
    Function Install(data As JaltavelPayload) As Boolean
    Function Validate(data As JaltavelPayload) As Boolean
    Function PostInstall(data As JaltavelPayload) As Boolean
    Event StatusUpdate(str As String)
End Interface
