' Loaded by the test below into a domain of its own.
Public Class DomainProbe
    Public Function WhereAmI(greeting As String) As String
        Return greeting & " from " & AppDomain.CurrentDomain.FriendlyName
    End Function
End Class

Public Class AssemblyReflectionTests

    <Fact>
    Public Sub AssemblyIsLoadedCalledAndUnloadedInItsOwnDomain()
        Dim mgr As New AssemblyReflectionManager()
        Dim bytes = IO.File.ReadAllBytes(GetType(DomainProbe).Assembly.Location)
        Assert.Equal("", mgr.GetAssemblyInfo("Probe"))

        mgr.LoadAssembly("Probe", bytes, "ProbeDomain", "")

        Assert.Equal(GetType(DomainProbe).Assembly.FullName, New AssemblyReflectionManager().GetAssemblyInfo("Probe"))
        Assert.Equal("hi from ProbeDomain", mgr.Execute("Probe", GetType(DomainProbe).FullName, "WhereAmI", "hi"))

        Assert.True(mgr.UnloadDomain("ProbeDomain", AssemblyReflectionManager.AppDomainStatusType.Unloaded))
        Assert.Equal("", mgr.GetAssemblyInfo("Probe"))
        Assert.Throws(Of InvalidOperationException)(Function() mgr.Execute("Probe", GetType(DomainProbe).FullName, "WhereAmI", "hi"))
        Assert.False(mgr.UnloadDomain("ProbeDomain", AssemblyReflectionManager.AppDomainStatusType.Unloaded))
    End Sub

End Class
