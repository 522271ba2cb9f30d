''' <summary>
''' Contract for a type that creates a window through one parameterless CreateWindow call.
''' </summary>
Public Interface CIWindowManager
    Sub CreateWindow()
End Interface
