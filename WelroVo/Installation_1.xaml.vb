' First installation page: it shows the agreement button only when src\agreement.txt exists beside
' the executable, and moves on to Installation_Finished when Enter is pressed or Button_Click
' fires. The key handler is registered with GlobalGUI on Loaded and removed in Validate, so Enter
' no longer reaches this page once it has navigated away.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Public Class Installation_1
    Implements IPage
     Public Property Host As Frame Implements IPage.Host


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory() + "\src\agreement.txt") Then
            btnAgreement.Visibility = Windows.Visibility.Visible
        Else
            ' Hidden keeps the button's layout space, so the rest of the page does not shift when
            ' the file is absent.
            btnAgreement.Visibility = Windows.Visibility.Hidden
        End If


    End Sub
    Public Sub keyPressHandlerSub(e As Input.Key)
        If e = System.Windows.Input.Key.Enter Then
            Validate()
        End If
    End Sub

    Private Sub Button_Click(sender As Object, e As Windows.RoutedEventArgs)
        Validate()
    End Sub
    Public Sub Validate() Implements IPage.Validate
        GlobalGUI._MainWindow.Animate(0, 0, 0)

        RemoveHandler GlobalGUI.OnKeyPressed, AddressOf keyPressHandlerSub

        ' Any failure while loading the configuration is caught, so navigation to the next page
        ' happens either way.
        Try
            CommonAPIGlobals.LoadConfig("")

            Dim cfg = Core.AppConfiguration.GetInstance()
            If Not cfg Is Nothing Then

                If Not System.IO.Directory.Exists(cfg.WinServicePath) Or Not System.IO.Directory.Exists(cfg.WebServicePath) Then
                End If
            End If

        Catch ex As Exception

        End Try
        ' NavigateTo navigates the shared host frame and then calls Update on the new page with
        ' the old and new content.
        PageHelper.NavigateTo(New Installation_Finished() With {.Host = Host})

    End Sub

    Private Sub Installation_1_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        GlobalGUI.AddOnKeyHandler(Me.Name, AddressOf keyPressHandlerSub)

    End Sub
    Private Sub Button_Click_1(sender As Object, e As Windows.RoutedEventArgs)
        If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory() + "\src\agreement.txt") Then
            Dim agreementView = New AppInfoView(Host)
            agreementView.AgreementText.Text = System.IO.File.ReadAllText(System.AppDomain.CurrentDomain.BaseDirectory() + "\src\agreement.txt")
            agreementView.disclaimerTitle.Content = "Uslovi korišćenja LPFR-a"
            ' Setting Host.Content directly bypasses PageHelper.NavigateTo, so no Update
            ' notification is raised for this change.
            Host.Content = agreementView
        End If
    End Sub
    ''' <summary>
    ''' Called by PageHelper.NavigateTo after navigation; it raises a change of ContentProperty
    ''' carrying the previous and new content.
    ''' </summary>
    Public Sub Update(old As Object, [new] As Object) Implements IPage.Update
        OnPropertyChanged(New DependencyPropertyChangedEventArgs(ContentControl.ContentProperty, old, [new]))
    End Sub
End Class
