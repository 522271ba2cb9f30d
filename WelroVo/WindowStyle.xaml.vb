' Code-behind for a resource dictionary whose templated buttons close, maximize or restore, or
' minimize a window, open the about page, or show a greeting. Each window handler takes the
' clicked element's TemplatedParent as its window, so the button must sit directly in a Window's
' control template.
Imports CommonAPI

''' <summary>
'''Логика взаимодействия для WindowStyle.xaml
''' </summary>
Partial Public Class WindowStyle
    Inherits ResourceDictionary

    Private Sub CloseClick(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' The cast throws if TemplatedParent is not a Window.
        Dim w As Window = CType(CType(sender, FrameworkElement).TemplatedParent, Window)
        w.Close()

    End Sub

    Private Sub MaximizeRestoreClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim w As Window = CType(CType(sender, FrameworkElement).TemplatedParent, Window)

        ' Normal goes to Maximized; Maximized and Minimized both go back to Normal.
        If w.WindowState = WindowState.Normal Then
            w.WindowState = WindowState.Maximized
        Else
            w.WindowState = WindowState.Normal
        End If

    End Sub

    Private Sub MinimizeClick(sender As Object, e As RoutedEventArgs)
        Dim w As Window = CType(CType(sender, FrameworkElement).TemplatedParent, Window)

        w.WindowState = WindowState.Minimized

    End Sub

    Private Sub Button_Click2(sender As Object, e As RoutedEventArgs)
        ' The about page always opens in the main window's Frame1, not in the window that owns the
        ' button.
        GlobalGUI._MainWindow.Frame1.Content = New AboutPage() With {.Host = GlobalGUI._MainWindow.Frame1}
        Debugger.Log("Opening about page...")
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        MessageBox.Show("Hello!")
    End Sub
End Class
