' Lays out a test's data folder: fixed-width text and records written whole.
Module Data
    ' A new empty data folder, ending in a path separator as NetPath does.
    Function NewPath() As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "point-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(path)
        Return path & IO.Path.DirectorySeparatorChar
    End Function

    ' The text cut or padded with spaces to n characters.
    Function Col(text As String, n As Integer) As String
        Return Left(text & Space(n), n)
    End Function

    ' An amount right-aligned in n characters.
    Function Amt(amount As Decimal, n As Integer) As String
        Return Right(Space(n) & Format(amount, "0.00"), n)
    End Function

    ' Writes the records whole with FilePut, as the routines read them, from record 1.
    Sub PutRecs(Of T As Structure)(name As String, ParamArray recs() As T)
        FileOpen(9, NetPath & name, OpenMode.Random, , , Len(recs(0)))
        For n = 0 To recs.Length - 1
            FilePut(9, recs(n), n + 1)
        Next
        FileClose(9)
    End Sub
End Module
