''' <summary>
''' Checks the archive routines against files written into a new temporary folder for each test.
''' ArcLine builds 160-character sale lines for 1226-bot1.arc, and Top builds header records that
''' PutRecs writes whole into 1226-top1.arc. Listed runs the archive list with one set of filters
''' and joins the names it returns. The tests cover copying one sale's lines, loading flagged sales,
''' case-blind part search with its running totals, and filtering by day, account, staff, text and
''' pay type. The routines and tests share NetPath and other module globals, so each test sets the
''' globals it checks before it calls.
''' </summary>
Public Class ArchiveTests
    Sub New()
        ' NetPath is a shared global, so each test gets its own empty folder and never sees files
        ' left by another test.
        NetPath = NewPath()
    End Sub

    ' One 160-character archived sale line of sale recnum.
    Shared Function ArcLine(recnum As Integer, partnum As String) As String
        ' The part number fills columns 20 to 34 and the row is padded to 151 characters. Columns
        ' 152 to 158 hold the sale number, e.g. recnum 2 gives "0000002", and two spaces bring the
        ' line to 160.
        Return Col(Space(19) & Col(partnum, 15) & "NAME " & partnum, 151) & Format(recnum, "0000000") & "  "
    End Function

    Shared Function Top(name As String, stat As String, total As Decimal, Optional cashout As Decimal = 0, Optional partpaid As Decimal = 0,
                        Optional day As String = "14", Optional act As String = "00001", Optional staff As String = "01") As PosTop
        ' Amounts are right-aligned in 10 characters, e.g. 100 becomes "    100.00". Day, account
        ' and staff default to "14", "00001" and "01".
        Return New PosTop With {.Name0 = name, .Stat0 = stat, .total0 = Amt(total, 10), .cashout0 = Amt(cashout, 10),
            .partpaid0 = Amt(partpaid, 10), .day0 = day, .actnum0 = act, .Staff0 = staff}
    End Function

    ' The names LOADArchArayListFile lists for these filters, joined with commas.
    Shared Function Listed(findtext As String, staff As Integer, paytype As Integer, dayDt As Integer, actnum As Integer) As String
        ' The count starts at 0 and is passed ByRef, so after the call it holds the number of
        ' listed records.
        Dim ivcount = 0
        ' The arguments "1" and "1226" go with the 1226-top1.arc file that the tests write. A
        ' filter of 0 or "" is expected to leave that filter off.
        LOADArchArayListFile("1", ivcount, findtext, staff, paytype, dayDt, actnum, "1226")
        Return String.Join(",", From n In Enumerable.Range(1, ivcount) Select Trim(toparay0(n).Name0))
    End Function

    <Fact>
    Public Sub CopiesOneSalesLinesUpToTheFirstLargerSale()
        IO.File.WriteAllText(NetPath & "1226-bot1.arc", ArcLine(1, "A") & ArcLine(2, "B") & ArcLine(2, "C") & ArcLine(3, "D") & ArcLine(2, "E"))
        ' A new 501-slot array leaves slot 3 as Nothing, which the Assert.Null below depends on.
        posBot0.posItem0 = New PosItem(500) {}
        ' Lines are stored in sale order 1, 2, 2, 3, 2. For sale 2, only B and C are expected:
        ' copying stops at sale 3, so the later E line is never reached.
        getArchiveBotLines("1226", 2, "1", 160)
        Assert.Equal("B", Trim(posBot0.posItem0(1).partnum0))
        Assert.Equal("C", Trim(posBot0.posItem0(2).partnum0))
        Assert.Equal("0000002", posBot0.posItem0(2).posInvRecnum0)
        Assert.Null(posBot0.posItem0(3).partnum0)
    End Sub

    <Fact>
    Public Sub LoadsTheLinesOfFlaggedSalesWithProgress()
        Dim lines = ""
        ReDim ivtaged(100)
        For n = 1 To 100
            lines &= ArcLine(n, "P" & n)
            ' The tag is a flag character followed by an amount. For example, n = 3 gives "1" &
            ' "00003.00". Odd sales are flagged, so 50 of the 100 sales should load.
            ivtaged(n) = If(n Mod 2 = 1, "1", "0") & Format(n, "00000.00")
        Next
        IO.File.WriteAllText(NetPath & "1226-bot1.arc", lines)
        ' The label is cleared so that the assertion below shows the load itself set the progress
        ' text.
        Point.My.MyProject.Forms.ArcForm.LoadingLabel.Text = ""
        Dim endi As Integer
        saleslistArchiveload("1226", endi, "1", 160)
        Assert.Equal(50, endi)
        ' The second flagged sale is sale 3, so slot 2 should hold P3. Its Retail0 matches the
        ' amount part of that sale's tag.
        Assert.Equal("P3", Trim(parch0(2).partnum0))
        Assert.Equal("00003.00", parch0(2).Retail0)
        Assert.Equal("000002", parch0(2).linkQty0)
        Assert.Equal(" Loading Sales ", Point.My.MyProject.Forms.ArcForm.LoadingLabel.Text)
    End Sub

    <Fact>
    Public Sub FindsAPartCaseBlindAndTotalsItsSales()
        PutRecs("1226-top1.arc", Top("ACME", "P", 100, cashout:=20), Top("BOB", "N", 50, partpaid:=10))
        IO.File.WriteAllText(NetPath & "1226-bot1.arc", ArcLine(1, "abc-1") & ArcLine(2, "ABC-1") & ArcLine(2, "OTHER"))
        ' These totals are module globals. They are zeroed so the values checked below come from
        ' this search alone.
        arctot = 0 : archpaid = 0 : archNPaid = 0 : archCashout = 0
        Dim endi As Integer
        ' "Abc-1" matches both "abc-1" (sale 1) and "ABC-1" (sale 2), so both headers are listed.
        findPartArchive("1226", endi, "Abc-1", "1", 160)
        Assert.Equal(2, endi)
        Assert.Equal("BOB", Trim(toparay0(2).Name0))
        ' 100 + 50 gives 150. The paid total is ACME's 100 plus BOB's part payment of 10, less
        ' ACME's 20 cash out, which is 90. The unpaid total is 50 − 10 = 40.
        Assert.Equal(150D, arctot)
        Assert.Equal(90D, archpaid)
        Assert.Equal(40D, archNPaid)
        Assert.Equal(-20D, archCashout)
    End Sub

    <Fact>
    Public Sub ListsArchivedSalesWithPaidAndPartPaidTotals()
        ' The accented name checks that a non-ASCII character survives the write and the read.
        PutRecs("1226-top1.arc", Top("ACMÉ", "P", 100, cashout:=20), Top("BOB", "N", 50, partpaid:=10))
        Assert.Equal("ACMÉ,BOB", Listed("", 0, 0, 0, 0))
        Assert.Equal(150D, arctot)
        Assert.Equal(90D, archpaid)
        Assert.Equal(40D, archNPaid)
        ' recordnum0 is expected to hold the header's position in the file.
        Assert.Equal("2", toparay0(2).recordnum0.Trim)
    End Sub

    <Fact>
    Public Sub ListFiltersByDayAccountStaffAndText()
        Dim bob = Top("BOB", "P", 1, day:="15", act:="00006", staff:="02")
        Dim cat = Top("CAT", "P", 1, act:="00006", staff:="03")
        bob.ph0 = "5551234" : cat.orderNo0 = "PO-77"
        PutRecs("1226-top1.arc", Top("ACME", "P", 1, act:="00005", staff:="03"), bob, cat)
        ' With day 14, ACME and CAT match on the default day, while BOB is on day 15. Account 6
        ' gives BOB and CAT. Staff 3 gives ACME and CAT.
        Assert.Equal("ACME,CAT", Listed("", 0, 0, 14, 0))
        Assert.Equal("BOB,CAT", Listed("", 0, 0, 0, 6))
        Assert.Equal("ACME,CAT", Listed("", 3, 0, 0, 0))
        ' The text search is expected to be case-blind and to reach the name, phone and
        ' order-number fields, including part of the phone number.
        Assert.Equal("BOB", Listed("bob", 0, 0, 0, 0))
        Assert.Equal("BOB", Listed("555123", 0, 0, 0, 0))
        Assert.Equal("CAT", Listed("po-77", 0, 0, 0, 0))
    End Sub

    <Fact>
    Public Sub ListFiltersByEachPayType()
        ' recs(7) holds 8 records, each flagged for exactly one pay type. Pay types 1 to 5 are
        ' cards 1 to 5, 6 is cheque, 7 is EFTPOS and 8 is cash.
        Dim recs(7) As PosTop
        For p = 1 To 8
            recs(p - 1) = Top("PAY" & p, "P", 1)
        Next
        recs(0).card10 = "1" : recs(1).card20 = "1" : recs(2).card30 = "1" : recs(3).card40 = "1" : recs(4).card50 = "1"
        recs(5).Cheque0 = "1" : recs(6).eftpos0 = "1" : recs(7).cash0 = "1"
        PutRecs("1226-top1.arc", recs)
        For p = 1 To 8
            ' Each pay type should list only the one record carrying that flag.
            Assert.Equal("PAY" & p, Listed("", 0, p, 0, 0))
        Next
    End Sub
End Class
