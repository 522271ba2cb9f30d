Imports System.Net
Imports System.Net.Sockets
Imports CommonAPI.Data
Imports CommonAPI.Models.Configuration

Public Class DataTests

    ''' <summary>
    ''' There is no SQL Server here: a listener stands in for the configured one and drops each
    ''' connection, so every call fails, but only after it reached the server it was configured with.
    ''' </summary>
    <Fact>
    Public Sub CommandServiceAndProjectQueriesGoToTheConfiguredServer()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            Dim cnn = "Data Source=tcp:127.0.0.1," & CType(listener.LocalEndpoint, IPEndPoint).Port & ";Initial Catalog=DEV;User ID=till;Password=till;Pooling=false;Connect Timeout=5"
            Dim db As New Database(cnn)
            Dim calls As Action() = {
                Sub() db.Commands.addCommand(New CloudCommand With {.Name = "sync"}),
                Sub() Call New DBCommandManager(cnn).updateStatus(1, 2),
                Sub() db.getServices(),
                Sub() db.reader.getProjects(),
                Sub() db.reader.updateProject(New Database.Project With {.Name = "Shop", .Client = 137, .GUID = "g"})}
            For i = 0 To calls.Length - 1
                Dim reached = listener.AcceptTcpClientAsync().ContinueWith(Sub(t) t.Result.Close())
                Assert.ThrowsAny(Of Exception)(calls(i))
                Assert.True(reached.Wait(5000), "call " & i & " did not ask the configured server")
            Next
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub CustomSectionTakesValuesWithinItsLimitsAndRejectsOthers()
        ' Late bound: the section's base type is in System.Configuration, which this project does
        ' not reference.
        Dim section As Object = Activator.CreateInstance(GetType(CustomSection))
        section.FileName = "till.txt"
        section.MaxUsers = 50L
        section.MaxIdleTime = TimeSpan.FromMinutes(10)
        Assert.Equal(50L, section.MaxUsers)

        For Each setInvalid As Action In {
                Sub() section.FileName = New String("a"c, 61),
                Sub() section.MaxUsers = 0L,
                Sub() section.MaxIdleTime = TimeSpan.FromHours(6)}
            ' The validator's ArgumentException comes wrapped in a ConfigurationErrorsException.
            Assert.IsType(Of ArgumentException)(Assert.ThrowsAny(Of Exception)(setInvalid).InnerException)
        Next
    End Sub

End Class
