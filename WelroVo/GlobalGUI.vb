Imports WelroVo.Core

''' <summary>
''' What the screens share: the main window, the log window, the control panel page, the update
''' being installed, and the Enter key passed on to the page that registered for it.
''' </summary>
Public Module GlobalGUI

    Public Property _MainWindow As MainWindow
    Public Property LogWindow As Logger
    ''' <summary>
    ''' The Dashboard or the ControlPanel, whichever UserInterfaceMode chose; both have Host and
    ''' ValidateGUI.
    ''' </summary>
    Public Property CPanel As Object
    Public Property InstallInfo As UpdateInstructions

    Public Event OnKeyPressed(e As Key)

    ''' <summary>
    ''' One handler per page name: a page that registers again replaces its earlier handler.
    ''' </summary>
    Public Property OnKeyHandlers As New Dictionary(Of String, OnKeyPressedEventHandler)

    Public Sub AddOnKeyHandler(name As String, handler As OnKeyPressedEventHandler)
        If OnKeyHandlers.ContainsKey(name) Then RemoveHandler OnKeyPressed, OnKeyHandlers(name)
        OnKeyHandlers(name) = handler
        AddHandler OnKeyPressed, handler
    End Sub

    Public Sub TriggerKeyPressEvent(key As Key)
        RaiseEvent OnKeyPressed(key)
    End Sub

    ''' <summary>
    ''' The frame that shows the control panel, so a page opened from it can go back to it.
    ''' </summary>
    Public Function GetControlPanel() As Object
        If CPanel IsNot Nothing AndAlso CPanel.Host IsNot Nothing Then Return CPanel.Host
        Return _MainWindow.Frame1
    End Function
End Module
