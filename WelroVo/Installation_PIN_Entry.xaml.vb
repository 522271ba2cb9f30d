Imports WelroVo.Core
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Partial Public Class Installation_PIN_Entry
    Inherits Page
    Implements IPage

    ''' <summary>
    ''' Frame whose Content is replaced by the control panel after a successful login, so it must be
    ''' set before that happens.
    ''' </summary>
    Public Property Host As Frame Implements IPage.Host

    ''' <summary>
    ''' Copies the typed password into the shared configuration first, because LoginToSmartCard
    ''' checks for an empty PIN in that configuration and not in its argument; any exception is
    ''' shown in a message box.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        AppConfiguration.GetInstance.PIN = PINBox.Password

        Try
            LoginToSmartCard(PINBox.Password)

        Catch ex As Exception
            MsgBox(ex.Message)


        End Try

    End Sub

    ''' <summary>
    ''' Runs the same login as a click, but reports errors differently: when a command-line argument
    ''' is exactly "pin", a notification replaces the message box. Errors raised while reporting are
    ''' ignored.
    ''' </summary>
    Public Sub Validate() Implements IPage.Validate
        AppConfiguration.GetInstance.PIN = PINBox.Password

        Try
            LoginToSmartCard(PINBox.Password)

        Catch ex As Exception
            If Environment.GetCommandLineArgs.Length > 0 Then
                Try
                    If (Not Environment.GetCommandLineArgs.Contains("pin")) Then
                        MsgBox(ex.Message)
                    Else
                        NotificationsController.Notify("Error while validating PIN", "ERROR", NotificationsController.NotificationIcon.Error)
                    End If

                Catch

                End Try

            End If

        End Try

    End Sub

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Global Enter handler: focuses the Next button, then runs the click path with null sender and
    ''' arguments, which Button_Click never reads.
    ''' </summary>
    Sub keyPressHandlerSub(ByVal e As Input.Key)
        If e = Key.Enter Then
            BtnNext.Focus()
            Button_Click(Nothing, Nothing)
        End If


    End Sub

    Sub WarnUser()

    End Sub


    ''' <summary>
    ''' An empty configured PIN only shows a notification. Otherwise the fixture's availability
    ''' decides between the two paths. Success marks the user authenticated, stores card details,
    ''' shows the panel and detaches the Enter handler. Failure clears authentication, switches to
    ''' the error color and shows the failure details.
    ''' </summary>
    Sub LoginToSmartCard(password As string)


        If AppConfiguration.GetInstance.PIN = "" Then
            Dim hWnd = New System.Windows.Interop.WindowInteropHelper(GlobalGUI._MainWindow).Handle
            NotificationsController.NotifyWithOwner(hWnd, "Please enter valid PIN code", "PIN")

        Else
            Debug.WriteLine("Verifying PIN...")

            Dim fix As ISDCFixture = FixtureResolver.GetFixture(False)
            ' Raised before the availability check; it is lowered only when the user picks Ok at
            ' the retry prompt after a failure.
            ESDCFixture.IsPINVerificationRequired = True

            If fix.IsAvailable(AppConfiguration.GetInstance().PIN) Then
                Try
                    ' Errors while reading card info are only logged, and authentication goes
                    ' ahead anyway.
                    CommonAPIGlobals.SmartCardManager.GetInfo(False)
                Catch ex As Exception
                    CommonAPI.Debugger.Log("*** Error while checking card info @ LoginToSmartCard()")
                End Try


                ' Both the shared flag and the "isAuthenticated" application resource are set, so
                ' code and resource lookups see the same state.
                CommonAPIGlobals.IsAuthenticated = True
                Application.Current.Resources("isAuthenticated") = True

                ' The first exception skips the remaining steps silently; for example, if
                ' LoadConfig throws, neither the UID nor the serial number is stored and
                ' SaveConfig is not called.
                Try
                    CommonAPIGlobals.LoadConfig("")

                    ' Written after LoadConfig so that the entered password is the value
                    ' SaveConfig persists.
                    AppConfiguration.GetInstance.PIN = password

                    AppConfiguration.GetInstance.UID = CommonAPIGlobals.SmartCardManager.cardInfo.UID
                    AppConfiguration.GetInstance.CertificateName = CommonAPIGlobals.SmartCardManager.cardInfo.Certificate

                    ' The serial number is the fixed prefix followed by the card UID; for example,
                    ' UID "A1B2" gives "68-0001-A1B2".
                    AppConfiguration.GetInstance.SerialNumber = "68-0001-" & CommonAPIGlobals.SmartCardManager.cardInfo.UID

                    CommonAPIGlobals.SaveConfig()
                Catch ex As Exception

                End Try


                GlobalGUI._MainWindow.Animate(0, 0, 0)

                Dim hWnd = New System.Windows.Interop.WindowInteropHelper(GlobalGUI._MainWindow).Handle
                NotificationsController.NotifyWithOwner(hWnd, "PIN verification successful...", "PIN")
                ' The panel is built only once. The UI mode chooses Dashboard for simple mode and
                ' ControlPanel otherwise, and Update raises the Content change before the
                ' assignment.
                If GlobalGUI.CPanel Is Nothing Then

                    If AppConfiguration.GetInstance().UserInterfaceMode = AppConfiguration.ui_modes.simple Then
                        GlobalGUI.CPanel = New Dashboard

                        GlobalGUI.CPanel.Host = Host
                        Update(Host.Content, GlobalGUI.CPanel)

                        Host.Content = GlobalGUI.CPanel
                    Else
                        GlobalGUI.CPanel = New ControlPanel()
                        GlobalGUI.CPanel.Host = Host
                        Update(Host.Content, GlobalGUI.CPanel)
                        Host.Content = GlobalGUI.CPanel

                    End If

                Else

                    ' A later login reuses the existing panel, without setting its Host again or
                    ' calling Update.
                    Host.Content = GlobalGUI.CPanel

                End If


                Dim BC As BrushConverter = New BrushConverter()
                Try
                    ' A missing theme color gets a fixed brush converted from hex; an existing one
                    ' is replaced by the standard theme resource. Conversion errors are ignored.
                    Application.Current.Resources("WelroVoThemeColor1") = If(Application.Current.Resources("WelroVoThemeColor1") Is Nothing, BC.ConvertFrom("#FF7DE0F1"), Application.Current.Resources("WelroVoThemeColorStandard"))

                Catch
                End Try


                ' Detaching stops Enter from starting another login, and the shared handler
                ' collection is then emptied entirely.
                RemoveHandler GlobalGUI.OnKeyPressed, AddressOf Me.keyPressHandlerSub
                GlobalGUI.OnKeyHandlers.Clear()

            Else

                CommonAPIGlobals.IsAuthenticated = False
                CommonAPI.Debugger.Log("Error while logging in to SmartCard with PIN")

                Application.Current.Resources("isAuthenticated") = False

                Try
                    ' Uses DarkRed when no error theme resource is defined.
                    Application.Current.Resources("WelroVoThemeColor1") = If(Application.Current.Resources("WelroVoThemeColorError") Is Nothing, Brushes.DarkRed, Application.Current.Resources("WelroVoThemeColorError"))
                Catch

                End Try

                Try
                    Dim pinConfigs = AppConfiguration.GetInstance.SdcPinConfigs

                    ' Shows the stored status and failure count for the current UID, or a generic
                    ' message when the count is zero; nothing changes if the UID has no entry or a
                    ' lookup throws.
                    If pinConfigs.ContainsKey(AppConfiguration.GetInstance.UID) Then
                        Dim c = pinConfigs(AppConfiguration.GetInstance.UID)

                        If c.FailCount > 0 Then
                            Me.pinEntryInfo.Text = "Status BE: " + c.StatusCode + " Broj neuspelih pokusaja: " & CStr(c.FailCount) + vbNewLine + "(Proverite UID i PIN u datoteci config.json)"


                        Else

                            Me.pinEntryInfo.Text = "Greska. Unesite ispravan PIN." + vbNewLine + "(Proverite UID i PIN u datoteci config.json)"
                        End If

                    End If
                Catch ex As Exception

                End Try

                ' Ok clears the verification flag, while Cancel leaves it set; neither choice
                ' starts a new attempt.
                If MsgBox("Try again?", MsgBoxStyle.OkCancel, "WARNING!") = MsgBoxResult.Ok Then

                    ESDCFixture.IsPINVerificationRequired = False

                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' A failure to load the theme is ignored, and the PIN box gets focus so the user can type at
    ''' once.
    ''' </summary>
    Private Sub Installation_PIN_Entry_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            Initializer.LoadThemeFiles()
        Catch ex As Exception

        End Try
        PINBox.Focus()

    End Sub

    ''' <summary>
    ''' Enter in the PIN box logs in directly, and marking the event handled stops it from routing
    ''' further.
    ''' </summary>
    Private Sub PBox_KeyDown(sender As System.Object, e As KeyEventArgs) Handles PINBox.KeyDown
        If e.Key = Key.Enter Then
            AppConfiguration.GetInstance.PIN = PINBox.Password

            e.Handled = True
            LoginToSmartCard(PINBox.Password)
        End If

    End Sub

    ''' <summary>
    ''' Registers the Enter handler under the page's Name once the button has loaded; a successful
    ''' login removes it.
    ''' </summary>
    Private Sub BtnNext_Loaded(sender As Object, e As RoutedEventArgs) Handles BtnNext.Loaded

        GlobalGUI.AddOnKeyHandler(Name, AddressOf keyPressHandlerSub)

    End Sub

    ''' <summary>
    ''' A null PasswordChar marks the revealed state. Revealing copies the password into the
    ''' template's UserMessage text block, shows it in pink and clears PasswordChar. Hiding restores
    ''' "*", black text and an empty, hidden block.
    ''' </summary>
    Private Sub btnShowPin_Click(sender As Object, e As RoutedEventArgs) Handles btnShowPin.Click

        Dim userMessage = PINBox.Template.FindName("UserMessage", PINBox)

        If PINBox.PasswordChar = vbNullChar Then
            PINBox.PasswordChar = "*"
            PINBox.Foreground = Brushes.Black

            With CType(userMessage, TextBlock)
                .Text = ""
                .Visibility = Visibility.Hidden
            End With

            Exit Sub
        End If

        ' Reveal is skipped when the template has no UserMessage element.
        If userMessage IsNot Nothing Then
            PINBox.Foreground = Brushes.Pink
            With CType(userMessage, TextBlock)

                .Text = PINBox.Password
                .Visibility = Visibility.Visible
            End With

            PINBox.PasswordChar = vbNullChar
        End If


        Return


    End Sub

    ''' <summary>
    ''' Raises a Content property change with the given old and new values without altering Content
    ''' itself.
    ''' </summary>
    Public Sub Update(old As Object, [new] As Object) Implements IPage.Update
        Me.OnPropertyChanged(New DependencyPropertyChangedEventArgs(ContentControl.ContentProperty, old, [new]))
    End Sub
End Class

Public Class InstallLogic

End Class

Public Class PageController

End Class
