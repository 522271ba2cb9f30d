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
End Module
