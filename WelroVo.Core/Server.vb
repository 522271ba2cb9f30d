Imports System.Net
Imports System.Threading

Namespace Global.WelroVo.WebServer

    ''' <summary>
    ''' A small HTTP server. Each request is raised as request, then answered by
    ''' _externalPageHandler for a GET and by _externalHandler otherwise; no handler or no answer
    ''' gives 404.
    ''' </summary>
    Public Class Server

        ''' <summary>
        ''' Raised on a thread-pool thread before either handler runs, with the body already read in
        ''' full as UTF-8.
        ''' </summary>
        Public Event request(method As String, url As String, body As String)
        Public Delegate Function requestHandler(url As String, body As String) As String
        Public Delegate Function requestPageHandler(url As String) As String

        ''' <summary>
        ''' Both handlers are read anew for each request, so one set or swapped while serving
        ''' applies from the next request.
        ''' </summary>
        Public _externalHandler As requestHandler
        Public _externalPageHandler As requestPageHandler

        Private listener As HttpListener
        Private listenThread As Thread

        Public ReadOnly Property IsListening As Boolean
            Get
                Return listener IsNot Nothing AndAlso listener.IsListening
            End Get
        End Property

        Public Sub Start(prefix As String)
            listener = New HttpListener()
            listener.Prefixes.Add(prefix)
            listener.Start()
            ' The local copy ties the thread to this listener, so a later Start or Stop that
            ' reassigns the field does not change the one its loop watches.
            Dim l = listener
            ' As a background thread it does not keep the process alive when the program exits.
            listenThread = New Thread(Sub() Listen(l)) With {.IsBackground = True}
            listenThread.Start()
        End Sub

        Public Sub [Stop]()
            If listener Is Nothing Then Return
            ' Stop ends IsListening, and with it Listen's loop (under Mono, Close alone leaves it True).
            If listener.IsListening Then
                listener.Stop()
                listenThread.Join()
            End If
            listener.Close()
            listener = Nothing
        End Sub

        Private Sub Listen(l As HttpListener)
            While l.IsListening
                Try
                    ' GetContext blocks until a request arrives; each request is answered on the
                    ' thread pool, so a slow handler does not hold up the next.
                    Dim ctx = l.GetContext()
                    ThreadPool.QueueUserWorkItem(Sub() Answer(ctx))
                Catch ex As Exception
                    ' The listener was closed.
                End Try
            End While
        End Sub

        Private Sub Answer(ctx As HttpListenerContext)
            Try
                Dim body As String
                Using reader As New StreamReader(ctx.Request.InputStream, Text.Encoding.UTF8)
                    body = reader.ReadToEnd()
                End Using
                Dim url = ctx.Request.RawUrl
                RaiseEvent request(ctx.Request.HttpMethod, url, body)
                ' Nothing stays the marker for 404, so a handler that returns "" gives 200 with an
                ' empty body.
                Dim answer As String = Nothing
                If ctx.Request.HttpMethod = "GET" Then
                    If _externalPageHandler IsNot Nothing Then answer = _externalPageHandler(url)
                ElseIf _externalHandler IsNot Nothing Then
                    answer = _externalHandler(url, body)
                End If
                ctx.Response.StatusCode = If(answer Is Nothing, 404, 200)
                Dim bytes = Text.Encoding.UTF8.GetBytes(If(answer, ""))
                ' The content type follows the method alone: GET answers are sent as HTML, all
                ' others as JSON.
                ctx.Response.ContentType = If(ctx.Request.HttpMethod = "GET", "text/html", "application/json") & "; charset=utf-8"
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            Catch ex As Exception
                CommonAPI.Debugger.Log("Error while answering a request: " & ex.Message)
                ctx.Response.StatusCode = 500
            Finally
                ' Closing in Finally sends the response and frees the context on success and
                ' failure alike.
                ctx.Response.Close()
            End Try
        End Sub

    End Class

End Namespace
