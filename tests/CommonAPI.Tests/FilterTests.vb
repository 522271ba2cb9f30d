Imports CommonAPI.FileSystem

Public Class FilterTests

    <Fact>
    Public Sub EmptyOrNullFilterFileGivesNoFilters()
        ' An empty file and the JSON literal null must both load as an empty filter list rather
        ' than Nothing, so Filters can be enumerated directly.
        For Each json In {"", "null"}
            Dim file = Path.Combine(NewDir(), "filters.json")
            IO.File.WriteAllText(file, json)
            Assert.Empty(DataFilter.LoadFilters(file).Filters)
        Next
    End Sub

    <Fact>
    Public Sub FilterWithCapitalsInItsPathIsFound()
        Dim df As New DataFilter
        ' The filters are stored under a capitalized path "Logs" or "Config". The lookups below
        ' must still find them, including the wildcard name "*.json" matched against "App.json".
        df.setAction("", "Logs", DataFilter.Filter.actionType.Exclude)
        df.setAction("*.json", "Config", DataFilter.Filter.actionType.Exclude)
        Assert.Equal(DataFilter.Filter.actionType.Exclude, df.GetAction("", "Logs").action)
        Assert.Equal(DataFilter.Filter.actionType.Exclude, df.GetAction("App.json", "Config").action)
    End Sub

    <Fact>
    Public Sub FilterSetWithoutAPathCanBeRemoved()
        Dim df As New DataFilter
        df.setAction("trace.log", "", DataFilter.Filter.actionType.Exclude)
        ' Removal with the same empty path must find the entry set above. After that, the lookup
        ' falls back to Default.
        df.RemoveAction("trace.log", "")
        Assert.Equal(DataFilter.Filter.actionType.Default, df.GetAction("trace.log", "").action)
    End Sub

    <Fact>
    Public Sub StarBetweenCharactersStandsForAnyCharacters()
        ' Like is bracketed because it is a VB keyword. "1*0" needs a leading 1 and a trailing 0,
        ' so "2.2.1" fails at both ends.
        Assert.True("1.2.0".[Like]("1*0"))
        Assert.False("2.2.1".[Like]("1*0"))
    End Sub

End Class
