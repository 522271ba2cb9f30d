Namespace Management

Public Interface IManager

    ''' <summary>
    ''' Read-only; nothing in this interface lets a caller set the state.
    ''' </summary>
    ReadOnly Property AppState As AppState

End Interface

End Namespace
