Imports System.Dynamic
Imports System.Net.Http
Imports WelroVo.Core
Imports System.Threading
Imports System.Xml.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Windows.Markup

''' <summary>
''' Page that shows a flow document parsed from XAML text and lets the script document.js react to
''' clicks on its blocks and buttons. It returns to the previous page in Host either when OK is
''' pressed or when the timer runs out. The script-facing methods setDocument, getDocument and
''' setContent are registered with the shared script manager in AddHandlers and set to Nothing again
''' on Unloaded.
''' </summary>
Public Class DocumentView
    Inherits Page
    Implements DynamicScriptManager.IPageConnector(Of DocumentView)


    ''' <summary>
    ''' Delegates that AddHandlers attaches to MouseDown on blocks. They are kept so Clear can
    ''' detach the same instances later.
    ''' </summary>
    Public Property MouseDownHandlers As List(Of MouseButtonEventHandler) = New List(Of MouseButtonEventHandler)
    Public Property ClickHandlers As List(Of RoutedEventHandler) = New List(Of RoutedEventHandler)
    ''' <summary>
    ''' Named blocks and buttons found in the current document, keyed by their Name, where
    ''' setContent looks up its target. Dictionary.Add throws when a second element carries a name
    ''' that is already present.
    ''' </summary>
    Public Property Objects As Dictionary(Of String, Object) = New Dictionary(Of String, Object)()
    ''' <summary>
    ''' Frame whose GoBack leaves this page. The parameterless constructor takes it from the control
    ''' panel; the constructor taking cmd does not set it, so it must be assigned before Tick or OK
    ''' run.
    ''' </summary>
    Public Property Host As Frame Implements DynamicScriptManager.IPageConnector(Of DocumentView).Host

    ''' <summary>
    ''' Command object passed with every status update to the Owin manager: 100 on construction, 200
    ''' on OK and 400 on timeout.
    ''' </summary>
    Public Property cmd As Object = Nothing


    ''' <summary>
    ''' Timeout timer, started by the constructor taking cmd and restarted by every click handled
    ''' through the script. Its Tick therefore fires only after a full interval with no such click.
    ''' </summary>
    Private WithEvents tmr As DispatcherTimer = New DispatcherTimer
    ''' <summary>
    ''' Whether the timer was enabled when the page unloaded; Loaded restarts it only in that case.
    ''' </summary>
    Private tmrWasRunning As Boolean = False
    ''' <summary>
    ''' Created on the first GetDocument call and reused for every later fetch.
    ''' </summary>
    Private ht As HttpClient = Nothing

    Sub New()
        InitializeComponent()
        Host = CType(GlobalGUI.GetControlPanel(), Frame)
    End Sub

    ''' <summary>
    ''' Empties Objects and detaches the stored handlers by walking the same shapes AddHandlers
    ''' wires: blocks inside top-level sections, and buttons inside nested sections. Every stored
    ''' handler is removed from every block; removing one that was never attached to that block has
    ''' no effect, so the lists need not record which block a handler came from.
    ''' </summary>
    Public Function Clear()
        Objects.Clear()
        For Each b In messageContent.Document.Blocks
            If b.GetType() = GetType(Section) Then
                For Each bb In CType(b, Section).Blocks
                    For Each h In MouseDownHandlers
                        RemoveHandler bb.MouseDown, h
                    Next

                    If bb.GetType() = GetType(Section) Then
                        For Each cc As Block In (CType(bb, Section)).Blocks
                            Dim c As UIElement = TryCast(cc, BlockUIContainer)?.Child
                            If c IsNot Nothing AndAlso c.GetType() = GetType(Button) Then
                                For Each h In ClickHandlers
                                    RemoveHandler (CType(c, Button)).Click, h
                                Next
                            End If
                        Next
                    End If
                Next
            End If
        Next
    End Function

    Public Sub AddHandlers()
        ' setDocument(name, content) replaces the shown document, with name used as the title, and
        ' returns Nothing to the script at once.
        CommonAPIGlobals.DynamicScriptManager.SetMethod("setDocument", New Func(Of String, String, String)(Function(name As String, content As String)
                                                                                                              ' document.js runs on a thread of its own (InitScript), so the page is changed on
                                                                                                              ' the page's thread, without waiting there while the script holds the engine.
                                                                                                              Dispatcher.BeginInvoke(New Action(Sub() SetContent(name, content)))
                                                                                                              Return Nothing
                                                                                                          End Function))

        ' getDocument runs on the script's own thread and blocks it until the HTTP fetch in
        ' GetDocument ends. It returns the XAML text, or Nothing.
        CommonAPIGlobals.DynamicScriptManager.SetMethod("getDocument", New Func(Of String, String)(Function(name As String)
                                                                                                      Return GetDocument(name)
                                                                                                  End Function))

        ' setContent(name, title) changes the text of an element held in Objects: a button's
        ' Content, or a paragraph's inlines replaced by one Run. For example, setContent("btnA",
        ' "Go") with a button named btnA sets its caption to Go. An empty name or title changes
        ' nothing.
        CommonAPIGlobals.DynamicScriptManager.SetMethod("setContent", New Func(Of String, String, String)(Function(name As String, title As String)
                                                                                                             If Not String.IsNullOrEmpty(name) Then
                                                                                                                 If String.IsNullOrEmpty(title) Then
                                                                                                                     Return Nothing
                                                                                                                 End If

                                                                                                                 ' The lookup itself is queued on the page's thread,
                                                                                                                 ' so Objects is read there and the script does not
                                                                                                                 ' wait for it.
                                                                                                                 Dispatcher.BeginInvoke(New Action(Sub()
                                                                                                                                                       If Objects.ContainsKey(name) Then
                                                                                                                                                           ' GetType() compares exact types, so a subclass of
                                                                                                                                                           ' Button or Paragraph is not matched.
                                                                                                                                                           If Objects(name).GetType() = GetType(Button) Then
                                                                                                                                                               CType(Objects(name), Button).Content = title
                                                                                                                                                           ElseIf Objects(name).GetType() = GetType(Paragraph) Then
                                                                                                                                                               CType(Objects(name), Paragraph).Inlines.Clear()
                                                                                                                                                               CType(Objects(name), Paragraph).Inlines.Add(New Run(title))
                                                                                                                                                           ElseIf Objects(name).GetType() = GetType(Block) Then
                                                                                                                                                           ElseIf Objects(name).GetType() = GetType(Section) Then
                                                                                                                                                           End If
                                                                                                                                                       End If
                                                                                                                                                   End Sub))
                                                                                                             End If
                                                                                                             Return Nothing
                                                                                                         End Function))

        ' Cleared first so a second pass neither doubles handlers nor makes Objects.Add throw on
        ' names stored by the previous pass.
        Clear()
        ' Only blocks directly inside top-level sections get a MouseDown handler and a name entry;
        ' top-level paragraphs are not wired. A button is found only as the child of a
        ' BlockUIContainer inside a second-level section, as in Section > Section >
        ' BlockUIContainer > Button.
        For Each bb In messageContent.Document.Blocks
            If bb.GetType() = GetType(Section) Then
                For Each cc As Block In (CType(bb, Section)).Blocks
                    ' Each block gets its own delegate, recorded so Clear can remove it.
                    Dim handler As MouseButtonEventHandler = New MouseButtonEventHandler(AddressOf OnClick)
                    AddHandler cc.MouseDown, handler
                    MouseDownHandlers.Add(handler)

                    If Not String.IsNullOrEmpty(cc.Name) Then
                        Objects.Add(cc.Name, cc)
                    End If

                    If cc.GetType() = GetType(Section) Then
                        For Each d As Block In (CType(cc, Section)).Blocks
                            Dim c As UIElement = TryCast(d, BlockUIContainer)?.Child
                            If c IsNot Nothing AndAlso c.GetType() = GetType(Button) Then
                                Dim handler1 As RoutedEventHandler = New RoutedEventHandler(AddressOf OnButtonClick)
                                AddHandler (CType(c, Button)).Click, handler1
                                ClickHandlers.Add(handler1)

                                If Not String.IsNullOrEmpty((CType(c, Button)).Name) Then
                                    Objects.Add((CType(c, Button)).Name, CType(c, Button))
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Passes the sender's Name, looked up late-bound, to the script function test. Any result that
    ''' is not Nothing and not the text null is shown as a notification.
    ''' </summary>
    Public Function OnButtonClick(sender As Object, ByVal e As RoutedEventArgs)
        Dim s = CommonAPIGlobals.DynamicScriptManager.Execute("test", {sender.Name})
        If s IsNot Nothing Then
            If s <> "null" Then
                NotificationsController.Notify(s.ToString(), "Document")
            End If
        End If

        ' Stop followed by Start resets the countdown, so the timeout counts from this click
        ' rather than from construction.
        tmr.Stop()
        tmr.Start()

    End Function

    ''' <summary>
    ''' Same flow as OnButtonClick, for mouse presses on blocks that AddHandlers wired.
    ''' </summary>
    Public Function OnClick(sender As Object, ByVal e As MouseButtonEventArgs)
        Dim s = CommonAPIGlobals.DynamicScriptManager.Execute("test", {sender.Name})
        If s IsNot Nothing Then
            If s <> "null" Then
                NotificationsController.Notify("Document", s.ToString())
            End If
        End If

        tmr.Stop()
        tmr.Start()
    End Function


    Sub New(cmd As Object)
        InitializeComponent()

        ' The configured timeout is read in seconds; a value of 30 returns from the page 30
        ' seconds after construction or after the last handled click.
        tmr.Interval = TimeSpan.FromSeconds(AppConfiguration.GetInstance().InlineNotificationTimeout)
        tmr.Start()
        tmr.IsEnabled = True

        Me.cmd = cmd


        ' The null-conditional call skips reporting when no Owin manager exists; the same holds in
        ' Tick and btnOk_Click.
        CommonAPIGlobals.OwinManager?.UpdateCPCommandStatus(cmd, 100)
    End Sub


    ''' <summary>
    ''' On timeout, reports 400, goes back, then disables the timer. This clears the flag that
    ''' Unloaded copies into tmrWasRunning, so showing the page again does not restart the timer.
    ''' </summary>
    Sub Tick() Handles tmr.Tick

        CommonAPIGlobals.OwinManager?.UpdateCPCommandStatus(cmd, 400)


        Host.GoBack()
        tmr.Stop()
        tmr.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Registers the script methods and wires the current document first, so they exist before the
    ''' script calls them. It then runs src\scripts\document.js from the application base directory
    ''' on a background thread, which does not keep the process alive at exit.
    ''' </summary>
    Sub InitScript()
        AddHandlers()

        Dim fileName = "document.js"
        If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory + "\src\scripts\" + fileName) Then
            Dim script = IO.File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory + "\src\scripts\" + fileName)
            Try
                Dim tr = New Thread(Sub()
                                        Try
                                            ' Script errors are logged here, because an exception
                                            ' left unhandled on this thread would end the process.
                                            CommonAPIGlobals.DynamicScriptManager.Execute("script", {script})
                                        Catch ex As Exception
                                            CommonAPI.Debugger.Log(ex.Message)
                                        End Try
                                    End Sub)

                tr.IsBackground = True
                tr.Start()
            Catch ex As Exception

            End Try
        Else
            ' Without the file, a function test that does nothing is defined, so the
            ' Execute("test") calls made by the click handlers still find a function.
            CommonAPIGlobals.DynamicScriptManager.Execute("script", {"function test(a){}"})
        End If
    End Sub

    ''' <summary>
    ''' Stops the timeout first so Tick cannot also report and navigate back after this 200 report.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        tmr.Stop()
        tmr.IsEnabled = False

        CommonAPIGlobals.OwinManager?.UpdateCPCommandStatus(cmd, 200)

        Host.GoBack()
    End Sub


    ''' <summary>
    ''' Fetches CloudService + "/sdcDocuments/" + docName + ".xaml"; docName "terms" asks for
    ''' .../sdcDocuments/terms.xaml. Only a 200 OK body is returned; any other status or exception
    ''' yields Nothing. The .Result calls block the calling thread until the request finishes.
    ''' </summary>
    Function GetDocument(docName As String) As String


        Try
            If ht Is Nothing Then
                ht = New HttpClient()
            End If

            Dim response = ht.GetAsync(AppConfiguration.GetInstance().CloudService + "/sdcDocuments/" + docName + ".xaml").Result
            If response.StatusCode = Net.HttpStatusCode.OK Then
                Return response.Content.ReadAsStringAsync().Result
            End If

        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Reached on the page thread through setDocument. It fills placeholders, parses the XAML,
    ''' wires hyperlinks, swaps in the document and restarts the script. Any exception is swallowed;
    ''' by then the title may already have changed while the document and script stay as they were.
    ''' </summary>
    Function SetContent(title As String, content As String)
        disclaimerTitle.Content = title
        messageContent.VerticalScrollBarVisibility = ScrollBarVisibility.Auto

        Try
            ' Placeholders are replaced before parsing, so the values become part of the markup;
            ' {uid} inside a Run becomes the configured UID. A value holding < or & makes the text
            ' invalid XML, and the parse below throws.
            content = content.Replace("{uid}", AppConfiguration.GetInstance().UID)
            content = content.Replace("{companyId}", CommonAPIGlobals.SmartCardManager.cardInfo.Name)
            content = content.Replace("{location}", CommonAPIGlobals.SmartCardManager.cardInfo.Location)
            content = content.Replace("{address}", CommonAPIGlobals.SmartCardManager.cardInfo.Address)
            content = content.Replace("{tin}", CommonAPIGlobals.SmartCardManager.cardInfo.Tin)

            ' Parsing as XML first checks that the text is well-formed. Reading NavigateUri throws
            ' for a Hyperlink without that attribute, which ends SetContent through the catch.
            Dim xDoc = XDocument.Parse(content)

            Dim query = From e In xDoc.Descendants Where e.Name.LocalName = "Hyperlink"
            For Each e In query
                Console.WriteLine(e.Attribute("NavigateUri").Value)
            Next

            ' Only a FlowDocument root is shown. Any other root keeps the old document, but
            ' InitScript still runs.
            Dim o = XamlReader.Parse(content)
            If o.GetType() = GetType(FlowDocument) Then
                ' Hyperlinks are wired at three depths: directly in a top-level paragraph,
                ' directly in a paragraph inside a top-level section, and inside a Span within
                ' such a paragraph. Links placed anywhere else get no handler.
                For Each b As Block In o.Blocks
                    If TypeOf b Is Paragraph Then
                        For Each i As Inline In CType(b, Paragraph).Inlines
                            If TypeOf i Is Hyperlink Then
                                Dim h = CType(i, Hyperlink)
                                AddHandler h.RequestNavigate, AddressOf Hyperlink_RequestNavigate
                            End If
                        Next
                    Else
                        Dim s = TryCast(b, Section)
                        ' A top-level block that is not a Section gives an empty sequence, so the
                        ' inner loop is skipped.
                        For Each bb As Block In If(s?.Blocks, Enumerable.Empty(Of Block)())
                            Debug.WriteLine(bb.GetType().ToString)
                            If TypeOf bb Is Paragraph Then
                                For Each i As Inline In CType(bb, Paragraph).Inlines
                                    If TypeOf i Is Hyperlink Then
                                        Dim h = CType(i, Hyperlink)
                                        AddHandler h.RequestNavigate, AddressOf Hyperlink_RequestNavigate
                                    End If

                                    If TypeOf i Is Run Then
                                        Dim r = CType(i, Run)
                                    End If

                                    If TypeOf i Is Span Then
                                        Dim r = CType(i, Span)
                                        For Each ii As Inline In r.Inlines
                                            If ii.GetType() = GetType(Hyperlink) Then
                                                Dim h = CType(ii, Hyperlink)

                                                AddHandler h.RequestNavigate, AddressOf Hyperlink_RequestNavigate
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next

                        Dim c As BlockUIContainer = TryCast(b, BlockUIContainer)
                        If c IsNot Nothing Then

                        End If
                    End If
                Next

                ' Assigned before InitScript so AddHandlers walks the new blocks rather than the
                ' old ones.
                messageContent.Document = o
            End If

            InitScript()
        Catch ex As Exception

        End Try

    End Function


    ''' <summary>
    ''' Opens the link's absolute URI with the shell's default handler. Setting Handled stops the
    ''' event from routing further up.
    ''' </summary>
    Private Sub Hyperlink_RequestNavigate(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        Process.Start(e.Uri.AbsoluteUri)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Depth-first search that checks each child before descending into it and only then moves to
    ''' the next sibling. It returns the first descendant of type T, or Nothing when none is found.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        Dim i = 0
        While i <= VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            If TypeOf child Is T Then
                Return CType(child, T)
            Else
                Dim result = FindVisualChild(Of T)(child)
                If result IsNot Nothing Then
                    Return result
                End If
            End If

            i += 1
        End While

    End Function

    Sub OnRequestNavigate(ByVal a As Object, ByVal b As Object)
    End Sub

    Public Function SendCommand(Of Z, R)(command As String, value As Z) As R Implements DynamicScriptManager.IPageConnector(Of DocumentView).SendCommand

    End Function

    Public Function SendCommand(Of Z, R)(command As String, ParamArray args As Z()) As R Implements DynamicScriptManager.IPageConnector(Of DocumentView).SendCommand

    End Function

    Public Function GoBack() Implements DynamicScriptManager.IPageConnector(Of DocumentView).GoBack

    End Function

    Public Function GoForward() Implements DynamicScriptManager.IPageConnector(Of DocumentView).GoForward

    End Function


    ' A page left by other navigation stops its timeout, which would go back from the page shown
    ' then, and starts it again when it is shown again.
    Private Sub DocumentView_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        If tmrWasRunning Then tmr.Start()
    End Sub

    ''' <summary>
    ''' Removes the three script methods so script calls no longer reach a page that is not shown.
    ''' They come back only when AddHandlers runs again.
    ''' </summary>
    Private Sub DocumentView_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Unloaded
        ' Recorded before Stop, since Stop clears IsEnabled.
        tmrWasRunning = tmr.IsEnabled
        tmr.Stop()
        CommonAPIGlobals.DynamicScriptManager.SetMethod("setContent", Nothing)
        CommonAPIGlobals.DynamicScriptManager.SetMethod("setDocument", Nothing)
        CommonAPIGlobals.DynamicScriptManager.SetMethod("getDocument", Nothing)
    End Sub

End Class
