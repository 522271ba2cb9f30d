Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class ToastNotificationWindow

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        '* Set Initial Window Location - Bottom Right //
        Me.Left = 1920
        ' Overwritten once Show runs.
        Me.Top = 2080

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Overloads shadows Window.Show, so a caller holding a Window reference bypasses this
    ''' placement.
    ''' </summary>
    Public Overloads Sub Show()
        Visibility = Visibility.Visible
        ' ApplicationIdle defers placement until layout has run, so ActualWidth and ActualHeight
        ' hold measured sizes instead of zero.
        Dispatcher.BeginInvoke(DispatcherPriority.ApplicationIdle, New Action(Sub()
                                                                                  ' Get Work Area //
                                                                                  Dim workingArea As Rect = SystemParameters.WorkArea

                                                                                  ' The work area is already in WPF units //
                                                                                  Dim corner As Point = New Point(workingArea.Right, workingArea.Bottom)

                                                                                  ' Set Window Position //
                                                                                  Me.Left = corner.X - Me.ActualWidth - 10
                                                                                  ' Right edge keeps a 10-unit gap; bottom edge sits
                                                                                  ' flush on the work area.
                                                                                  Me.Top = corner.Y - Me.ActualHeight
                                                                              End Sub))

    End Sub

End Class
