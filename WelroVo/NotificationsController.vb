Imports System.Windows.Forms

Namespace Core

    ''' <summary>
    ''' The tray icon: balloon notifications, and a menu whose clicks are passed on as events. The icon
    ''' is made on first use.
    ''' </summary>
    Public Class NotificationsController

        Public Enum NotificationIcon
            None
            Info
            Warning
            [Error]
            NotOK
        End Enum

        Public Shared Event BaloonClicked(title As String, message As String)
        Public Shared Event IconDoubleClicked()
        Public Shared Event OnExitClicked()
        Public Shared Event OnItemClicked(item As String)

        Private Shared trayIcon As NotifyIcon
        Private Shared lastTitle As String = ""
        Private Shared lastMessage As String = ""

        Private Shared Function GetIcon() As NotifyIcon
            If trayIcon Is Nothing Then
                trayIcon = New NotifyIcon() With {.Icon = System.Drawing.SystemIcons.Application, .Text = "WelroVo SDC", .Visible = True}
                Dim menu As New ContextMenuStrip()
                For Each item In {"Start SDC", "Stop SDC", "Register"}
                    menu.Items.Add(item, Nothing, Sub(s, e) RaiseEvent OnItemClicked(CType(s, ToolStripItem).Text))
                Next
                menu.Items.Add("Exit", Nothing, Sub(s, e) RaiseEvent OnExitClicked())
                trayIcon.ContextMenuStrip = menu
                AddHandler trayIcon.DoubleClick, Sub(s, e) RaiseEvent IconDoubleClicked()
                AddHandler trayIcon.BalloonTipClicked, Sub(s, e) RaiseEvent BaloonClicked(lastTitle, lastMessage)
            End If
            Return trayIcon
        End Function

        Public Shared Sub Notify(message As String, title As String, Optional icon As NotificationIcon = NotificationIcon.Info)
            lastTitle = title
            lastMessage = message
            Dim tip = ToolTipIcon.Info
            Select Case icon
                Case NotificationIcon.None : tip = ToolTipIcon.None
                Case NotificationIcon.Warning : tip = ToolTipIcon.Warning
                Case NotificationIcon.Error, NotificationIcon.NotOK : tip = ToolTipIcon.Error
            End Select
            Try
                GetIcon().ShowBalloonTip(5000, title, message, tip)
            Catch ex As Exception
                CommonAPI.Debugger.Log("Notification not shown: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' The owner window's handle is not needed by a tray balloon.
        ''' </summary>
        Public Shared Sub NotifyWithOwner(owner As IntPtr, message As String, title As String)
            Notify(message, title)
        End Sub

        Public Shared Sub Dispose()
            If trayIcon IsNot Nothing Then
                trayIcon.Visible = False
                trayIcon.Dispose()
                trayIcon = Nothing
            End If
        End Sub
    End Class

End Namespace
