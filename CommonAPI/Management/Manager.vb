' Abstract base for managers, exposing the shared GlobalConfiguration.AppState through IManager.
Namespace Management
Public MustInherit Class Manager
    Implements IManager

    Public ReadOnly Property AppState As AppState Implements IManager.AppState
        Get
            Return GlobalConfiguration.AppState
        End Get
    End Property
End Class
End Namespace
