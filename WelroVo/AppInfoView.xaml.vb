' A page shown inside a host Frame that offers two choices: declining navigates the frame back to
' the previous page, and accepting sets the main window's forceQuit flag and then closes that
' window.
Imports System.Threading.Thread
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports WelroVo.Core
Imports WelroVo.WebServer


Public Class AppInfoView
    Public Property Host As Frame

    Public Sub New(host As Frame)
        Me.InitializeComponent()

        Me.Host = host
    End Sub

    Private Sub btnDecline_Click(sender As Object, e As RoutedEventArgs) Handles btnDecline.Click
        Me.Host.GoBack()
    End Sub

    Private Sub btnAccept_Click(sender As Object, e As RoutedEventArgs) Handles btnAccept.Click
        GlobalGUI._MainWindow.forceQuit = True
        GlobalGUI._MainWindow.Close()

    End Sub
End Class
