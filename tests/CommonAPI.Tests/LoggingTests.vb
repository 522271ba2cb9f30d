Imports System.Collections
Imports System.IO.Pipes
Imports CommonAPI.Management

Public Class LoggingTests

    <Fact>
    Public Sub LogLinesReachListenersOnTheirChannelAndTheLogFile()
        Dim heard As New Concurrent.ConcurrentBag(Of String)
        ' The handler gets the formatted line and its channel. A ConcurrentBag tolerates the event
        ' being raised from other threads.
        Dim listener As Debugger.LoggedEventHandler = Sub(e, channel) heard.Add(channel & "|" & e)
        AddHandler Debugger.Logged, listener
        Try
            ' The arguments fill the format as String.Format does, so this line becomes "Copied 3
            ' of 10". The " >> " in the expected endings shows that a prefix comes before the
            ' text.
            Debugger.Log("Copied {0} of {1}", "3", "10")
            Debugger.DevLog("only for developers")
            ' A non-string argument is logged through its text, here the Uri's absolute form.
            Debugger.Log(New Uri("http://till.local/"))
        Finally
            ' Removal in Finally keeps the Shared Logged event from holding this test's handler
            ' when a Log call throws.
            RemoveHandler Debugger.Logged, listener
        End Try
        Assert.Contains(heard, Function(l) l.StartsWith("public|") AndAlso l.EndsWith(" >> Copied 3 of 10"))
        Assert.Contains(heard, Function(l) l.StartsWith("public|") AndAlso l.EndsWith(" >> http://till.local/"))
        Assert.Contains(heard, Function(l) l.StartsWith("private|") AndAlso l.EndsWith(" >> only for developers"))

        Dim mark = Guid.NewGuid().ToString()
        Debugger.LogToFile(mark)

        ' The daily file name joins the base directory, "logs\Debug_", the app domain name with
        ' dots turned into underscores, and today's date as MM_dd_yyyy. A domain "a.b" gives
        ' logs\Debug_a_b_<date>.txt.
        Dim logFile = CommonAPI.FileSystem.FileServices.GetBaseDirectory() & "logs\Debug_" & AppDomain.CurrentDomain.FriendlyName.Replace(".", "_") & "_" & Now.ToString("MM_dd_yyyy") & ".txt"
        ' The file is read right after LogToFile without waiting, unlike the timer-flushed lines
        ' of the next test.
        Assert.Contains(mark, File.ReadAllText(logFile))
    End Sub

    ''' <summary>A log buffer that, once, has another thread log a line while the flush copies it.</summary>
    Private Class BufferLoggedToWhileCopied
        Inherits List(Of String)
        Implements ICollection(Of String)

        ''' <summary>
        ''' Line is the text to log once from another thread. It is cleared before that thread
        ''' starts, so a later CopyTo logs nothing more.
        ''' </summary>
        Public Property Line As String

        ''' <summary>
        ''' Shadows with Implements binds ICollection(Of String).CopyTo to this method. Code that
        ''' copies the buffer through the interface, as ToList and ToArray do, therefore reaches it,
        ''' and the real copy is still made first.
        ''' </summary>
        Public Shadows Sub CopyTo(array() As String, arrayIndex As Integer) Implements ICollection(Of String).CopyTo
            MyBase.CopyTo(array, arrayIndex)
            If Line Is Nothing Then Return
            Dim text = Line
            Line = Nothing
            Dim other As New Threading.Thread(Sub() Debugger.Log(text))
            other.Start()
            ' A Log that waits for the flush to let go of the buffer is not waited for.
            other.Join(200)
        End Sub
    End Class

    <Fact>
    Public Sub LineLoggedWhileTheTimerFlushesReachesTheLogFileWithTheNextFlush()
        Dim mark = Guid.NewGuid().ToString("N")
        Dim buffer As New BufferLoggedToWhileCopied With {.Line = mark & " during the flush"}
        ' The pending entries are carried over so that swapping the buffer loses no lines. The
        ' timer's next flush then copies through the CopyTo above.
        buffer.AddRange(Debugger._tempLog.ToList())
        Debugger._tempLog = buffer
        Debugger.Log(mark & " before the flush")

        Dim logFile = CommonAPI.FileSystem.FileServices.GetBaseDirectory() & "logs\Debug_" & AppDomain.CurrentDomain.FriendlyName.Replace(".", "_") & "_" & Now.ToString("MM_dd_yyyy") & ".txt"
        ' This stays empty until the file exists, so a run that never sees both lines fails on the
        ' assertion with whatever it found.
        Dim written As String() = {}
        ' The timer flushes every five seconds.
        For wait = 1 To 12
            ' Twelve one-second polls cover more than two flush periods. The line logged during a
            ' flush can only arrive with the flush after it.
            Threading.Thread.Sleep(1000)
            ' The first flush makes the file; shared for writing, so that the timer can go on appending.
            If Not File.Exists(logFile) Then Continue For
            Using reader As New StreamReader(New FileStream(logFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                ' Only lines holding this run's mark count, so entries from other tests in the
                ' same daily file don't interfere.
                written = reader.ReadToEnd().Split({vbLf}, StringSplitOptions.None).Where(Function(l) l.Contains(mark)).ToArray()
            End Using
            If written.Length = 2 Then Exit For
        Next
        ' Cutting after the mark drops the timestamp prefix. The comparison also fixes the order:
        ' the line logged before must come first.
        Assert.Equal({" before the flush", " during the flush"}, written.Select(Function(l) l.Substring(l.IndexOf(mark) + mark.Length)))
    End Sub

    <Fact>
    Public Sub LatestNLogFileIsFoundThroughTheConfigsFileTarget()
        Dim dir = NewDir()
        Dim config = Path.Combine(dir, "NLog.config")
        ' NLog renders ${shortdate} as yyyy-MM-dd, so the file written next is the one this target
        ' names for today.
        File.WriteAllText(config, "<nlog xmlns=""http://www.nlog-project.org/schemas/NLog.xsd""><targets><target name=""file"" type=""File"" fileName=""" & Path.Combine(dir, "till-${shortdate}.log") & """/></targets></nlog>")
        File.WriteAllText(Path.Combine(dir, "till-" & Now.ToString("yyyy-MM-dd") & ".log"), "started")
        Dim nlog As New CommonAPI.Configuration.NLogConfig

        Assert.Equal("started", nlog.GetLatestLog(config))
        ' A config file that doesn't exist gives an empty string rather than an exception.
        Assert.Equal("", nlog.GetLatestLog(Path.Combine(dir, "missing.config")))
    End Sub

    <Fact>
    Public Sub PipeMessagesKeepDistinctIDsAfterASentOneIsTakenOff()
        ' PipeServer is internal to CommonAPI: its queues are reached through reflection.
        Dim pipe = GetType(Debugger).Assembly.GetType("CommonAPI.PipeServer")
        ' Both fields are Shared, so GetValue takes Nothing as its instance.
        Dim queue = CType(pipe.GetField("dataToSend").GetValue(Nothing), IList)
        Dim sent = CType(pipe.GetField("sentData").GetValue(Nothing), IList)
        Debugger.pushToPipe("copying")
        Debugger.pushToPipe("copied")
        ' The earlier of the two messages just pushed gets Status 1 and is added to sentData. The
        ' ID chosen by the next push must not repeat any ID still in the queue.
        Dim received = queue(queue.Count - 2)
        received.Status = 1
        sent.Add(received)

        Debugger.pushToPipe("done")

        Dim ids = queue.Cast(Of Object).Select(Function(d) CInt(d.ID)).ToList()
        ' ID is read by late binding because the message type is internal. A repeated ID makes
        ' Distinct shorter than the list.
        Assert.Equal(ids.Count, ids.Distinct().Count())
    End Sub

    ' Under Mono a pipe is a Unix socket whose listener takes a client while the server still
    ' serves the one before (on Windows Connect waits for the next instance); when the server then
    ' closes that instance, the waiting client is reset before it got anything, and connects again.
    Private Shared Function ConnectAndRead(deadline As Date) As String()
        Do
            Using client As New NamedPipeClientStream(".", "Test")
                ' Connect waits up to five seconds for the server.
                client.Connect(5000)
                Dim reader As New StreamReader(client)
                Dim first As String
                Try
                    first = reader.ReadLine()
                Catch ex As IOException When Now < deadline
                    Continue Do
                End Try
                ' The second line is read only after the first succeeded, and an error there is
                ' not retried.
                Return {first, reader.ReadLine()}
            End Using
        Loop
    End Function

    <Fact>
    Public Sub PipeServerSendsTheTimeAndSyncToEachClient()
        ' The clients below connect to the pipe "Test", which testPipes must be serving.
        Debugging.Pipes.testPipes()
        ' Many clients one after another: a server that took a stack frame for each (some 700 bytes
        ' under Mono) would overflow an 8 MB thread stack.
        For Each round In Enumerable.Range(1, 15000)
            ' Each round gets its own five-second deadline for reconnects.
            Dim lines = ConnectAndRead(Now.AddSeconds(5))
            ' The first line only has to parse as a date and time. The New Date is just the target
            ' TryParse writes to.
            Assert.True(Date.TryParse(lines(0), New Date))
            Assert.Equal("SYNC", lines(1))
        Next
    End Sub

    <Fact>
    Public Sub StateFileKeepsTheServerAddressesAndClient()
        AppFolder()
        UpdaterGlobals.URL_WEB = "http://127.0.0.1:5080"
        UpdaterGlobals.URL_FTP = "ftp://127.0.0.1:2121/files"
        GlobalConfiguration.ClientCode = JALTAVELClients.ClientCodes.Expo
        Assert.True(GlobalConfiguration.saveStateFile())
        ' With AppState cleared, the values checked below can only come from loading the file.
        GlobalConfiguration.AppState = Nothing

        Assert.True(GlobalConfiguration.loadStateFile())

        Dim st = GlobalConfiguration.AppState
        ' The client code Expo is stored as "137".
        Assert.Equal({"http://127.0.0.1:5080", "ftp://127.0.0.1:2121/files", "137"}, {st.serverURL, st.ftpServerUrl, st.clientCode})
    End Sub

    <Fact>
    Public Sub GlobalsRepositoryExportsAndImportsIgnoringProjectAndKeyCase()
        AppFolder()
        Dim gm As New GlobalsManager
        gm.SetGlobal("137", "Shop", "Host", "db.local")
        ' The same project and key in other casing overwrite the first entry, so "db.main" is the
        ' value kept.
        gm.SetGlobal("137", "SHOP", "host", "db.main")
        gm.Export()
        ' Clear empties memory, so Import is the only source of the values checked below.
        gm.Clear()

        gm.Import()

        Assert.Equal("db.main", gm.GetGlobal("137", "shop", "HOST"))
        ' Another client code gives Nothing rather than the value stored for 137.
        Assert.Null(gm.GetGlobal("138", "shop", "host"))
    End Sub

    <Fact>
    Public Sub ProjectStructureIsCreatedInTheWorkingFolder()
        Dim dir = NewDir()
        ' ValidateStructure works relative to the current directory, so the folders it makes land
        ' in this fresh folder.
        Environment.CurrentDirectory = dir

        Utility.ProjectValidator.ValidateStructure()

        Assert.True(Directory.Exists(Path.Combine(dir, "files", "downloads")))
        Assert.True(Directory.Exists(Path.Combine(dir, "files", "extracted")))
        Assert.True(Directory.Exists(Path.Combine(dir, "data")))
    End Sub

    <Fact>
    Public Sub LocalIPv4AddressIsOneOfTheHostsAddresses()
        Dim ip = NetworkManager.GetLocalIPAddress()
        Assert.Equal(Net.Sockets.AddressFamily.InterNetwork, Net.IPAddress.Parse(ip).AddressFamily)
        ' The chosen address must be IPv4 and also one of the host's own addresses.
        Assert.Contains(ip, NetworkManager.GetIpAddressList())
    End Sub

End Class
