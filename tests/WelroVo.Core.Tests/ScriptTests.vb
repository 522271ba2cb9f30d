''' <summary>
''' Drives DynamicScriptManager the way its callers do. A "script" call loads source, given either
''' in an array or as a single string, and later calls run a named function by name. That function
''' can call back into .NET methods registered with SetMethod. A function that returns null comes
''' back as the text "null", and loading source returns Nothing. Once the registered method is
''' cleared, the call throws and Status turns to Error, while Running was raised earlier.
''' </summary>
Public Class ScriptTests

    <Fact>
    Public Sub ScriptCallsTheMethodsTheProgramSets()
        Dim dsm As New DynamicScriptManager(Nothing, Nothing, Nothing, Nothing)
        Dim seen As New List(Of ServiceStatus)
        AddHandler dsm.StatusChanged, Sub(sender, status) seen.Add(status)
        Dim documents As New List(Of String)
        dsm.SetMethod("setDocument", New Func(Of String, String, String)(Function(name, content)
                                                                               documents.Add(name & ":" & content)
                                                                               Return "set " & name
                                                                           End Function))
        ' DocumentView's form (source in an array), then PageHelper's (source alone).
        dsm.Execute("script", {"function test(a) { return setDocument(a, 'terms'); }"})
        dsm.Execute("script", "function nothing() { return null; }")

        Assert.Equal("set btnOk", dsm.Execute("test", {"btnOk"}))
        Assert.Equal({"btnOk:terms"}, documents)
        Assert.Equal("null", dsm.Execute("nothing", Nothing))
        Assert.Null(dsm.Execute("script", "var x = 1;"))

        dsm.SetMethod("setDocument", Nothing)
        Assert.ThrowsAny(Of Exception)(Function() dsm.Execute("test", {"btnOk"}))
        Assert.Equal(ServiceStatus.Error, dsm.Status)
        Assert.Contains(ServiceStatus.Running, seen)
    End Sub

End Class
