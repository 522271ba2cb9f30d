' Downloads one URL to a local file, streaming the response body in 8 KB chunks and raising
' ProgressChanged after each chunk, then DownloadCompleted once the file is closed. StartDownload
' is the only entry point: it sends the request and passes the response to
' DownloadFileFromHttpResponseMessage, which checks the status and hands the body stream to
' ProcessContentStream for the copy loop. The HttpClient is kept in a field so Dispose can release
' it, and Dispose does nothing if no download was started.
Imports System.Net.Http
Imports System.Threading
Imports CommonAPI.Management
''' <summary>
''' Provides a task-based asynchronous method to download a file.
''' </summary>
Public Class HttpClientDownloadWithProgress
    Implements IDisposable

    ''' <summary>
    ''' Size and percentage are Nothing when the server sends no Content-Length.
    ''' </summary>
    Public Delegate Sub ProgressChangedHandler(totalFileSize As Long?, totalBytesDownloaded As Long, progressPercentage As Double?)
    Public Delegate Sub DownloadCompletedEventHandler(e As CloudManager.CloudTransactionStatus, b As Single)

    Public Event ProgressChanged As ProgressChangedHandler
    Public Event DownloadCompleted As DownloadCompletedEventHandler

    Private ReadOnly _downloadUrl As String
    Private ReadOnly _destinationFilePath As String

    Private _httpClient As HttpClient

    Public Sub New(downloadUrl As String, destinationFilePath As String)
        _downloadUrl = downloadUrl
        _destinationFilePath = destinationFilePath
    End Sub

    Private Sub TriggerProgressChanged(totalDownloadSize As Long?, totalBytesRead As Long)
        Dim progressPercentage As Double? = Nothing
        ' The percentage is rounded to two places, so 4096 bytes of 10000 gives 40.96.
        If totalDownloadSize.HasValue Then progressPercentage = Math.Round((totalBytesRead / CType(totalDownloadSize.Value, Double)) * 100, 2)
        RaiseEvent ProgressChanged(totalDownloadSize, totalBytesRead, progressPercentage)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _httpClient?.Dispose()
    End Sub

    Public Async Function StartDownload() As Task

        ' Each call makes a new client and replaces the field, so Dispose releases only the latest
        ' one; the one-day timeout lets very large files finish.
        _httpClient = New HttpClient With {.Timeout = TimeSpan.FromDays(1)}

        ' ResponseHeadersRead returns once the headers arrive, so the body is streamed in chunks
        ' rather than buffered whole in memory.
        Using response As HttpResponseMessage = Await _httpClient.GetAsync(_downloadUrl, HttpCompletionOption.ResponseHeadersRead)
            Await DownloadFileFromHttpResponseMessage(response)
        End Using

    End Function

    Private Async Function DownloadFileFromHttpResponseMessage(response As HttpResponseMessage) As Task

        ' A non-success status throws here, before the destination file is opened, so an existing
        ' file is left untouched.
        response.EnsureSuccessStatusCode()

        Dim totalBytes As Long? = response.Content.Headers.ContentLength

        Debugger.Log("Download starting...")

        Using contentStream As System.IO.Stream = Await response.Content.ReadAsStreamAsync()
            Await ProcessContentStream(totalBytes, contentStream)
        End Using
    End Function

    Private Async Function ProcessContentStream(totalDownloadSize As Long?, contentStream As System.IO.Stream) As Task

        Dim totalBytesRead As Long = 0L
        Dim readCount As Long = 0L
        Dim buffer(8192 - 1) As Byte
        Dim isMoreToRead As Boolean = True

        Debugger.Log("Download ready...")

        Debugger.Log("Mapping to local file @ " + _destinationFilePath)

        ' FileMode.Create overwrites any existing file, FileShare.None locks it during the copy,
        ' and the final True asks for asynchronous I/O.
        Using fileStream As New System.IO.FileStream(_destinationFilePath, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 8192, True)

            Do
                Dim bytesRead As Integer = Await contentStream.ReadAsync(buffer, 0, buffer.Length)

                ' A zero-byte read marks the end of the stream; progress is reported once more
                ' with the final total, and Continue Do jumps to the loop test, which now exits.
                If bytesRead = 0 Then
                    isMoreToRead = False
                    TriggerProgressChanged(totalDownloadSize, totalBytesRead)
                    Continue Do
                End If

                Await fileStream.WriteAsync(buffer, 0, bytesRead)

                totalBytesRead += bytesRead
                readCount += 1

                TriggerProgressChanged(totalDownloadSize, totalBytesRead)
            Loop While isMoreToRead

        End Using

        ' DownloadCompleted is raised about two seconds after the file is closed.
        Dim totalHttpRequestTimer As New CancellationTokenSource(15000)

        Try
            Await Task.Delay(2000, totalHttpRequestTimer.Token)
        Catch ex As Exception
            Debugger.Log("Download complete... ")
        End Try

        totalHttpRequestTimer.Cancel()

        RaiseEvent DownloadCompleted(CloudManager.CloudTransactionStatus.OK, 1.0F)

        Debugger.Log("Download complete... ")
    End Function
End Class
