Imports CommonAPI.Management

Public Class CloudTests
    Implements IDisposable

    Private ReadOnly server As New UpdateServer.Server

    Public Sub New()
        server.AddUser("updater", "s3cret")
        server.Start()
        UpdaterGlobals.URL_WEB = server.Url
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Stop()
    End Sub

    <Fact>
    Public Sub SignsInAndListsTheClientsFiles()
        server.AddFile("7", "Shop", "1.0.0", "Shop", "data.zip", New Byte() {1, 2, 3})
        Dim cloud As New CloudManager
        Dim signedIn As New Threading.Tasks.TaskCompletionSource(Of CloudManager.CloudTransactionStatus)
        AddHandler cloud.OnAuthorizeComplete, Sub(t, s) signedIn.TrySetResult(s)
        cloud.AuthorizeEx("updater", "s3cret", "7")
        Assert.True(signedIn.Task.Wait(10000))
        Assert.Equal(CloudManager.CloudTransactionStatus.OK, signedIn.Task.Result)
        Assert.True(CloudManager.ValidateToken(CloudManager.Token))

        Dim listed As New Threading.Tasks.TaskCompletionSource(Of List(Of CloudFile))
        AddHandler cloud.OnCheckUpdateComplete, Sub(s, e) listed.TrySetResult(e)
        cloud.checkUpdates("7", "Shop")
        Assert.True(listed.Task.Wait(10000))
        Assert.Equal("/7/Shop/1.0.0/data.zip", listed.Task.Result.Single().FileName)
    End Sub

End Class
