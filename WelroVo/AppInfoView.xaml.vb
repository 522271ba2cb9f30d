Imports System.Threading.Thread
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports WelroVo.Core
Imports WelroVo.WebServer


''' <summary>
''' Disclaimer page shown inside the host frame passed to the constructor.
''' </summary>
Public Class AppInfoView
    Public Property Host As Frame

    Public Sub New(host As Frame)
        Me.InitializeComponent()

        Me.Host = host
    End Sub

    ''' <summary>
    ''' Decline returns to the previous page in the host frame.
    ''' </summary>
    Private Sub btnNext_Copy_Click(sender As Object, e As RoutedEventArgs) Handles btnNext_Copy.Click
        Me.Host.GoBack()
    End Sub

    ''' <summary>
    ''' Sets forceQuit before closing the main window.
    ''' </summary>
    Private Sub btnNext_Copy1_Click(sender As Object, e As RoutedEventArgs) Handles btnNext_Copy1.Click
        GlobalGUI._MainWindow.forceQuit = True
        GlobalGUI._MainWindow.Close()

    End Sub
End Class
