''' <summary>
''' Windows passes only codes 128 to 255 to OnCustomCommand, so these values start at 140. New codes
''' must stay in that range.
''' </summary>
Public Enum SDCInternalCommands
    StopService = 140
    CheckHostServer = 141
    GetInitCommands = 142
    StopTimers = 143
    StartTimers = 144
    GetNtpTime = 145
    EmitVersion = 146
    GetLocalCommands = 147
    UpdateConfiguration = 148
    PostAuditPackages = 149
    GetNotifyCommands = 150
    ProofOfAuditRequest = 151
    LaunchDebugger = 152
    UpdateWebService = 153
    ''' <summary>
    ''' Sent by the control panel after it saved its settings: the service reloads its configuration.
    ''' </summary>
    SetSdcLanguage = 154
End Enum
