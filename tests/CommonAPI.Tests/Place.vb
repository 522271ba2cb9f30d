''' <summary>Folders for the tests: a fresh temp folder, and the program's own folder as its working directory.</summary>
Module Place
    Function NewDir() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "capi-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>Works from the base directory with its data folder, as the programs run.</summary>
    Function AppFolder() As String
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Environment.CurrentDirectory = dir
        Directory.CreateDirectory(Path.Combine(dir, "data"))
        ' The runner's app domain has no trailing separator on its base directory, and the code
        ' appends "data\..." to it: that folder must exist too.
        Directory.CreateDirectory(dir & "data")
        Return dir
    End Function

    ''' <summary>Signs in to the update cloud as a caller does and gives the answer's status.</summary>
    Function SignIn(cloud As CommonAPI.Management.CloudManager, user As String, password As String, client As String) As CommonAPI.Management.CloudManager.CloudTransactionStatus
        Dim signedIn As New Threading.Tasks.TaskCompletionSource(Of CommonAPI.Management.CloudManager.CloudTransactionStatus)
        AddHandler cloud.OnAuthorizeComplete, Sub(t, s) signedIn.TrySetResult(s)
        cloud.AuthorizeEx(user, password, client)
        Assert.True(signedIn.Task.Wait(30000), "no answer")
        Return signedIn.Task.Result
    End Function

    ''' <summary>Waits up to five seconds for a call made without an answer event to reach the stand-in.</summary>
    Sub WaitFor(reached As Func(Of Boolean))
        For i = 1 To 50
            If reached() Then Return
            Threading.Thread.Sleep(100)
        Next
    End Sub
End Module
