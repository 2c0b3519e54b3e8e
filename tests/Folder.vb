' A new empty data folder for each test, ending in a path separator as NetPath does.
Module Folder
    Function NewPath() As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "point-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(path)
        Return path & IO.Path.DirectorySeparatorChar
    End Function
End Module
