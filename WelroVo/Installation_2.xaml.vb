' Installation page that also advances to Installation_Finished on Enter or Button_Click, but
' assigns Host.Content directly instead of using PageHelper.NavigateTo, since it does not
' implement IPage. Its key handler follows the same pattern of registering on Loaded and removing
' in Validate.
Imports System.Windows
Imports System.Windows.Controls

Public Class Installation_2
     Public Property Host As Frame 

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
   
    Public Sub keyPressHandlerSub(e As Input.Key)
        If e = System.Windows.Input.Key.Enter Then
            Validate()
        End If
    End Sub
    Public Sub Validate()
        GlobalGUI._MainWindow.Animate(0, 0, 0)

        RemoveHandler GlobalGUI.OnKeyPressed, AddressOf keyPressHandlerSub

        Host.Content = New Installation_Finished() With {.Host = Host}

    End Sub
    Private Sub Button_Click(sender As Object, e As Windows.RoutedEventArgs)
        Validate()
    End Sub

    Private Sub Installation_2_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        GlobalGUI.AddOnKeyHandler(Me.Name, AddressOf keyPressHandlerSub)

    End Sub
End Class
