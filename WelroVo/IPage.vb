Imports System.Windows.Controls
''' <summary>
''' Interface that is used for app pages
''' </summary>
Public Interface IPage

    Property Host As Frame

    Sub Validate()

    ''' <summary>
    ''' Receives both the previous and the new value of a change.
    ''' </summary>
    Sub Update(old As Object, [new] As Object)
End Interface
