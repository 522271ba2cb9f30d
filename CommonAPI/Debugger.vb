Imports System
Imports System.Timers
Imports CommonAPI.FileSystem
Public Class Debugger


    Public Class AssemblyResolver


        Public Shared Function LoadFromSameFolder(sender As Object, args As ResolveEventArgs) As System.Reflection.Assembly
            ' When BaseDirectory ends with a separator, GetDirectoryName only trims that
            ' separator, so this is the base folder itself.
            Dim folderPath As String = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)
            Dim assemblyPath As String = System.IO.Path.Combine(folderPath & "\dlls\", New System.Reflection.AssemblyName(args.Name).Name & ".dll")
            If System.IO.File.Exists(assemblyPath) = False Then Return Nothing
            Return System.Reflection.Assembly.LoadFrom(assemblyPath)
        End Function

    End Class

    Public Shared Property WriteTo
    Public Shared Event Logged(e As String, channel As String)

    Public Shared Property publicLog As List(Of String) = New List(Of String)
    Public Shared Property privateLog As List(Of String) = New List(Of String)

    Public Shared Property _tempLog As List(Of String) = New List(Of String)
    Private Shared Property _logToFlush As List(Of String) = New List(Of String)

    Public Sub AttachDebugger()
        System.Diagnostics.Debugger.Launch()
    End Sub

    Private Shared Property nextSaveAt As Integer = 0

    ''' <summary>
    ''' Taken by Log to add an entry and by the flush to copy and clear the buffer.
    ''' </summary>
    Private Shared ReadOnly logLock As New Object

    Private Shared WithEvents tmr As Timer = New Timer

    Private Property LogDataToFlush As String

    ''' <summary>
    ''' Every new instance resets the shared timer, so all instances share one 5000 ms flush cycle.
    ''' </summary>
    Public Sub New()
        tmr.Interval = 5000
        tmr.Enabled = True

    End Sub

    Public Sub LogDebug(e As String)
        Log(e)
    End Sub

    Public Sub LogDebug(e As Object)
        Log(Convert.ToString(e))
    End Sub

    Public Sub LogDebug(e As Integer)
        Log(CStr(e))
    End Sub

    Public Sub LogDebug(e As Decimal)
        Log(CStr(e))
    End Sub
    ''' <summary>
    ''' Goes only to privateLog and the "private" event, never to _tempLog, so these entries are
    ''' never written to the log file. With no arguments, e is used verbatim and any braces in it
    ''' are not parsed as placeholders.
    ''' </summary>
    Public Shared Sub DevLog(e As String, ParamArray a As String())
        If (a.Length > 0) Then
            privateLog.Add(Now.ToString & " >> " & String.Format(e, a))
            System.Diagnostics.Debug.WriteLine(String.Format(e, a))
            RaiseEvent Logged(Now.ToString & " >> " & String.Format(e, a), "private")
        Else
            privateLog.Add(Now.ToString & " >> " & e)
            System.Diagnostics.Debug.WriteLine(e)

            RaiseEvent Logged(Now.ToString & " >> " & e, "private")
        End If

    End Sub

    ''' <summary>
    ''' Placeholders are filled from a, e.g. Log("Copied {0} of {1}", "3", "10") gives "Copied 3 of
    ''' 10". A placeholder index beyond a.Length makes String.Format throw FormatException.
    ''' </summary>
    Public Shared Sub Log(e As String, ParamArray a As String())
        Log(String.Format(e, a))
    End Sub

    Public Shared Sub Log(e As Object)
        Log(Convert.ToString(e))
    End Sub

    ''' <summary>
    ''' Only _tempLog is drained to disk; publicLog and privateLog keep every entry in memory. The
    ''' timer is restarted here so a stopped timer resumes on the next entry.
    ''' </summary>
    Public Shared Sub Log(e As String)
        SyncLock logLock
            publicLog.Add(Now.ToString & " >> " & e)
            privateLog.Add(Now.ToString & " >> " & e)
            _tempLog.Add(Now.ToString & " >> " & e)
        End SyncLock
        If tmr.Enabled = False Then
            tmr.Interval = 5000
            tmr.Enabled = True
            tmr.Start()
        End If
        System.Diagnostics.Debug.WriteLine(e)
        RaiseEvent Logged(Now.ToString & " >> " & e, "public")
    End Sub

    ''' <summary>
    ''' Removes from dataToSend every item whose ID matches a sentData entry with Status 1. All of
    ''' sentData is then cleared, whatever the status. The new STATUS message takes one more than
    ''' the highest ID still queued as its ID, e.g. 5 when items 1 and 4 remain, and 0 when none do.
    ''' </summary>
    Public Shared Sub pushToPipe(e As String)
        Dim removableData As List(Of PipeServer.PipeData) = New List(Of PipeServer.PipeData)
        For Each item As PipeServer.PipeData In PipeServer.sentData
            If item.Status = 1 Then 'Sent and recieved
                removableData.Add(item)
            End If
        Next

        For Each item As PipeServer.PipeData In removableData
            item.Status = 0
            Dim notRequiredData As PipeServer.PipeData = Nothing
            ' If several items share an ID, only the last match is removed.
            For Each queuedItem As PipeServer.PipeData In PipeServer.dataToSend
                If item.ID = queuedItem.ID Then
                    notRequiredData = queuedItem
                End If
            Next
            If Not notRequiredData Is Nothing Then
                PipeServer.dataToSend.Remove(notRequiredData)
            End If
        Next
        PipeServer.sentData.Clear()
        PipeServer.dataToSend.Add(New PipeServer.PipeData(PipeServer.NextID(), e, PipeServer.Deployment.CommandsEnum.STATUS))
    End Sub

    ''' <summary>
    ''' Returns True when the logs folder exists or could be created. Exceptions from
    ''' CreateDirectory are not caught here.
    ''' </summary>
    Public Shared Function checkFolder()
        If (IO.Directory.Exists(FileServices.GetBaseDirectory & "logs\") = True) Then
            Return True
        Else
            IO.Directory.CreateDirectory(FileServices.GetBaseDirectory & "logs\")
            If (IO.Directory.Exists(FileServices.GetBaseDirectory & "logs\") = True) Then
                Return True
            Else
                Return False
            End If

        End If
    End Function

    Public Shared Sub LogError(e As String)

    End Sub

    Private fileWriterThreads As List(Of Threading.Thread) = New List(Of Threading.Thread)

    Private Shared Property isFlushing As Boolean = False

    ''' <summary>
    ''' Returns True if any tracked thread is still alive. When none is, the list is cleared.
    ''' </summary>
    Private Function isFlushingToDisk() As Boolean
        Dim returnValue As Boolean = False
        If fileWriterThreads.Count > 0 Then
            For Each thr As System.Threading.Thread In fileWriterThreads
                If Not thr Is Nothing Then
                    If thr.IsAlive Then
                        returnValue = True
                    Else

                    End If
                End If
            Next
        End If
        If returnValue = False Then fileWriterThreads.Clear()
        Return returnValue
    End Function

    Public Sub flushToFile()
        If isFlushingToDisk() = True Then Exit Sub
        ' The writer gets a copy of its own, as the timer clears _logToFlush.
        Dim lines As List(Of String)
        SyncLock logLock
            lines = _logToFlush.ToList
        End SyncLock
        Dim thrdStart As New System.Threading.ThreadStart(Sub()
                                                              If checkFolder() Then IO.File.AppendAllLines(FileServices.GetBaseDirectory & "logs\Debug_" & Now.ToString("MM_dd_yyyy") & ".txt", lines)
                                                          End Sub)
        Dim thr As New System.Threading.Thread(thrdStart)
        thr.IsBackground = True
        fileWriterThreads.Add(thr)
        thr.Start()
    End Sub

    ''' <summary>
    ''' The file name is built from the app-domain name with dots replaced. For example,
    ''' "Deploy.exe" gives logs\Debug_Deploy_exe_MM_dd_yyyy.txt. Write errors are swallowed so
    ''' logging never throws from the append.
    ''' </summary>
    Public Shared Sub LogToFile(e As String)
        If checkFolder() Then
            Try
                IO.File.AppendAllText(FileServices.GetBaseDirectory & "logs\Debug_" & System.AppDomain.CurrentDomain.FriendlyName.Replace(".", "_") & "_" & Now.ToString("MM_dd_yyyy") & ".txt", e)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on pool threads, so calls can overlap. isFlushing, tested
    ''' and set under logLock, makes a call that overlaps a running flush return at once.
    ''' </summary>
    Private Shared Sub tmr_Elapsed(sender As Object, e As ElapsedEventArgs) Handles tmr.Elapsed
        If isFlushing = True Then Exit Sub
        If _tempLog.Count > 0 Then
            SyncLock logLock
                If isFlushing = True Then Exit Sub
                ' ToList copies the entries, so clearing _tempLog leaves the snapshot intact and
                ' new entries, which wait for the lock, go to the emptied buffer.
                _logToFlush = _tempLog.ToList
                _tempLog.Clear()
                isFlushing = True
            End SyncLock

            Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder
            Dim aD As String = ""
            For Each item As String In _logToFlush
                sb.AppendLine(item)
            Next
            LogToFile(sb.ToString)
            SyncLock logLock
                _logToFlush.Clear()
                isFlushing = False
            End SyncLock
        End If
    End Sub

End Class
