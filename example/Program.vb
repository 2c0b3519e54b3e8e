' Closes a till's day as its screens do: loads the day takings, shows them, and posts the cash
' total to this month's ledger. Arguments: the data folder and the day-takings file name.
Module Program
    Sub Main(args As String())
        NetPath = args(0)
        If Not NetPath.EndsWith(IO.Path.DirectorySeparatorChar) Then NetPath &= IO.Path.DirectorySeparatorChar
        computer = "1"
        dateday0 = Format(Now, "dd") : datemonth0 = Format(Now, "MM") : dateyear0 = Format(Now, "yyyy")

        Dim endi As Integer
        Loaddaytake(args(1), endi, 190)
        If endi = 0 Then
            Console.WriteLine("No day takings in " & NetPath & args(1))
            Return
        End If
        For n = 2 To endi + 1
            If DayTakeAy0(n).day0 Is Nothing Then Exit For
            Console.WriteLine(DayTakeAy0(n).invoiceNo0 & " " & DayTakeAy0(n).Name0 & DayTakeAy0(n).total0)
            lastinvNo0.Number0 = DayTakeAy0(n).invoiceNo0
        Next
        Console.WriteLine("Total all tills:  " & Format(Val(DayTakeAy0(0).total0), "0.00"))
        Console.WriteLine("Total till T:     " & Format(Val(DayTakeAy0(1).total0), "0.00"))
        Console.WriteLine("Net cash:         " & Point.My.MyProject.Forms.setupform.TextBox15.Text)

        Dim filedate0 = datemonth0 & dateyear0
        saveDayToLedger(filedate0, "101", "1", DayTakeAy0(0).cash0, taxontype(8), "CASH")
        Console.WriteLine("Ledger " & filedate0 & ".LG6 records: " & FileLen(NetPath & filedate0 & ".LG6") / RCln)
    End Sub
End Module
