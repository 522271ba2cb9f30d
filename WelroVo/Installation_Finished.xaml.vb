' Final installation page that prepares smart-card access on Enter or Button_Click and moves to
' PIN entry only when the card reports information. Validate installs a resolver so ESDCFixture
' builds APDUSimulator.IsoReader instances, creates the shared SmartCardManager if needed, points
' the reader configuration at the key and certificate files under src when they exist, then
' queries the card.
Imports System.Windows
Imports System.Windows.Controls
Imports WelroVo.Core
Public Class Installation_Finished
    Implements IPage
    Public Property Host As Frame Implements IPage.Host
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()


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
        ESDCFixture.CustomIsoReaderResolver = New ESDCFixture.GetCustomIsoReader(
        Function(context)
            Return New APDUSimulator.IsoReader(context, False)
        End Function
        )


        ' The manager lives in CommonAPIGlobals and is also used by PageHelper.GoToControlPanel,
        ' so it is created only when no earlier step has made one.
        If (CommonAPIGlobals.SmartCardManager Is Nothing) Then
            CommonAPIGlobals.SmartCardManager = New SmartCardManager(AppDomain.CurrentDomain.BaseDirectory, "WelroVoHost.exe", "WelroVoHost", False)
        End If
        If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory() + "\src\7379SNFZ_public_key.dat") Then APDUSimulator.IsoReader.AppConfiguration.PublicKeyPath = AppDomain.CurrentDomain.BaseDirectory() + "\src\7379SNFZ_public_key.dat"
        If System.IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory() + "\src\7379SNFZ.cert") Then APDUSimulator.IsoReader.AppConfiguration.CertificatePath = AppDomain.CurrentDomain.BaseDirectory() + "\src\7379SNFZ.cert"
        ' A null or empty info string counts as a connection failure: the page stays and shows a
        ' message box. The key handler is removed in both branches, so after a failure Enter does
        ' nothing and only the button can retry.
        If Not String.IsNullOrEmpty(CommonAPIGlobals.SmartCardManager.GetInfo(True)) Then
            GlobalGUI._MainWindow.Animate(0, 0, 0)

            RemoveHandler GlobalGUI.OnKeyPressed, AddressOf keyPressHandlerSub

            PageHelper.NavigateTo(New Installation_PIN_Entry() With {.Host = Host})

        Else
            Try
                RemoveHandler GlobalGUI.OnKeyPressed, AddressOf keyPressHandlerSub
            Catch ex As Exception

            End Try
            MsgBox("Error while connecting to smart card...")
        End If

    End Sub

    Private Sub Installation_Finished_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        GlobalGUI.AddOnKeyHandler(Me.Name, AddressOf keyPressHandlerSub)

    End Sub
    Public Sub Update(old As Object, [new] As Object) Implements IPage.Update
        OnPropertyChanged(New DependencyPropertyChangedEventArgs(ContentControl.ContentProperty, old, [new]))
    End Sub


End Class
