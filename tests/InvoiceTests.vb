Public Class InvoiceTests
    Sub New()
        NetPath = NewPath()
        ' This is a day count using 360-day years and 30-day months: 16 December 2026 gives
        ' 729736. An invoice from day 01 with 14-day terms falls due on day 15, so it counts as
        ' overdue. One from day 10 falls due on day 24, so it does not.
        todaynumber = 2026 * 360 + 12 * 30 + 16
    End Sub

    Shared Function Inv(name As String, stat As String, total As Decimal, Optional partpaid As Decimal = 0, Optional act As String = "00001",
                        Optional linked As String = "", Optional staff As String = "", Optional printed As String = "0", Optional emailed As String = "0",
                        Optional day As String = "01", Optional term As String = "14", Optional md As String = "", Optional page2 As String = "",
                        Optional locktag As String = "0") As InvTop
        ' The total is right-aligned in 11 characters and the part payment in 10. Every invoice is
        ' dated December 2026.
        Return New InvTop With {.name0 = name, .Stat0 = stat, .invTotal0 = Amt(total, 11), .PartPaid0 = Amt(partpaid, 10), .Actnum0 = act,
            .LinkedActnum0 = linked, .Staff0 = staff, .printStat0 = printed, .sentEmail0 = emailed, .IDay0 = day, .IMonth0 = "12",
            .IYear0 = "2026", .term0 = term, .md0 = md, .Page2recnum0 = page2, .locktag0 = locktag}
    End Function

    ' The names LOADInvListFile lists for these filters, joined with commas.
    Shared Function Listed(findtext As String, staff As Integer, paytype As Integer, invType As String, actnum As Integer,
                           Optional bot1 As Integer = 0, Optional bot2 As Integer = 0, Optional printed As Integer = 0, Optional firstline As Integer = 0) As String
        Dim ivcount = 0
        ' The filters are passed in order: text, staff, pay type, invoice type and account. After
        ' those come the flags for searching bottom file 1 and bottom file 2, printed-only, and
        ' showing the first line.
        LOADInvListFile("", ivcount, findtext, staff, paytype, invType, actnum, bot1, bot2, printed, firstline)
        Return String.Join(",", From n In Enumerable.Range(1, ivcount) Select Trim(IvAray0(n).name0))
    End Function

    <Fact>
    Public Sub ListsInvoicesWithTotalsAndOverdueTag()
        PutRecs("invtop.iv4", Inv("ACMÉ", "N", 100, 40), Inv("BOB", "P", 50), Inv("CAT", "L", 30, day:="10"))
        listtot = 0 : listpaid = 0 : listNPaid = 0
        Assert.Equal("ACMÉ,BOB,CAT", Listed("", 0, 0, "", 0))
        Assert.Equal("2", IvAray0(2).recordnum0.Trim)
        ' The list total is 100 + 50 + 30 = 180. The paid total is BOB's 50 plus ACMÉ's part
        ' payment of 40, which is 90. The unpaid total is 60 + 30 = 90.
        Assert.Equal(180D, listtot)
        Assert.Equal(90D, listpaid)
        Assert.Equal(90D, listNPaid)
        ' ACMÉ is from day 01, overdue from day 15, so it is tagged "O". CAT is from day 10 and
        ' not due until day 24, so it gets a space.
        Assert.Equal("O", IvAray0(1).hiretag0)
        Assert.Equal(" ", IvAray0(3).hiretag0)
    End Sub

    <Fact>
    Public Sub ListFiltersByAccountPaidStaffStatusAndPrinted()
        PutRecs("invtop.iv4", Inv("ACME", "N", 1, act:="5", staff:="3", printed:="1"), Inv("BOB", "P", 1, act:="6", linked:="5", staff:="2", emailed:="1"),
                Inv("CAT", "L", 1, act:="7", staff:="3"), Inv("DOG", "H", 1, act:="8"))
        ' Account 5 also picks up BOB, whose linked account is 5.
        Assert.Equal("ACME,BOB", Listed("", 0, 0, "", 5))
        ' Pay type 1 should keep the unpaid statuses N, L and H and drop BOB, who has status P.
        Assert.Equal("ACME,CAT,DOG", Listed("", 0, 1, "", 0))
        Assert.Equal("BOB", Listed("", 0, 2, "N", 0))
        Assert.Equal("ACME,CAT", Listed("", 3, 0, "", 0))
        Assert.Equal("CAT,DOG", Listed("", 0, 0, "LH", 0))
        ' The printed filter is expected to take both printed invoices and emailed ones, so it
        ' gives ACME and BOB.
        Assert.Equal("ACME,BOB", Listed("", 0, 0, "", 0, printed:=1))
        ' By account, an invoice in the customer's own name shows its first line instead.
        custaray0(5).name0 = "acme"
        ' This is one 1200-character bottom record whose first 15 characters are the part number.
        IO.File.WriteAllText(NetPath & "invbot.iv4", Col("P-100", 15) & Col("WIDGET BOX", 1185))
        ' The customer name "acme" matches ACME regardless of case, so its entry shows the first
        ' line of its bottom record. BOB keeps his name.
        Assert.Equal("P-100 WIDGET BOX,BOB", Listed("", 0, 0, "", 5, firstline:=1))
    End Sub

    <Fact>
    Public Sub ListFindsTextInHeaderAndBottomFiles()
        PutRecs("invtop.iv4", Inv("ACME", "N", 1), Inv("BOB", "N", 1), Inv("CAT", "N", 1), Inv("DOG", "N", 1, page2:="00002"))
        ' Only the third bottom record contains WIDGET. In invbot2.iv4, only record 2 contains
        ' GADGET, which DOG's Page2recnum0 "00002" points to.
        IO.File.WriteAllText(NetPath & "invbot.iv4", Col("", 2400) & Col("WIDGET", 1200) & Col("", 1200))
        IO.File.WriteAllText(NetPath & "invbot2.iv4", Col("", 1200) & Col("GADGET", 1200))
        Assert.Equal("ACME", Listed("ACME", 0, 0, "", 0))
        ' Without the bottom-file flags, only the header text is searched, so WIDGET finds
        ' nothing.
        Assert.Equal("", Listed("WIDGET", 0, 0, "", 0))
        Assert.Equal("CAT", Listed("WIDGET", 0, 0, "", 0, bot1:=1))
        Assert.Equal("", Listed("GADGET", 0, 0, "", 0, bot1:=1))
        Assert.Equal("DOG", Listed("GADGET", 0, 0, "", 0, bot2:=1))
    End Sub

    <Fact>
    Public Sub AddsCustomersUnpaidIntoDueAndOverdue()
        PutRecs("invtop.iv4", Inv("ACME", "N", 100, 40, act:="5"), Inv("ACME", "L", 30, act:="5", day:="10"))
        custrecnum = 5 : Due(0) = 0 : overDue(0) = 0
        LOADInvDueTotals("invtop.iv4", 0, IvTopLn)
        ' The N invoice leaves 100 − 40 = 60 unpaid; it is dated day 01 and so overdue. The L
        ' invoice's 30 is dated day 10 and only due.
        Assert.Equal(30D, Due(0))
        Assert.Equal(60D, overDue(0))
    End Sub

    <Fact>
    Public Sub DueTotalsTakeMonthTermsLinkedAccountsAndOpenStatusesOnly()
        PutRecs("invtop.iv4", Inv("ACME", "N", 20, act:="9", linked:="5", term:="0", md:="M"), Inv("ACME", "P", 1000, act:="5"),
                Inv("ACME", "X", 500, act:="5"), Inv("ACME", "H", 7, act:="5", term:="0"))
        custrecnum = 5 : Due(0) = 0 : overDue(0) = 0
        LOADInvDueTotals("invtop.iv4", 0, IvTopLn)
        ' The linked account-9 invoice, with month terms "M", counts as due even with term 0. The
        ' paid P and the X records add nothing. The H invoice has term 0 and day 01, so it is
        ' overdue.
        Assert.Equal(20D, Due(0))
        Assert.Equal(7D, overDue(0))
    End Sub

    Shared Function InvOnDisk(rcnum As Integer) As InvTop
        Dim rec As New InvTop
        ' The file is opened with IvTopLn so that record numbers line up with the ones
        ' FindEmptyInvoice uses.
        FileOpen(9, NetPath & "invtop.iv4", OpenMode.Random, , , IvTopLn)
        FileGet(9, rec, rcnum)
        FileClose(9)
        Return rec
    End Function

    <Fact>
    Public Sub ReservesANewInvoiceAfterTheLast()
        PutRecs("invtop.iv4", Inv("ACME", "N", 1), Inv("BOB", "N", 1))
        AllSetup0.InvPerBook0 = "100"
        PosTop0.Name0 = "CAT"
        Dim rcnum As Integer
        ' With 2 records and room for 100 per book, the next free number is 3. The new record is
        ' written at once, carrying PosTop0's name and lock tag "1".
        FindEmptyInvoice("invtop.iv4", 0, rcnum, IvTopLn)
        Assert.Equal(3, rcnum)
        Dim rec = InvOnDisk(3)
        Assert.Equal("00003", rec.recordnum0)
        Assert.Equal("CAT", Trim(rec.name0))
        Assert.Equal("1", rec.locktag0)
    End Sub

    <Fact>
    Public Sub ReusesAnUnlockedDeletedSlotElseNoneWhenTheBookIsFull()
        Dim rcnum As Integer
        PosTop0.Name0 = "CAT"
        ' With no file at all, the first invoice is expected to be number 1.
        FindEmptyInvoice("invtop.iv4", 0, rcnum, IvTopLn)
        Assert.Equal(1, rcnum)
        ' Both records are marked deleted, but record 1 still has lock tag "1". Only record 2 may
        ' be reused.
        PutRecs("invtop.iv4", Inv("* DELETED *", "N", 1, locktag:="1"), Inv("* DELETED *", "N", 1))
        AllSetup0.InvPerBook0 = "2"
        FindEmptyInvoice("invtop.iv4", 0, rcnum, IvTopLn)
        Assert.Equal(2, rcnum)
        Assert.Equal("CAT", Trim(InvOnDisk(2).name0))
        ' Now both records are taken and the book holds 2, so no slot is left and rcnum is
        ' expected to be 0.
        FindEmptyInvoice("invtop.iv4", 0, rcnum, IvTopLn)
        Assert.Equal(0, rcnum)
    End Sub
End Class
