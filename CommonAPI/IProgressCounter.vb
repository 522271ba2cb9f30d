''' <summary>
''' Holds a total and a current progress, and raises ProgressChanged, which hands handlers the
''' counter itself.
''' </summary>
Public Interface IProgressCounter
    Property Total As Integer
    Property Progress As Integer

    Delegate Sub ProgressChangedEventHandler(current As IProgressCounter)
    Event ProgressChanged As ProgressChangedEventHandler
End Interface
