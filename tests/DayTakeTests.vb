<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class DayTakeTests
    Sub New()
        ' Each test gets its own empty folder so that day.dt from one test is never read by
        ' another.
        NetPath = NewPath()
    End Sub

    ' One 190-character day-takings record; pays are cash, cheque, card 1 to 5 and EFTPOS.
    Shared Function DayRec(day As String, inv As String, stat As String, tottax As Decimal, total As Decimal, cashout As Decimal, ParamArray pays() As Decimal) As String
        ' The columns are day (2), invoice (8), name (40), status (1), tax (9), total (10) and
        ' cash out (10), 80 characters in all. Then come 10-character payments, and the record is
        ' padded to 190. Eight payments fill 160 characters.
        Dim rec = Col(day, 2) & Col(inv, 8) & Col("NAME " & inv, 40) & stat & Amt(tottax, 9) & Amt(total, 10) & Amt(cashout, 10)
        For Each pay In pays
            rec &= Amt(pay, 10)
        Next
        Return Col(rec, 190)
    End Function

    <Fact>
    Public Sub LoadsDayAndTotalsAllTillsAndTillT()
        ' The second record has day "00" and total 999. The expected totals leave it out: the
        ' total 165 is 110 + 55 and the tax 15 is 10 + 5.
        IO.File.WriteAllText(NetPath & "day.dt", DayRec("14", "00000001", "T", 10, 110, 20, 130) &
            DayRec("00", "00000002", "T", 1, 999, 0, 999) & DayRec("14", "00000003", "X", 5, 55, 0, 55))
        Dim endi As Integer
        Loaddaytake("day.dt", endi, 190)
        Assert.Equal(3, endi)
        Assert.Equal("NAME 00000001", Trim(DayTakeAy0(2).Name0))
        Assert.Equal("NAME 00000003", Trim(DayTakeAy0(3).Name0))
        ' Slot 0 is expected to hold the totals for all tills. Slot 1 holds status T only, which
        ' is 110, because the third record has status X.
        Assert.Equal(165D, Val(DayTakeAy0(0).total0))
        Assert.Equal(110D, Val(DayTakeAy0(1).total0))
        Assert.Equal(15D, Val(DayTakeAy0(0).tottax0))
        ' The first payment is cash, so the cash total is 130 + 55 = 185.
        Assert.Equal(185D, Val(DayTakeAy0(0).cash0))
        Assert.Equal("165.00", Point.My.MyProject.Forms.setupform.TextBox15.Text)
    End Sub

    <Fact>
    Public Sub TaxGoesToItsPaymentKindAndHashInvoicesSum()
        IO.File.WriteAllText(NetPath & "day.dt", DayRec("14", "#1", "T", 10, 100, 5, 10, 20, 30, 40, 50, 60, 70, 80) &
            DayRec("14", "#2", "X", 10, 100, 0, 10, 20, 30, 40, 50, 60, 70, 80) & DayRec("14", "3", "T", 0, 7, 0, 7))
        Dim endi As Integer
        Loaddaytake("day.dt", endi, 190)
        ' Slot 8 cash, 6 cheque, 1 to 5 cards, 7 EFTPOS; each payment carries a tenth of its tax.
        Dim slots = {8, 6, 1, 2, 3, 4, 5, 7}
        For n = 0 To 7
            ' Each record has tax 10 on a total of 100, so a payment of 10·(n+1) carries a tax of
            ' n+1. The two records give 2·(n+1) in all, while the till-T slot counts only the T
            ' record.
            Assert.Equal((n + 1) * 2D, taxontype(slots(n)))
            Assert.Equal(n + 1D, taxontypeTill(slots(n)))
        Next
        ' The 195 expected in slot 0's Name0 comes from the records whose invoice numbers start
        ' with #.
        Assert.Equal(195D, Val(DayTakeAy0(0).Name0))
    End Sub

    <Fact>
    Public Sub EmptyDayFileIsDeleted()
        IO.File.WriteAllText(NetPath & "day.dt", "")
        ' endi starts at 5, so the 0 asserted below must come from the load.
        Dim endi = 5
        Loaddaytake("day.dt", endi, 190)
        Assert.Equal(0, endi)
        Assert.False(IO.File.Exists(NetPath & "day.dt"))
    End Sub
End Class
