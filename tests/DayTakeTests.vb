Imports Xunit
Imports Point.rwmod

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class DayTakeTests
    ' One 190-character day-takings record; amounts are right-aligned in 10 columns.
    Shared Function DayRec(day As String, inv As String, name As String, stat As String, tottax As Decimal, total As Decimal, cashout As Decimal, cash As Decimal) As String
        Return Left(day & Space(2), 2) & Left(inv & Space(8), 8) & Left(name & Space(40), 40) & stat &
            Right(Space(9) & Format(tottax, "0.00"), 9) & Right(Space(10) & Format(total, "0.00"), 10) &
            Right(Space(10) & Format(cashout, "0.00"), 10) & Right(Space(10) & Format(cash, "0.00"), 10) & Space(100)
    End Function

    <Fact>
    Public Sub LoadsDayAndTotalsAllTillsAndTillT()
        NetPath = Folder.NewPath()
        IO.File.WriteAllText(NetPath & "day.dt", DayRec("14", "00000001", "JO BLOGGS", "T", 10, 110, 20, 130) &
            DayRec("00", "00000002", "SKIPPED", "T", 1, 999, 0, 999) &
            DayRec("14", "00000003", "ANN", "X", 5, 55, 0, 55))
        Dim endi As Integer
        Loaddaytake("day.dt", endi, 190)
        Assert.Equal(3, endi)
        Assert.Equal("JO BLOGGS", Trim(DayTakeAy0(2).Name0))
        Assert.Equal("ANN", Trim(DayTakeAy0(3).Name0))
        Assert.Equal(165D, Val(DayTakeAy0(0).total0))
        Assert.Equal(110D, Val(DayTakeAy0(1).total0))
        Assert.Equal(15D, Val(DayTakeAy0(0).tottax0))
        Assert.Equal(185D, Val(DayTakeAy0(0).cash0))
        Assert.Equal("165.00", Point.My.MyProject.Forms.setupform.TextBox15.Text)
    End Sub
End Class
