''' <summary>
''' Checks that payments and day totals are posted into the month ledger file named from the date,
''' 122026.LG6 for December 2026. Each test starts with a new folder, till "2" and the date 14
''' December 2026. The tests read the file back as raw text and check fixed-width columns, including
''' record positions. FindEmptyLedRec is expected to choose the first free record of this month, or
''' else the record just past the end.
''' </summary>
Public Class LedgerTests
    Sub New()
        NetPath = NewPath()
        ' The till number shows up in the ledger text as "Till 2".
        computer = "2"
        dateday0 = "14" : datemonth0 = "12" : dateyear0 = "2026"
    End Sub

    Shared Function LedgerFile() As String
        Return IO.File.ReadAllText(NetPath & "122026.LG6")
    End Function

    <Fact>
    Public Sub InvoicePaymentPostsOneLedgerRecord()
        PosTop0 = New PosTop With {.Name0 = "jo bloggs", .invoiceNo0 = "00000042", .orderNo0 = "PO7", .chequeNo0 = "",
            .actnum0 = "7", .total0 = "100", .tottax0 = "10", .year0 = "2026", .month0 = "12"}
        ' Category 999 is clamped to 101. The record keeps a tax of 12.5 × 10 / 100 = 1.25, taken
        ' from the sale's tax share of 10 on a total of 100.
        saveinvToLedger("122026", "999", "25", "12.5", "CASH")
        Dim rec = LedgerFile()
        Assert.Equal(RCln, rec.Length)
        ' Account, category clamped to 101, month: the columns FindEmptyLedRec reads.
        Assert.StartsWith("0000710112", rec)
        ' The lower-case customer name is expected to come back in proper case.
        Assert.Contains("Jo Bloggs", rec)
        Assert.Contains("CASH INV Till 2", rec)
        Assert.Contains("01          00000012.5000000000.00000001.25", rec)
    End Sub

    <Fact>
    Public Sub DayTotalTakesTheFreeRecordOfThisMonth()
        ' Record 1 has account 00000, category 000 and month 12, so it is free in this month.
        ' Record 2 holds category 105 and must be left unchanged.
        IO.File.WriteAllText(NetPath & "122026.LG6", Col("0000000012", RCln) & Col("0000010512", RCln))
        lastinvNo0.Number0 = "88"
        saveDayToLedger("122026", "120", "3", "500", 45.5D, "CASH")
        Dim rec = LedgerFile()
        Assert.Equal(2 * RCln, rec.Length)
        ' The day total lands in record 1 with category 120. The file stays at 2 records.
        Assert.StartsWith("0000012012", rec)
        Assert.Contains("1214PS2", rec)
        Assert.Contains("Last Pos Invoice 88", rec)
        Assert.Contains("CASH DAY Till 2", rec)
        Assert.Contains("03CASH      00000500.0000000000.00000045.50", rec)
        Assert.Equal(Col("0000010512", RCln), Mid(rec, RCln + 1))
    End Sub

    <Fact>
    Public Sub FindsAFreeRecordOrTheNextAfterTheEnd()
        Dim endi, rcnum As Integer
        FindEmptyLedRec("122026.LG6", endi, rcnum, RCln)
        Assert.Equal(1, rcnum)
        ' Record 2 is free but of another month; record 3 is free in this month.
        IO.File.WriteAllText(NetPath & "122026.LG6", Col("0000010112", RCln) & Col("0000000011", RCln) & Col("0000000012", RCln))
        FindEmptyLedRec("122026.LG6", endi, rcnum, RCln)
        Assert.Equal(3, rcnum)
        saveDayToLedger("122026", "101", "1", "1", 0, "CASH")
        FindEmptyLedRec("122026.LG6", endi, rcnum, RCln)
        ' Once record 3 is filled, no free record of month 12 is left, so the next one is 4, just
        ' past the end.
        Assert.Equal(4, rcnum)
        saveDayToLedger("122026", "101", "1", "1", 0, "CASH")
        Assert.Equal(4 * RCln, LedgerFile().Length)
    End Sub
End Class
