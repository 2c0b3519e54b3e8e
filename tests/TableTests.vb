''' <summary>
''' Checks that table files are seeded when empty and that stock, category, bank, user, deposit and
''' customer records are read back from a new folder for each test. Each seeding test loads twice:
''' first to create the file, then to read it from disk. Where needed, the in-memory array is
''' replaced with a fresh one in between. The stock tests write raw 416-character records matching
''' LOADpartFile's columns. The customer tests check how Savenewcust chooses a slot, using the
''' in-memory array together with the disk copy.
''' </summary>
Public Class TableTests
    Sub New()
        NetPath = NewPath()
    End Sub

    <Fact>
    Public Sub SeedsEmptyHotkeysAndReadsThemBack()
        Dim ln = Len(New HotKey)
        Loadhotkeys("hotkey.dat", 0, ln)
        Assert.Equal("1", Trim(hotkey0(1).caption0))
        ' An empty hotkey file is seeded with 164 records. The second load reads back captions "1"
        ' to "160", followed by the menu entries up to "Menu 4".
        Assert.Equal(164 * ln, FileLen(NetPath & "hotkey.dat"))
        Loadhotkeys("hotkey.dat", 0, ln)
        Assert.Equal("160", Trim(hotkey0(160).caption0))
        Assert.Equal("Menu 4", Trim(hotkey0(164).caption0))
    End Sub

    ' One 416-character stock record.
    Shared Function PartRec(partnum As String, retail As String) As String
        ' The part number fills columns 21 to 35, where LOADpartFile reads partnum0, and "NAME"
        ' starts at 36. Retail is right-aligned in columns 189 to 198, and the record is padded to
        ' 416.
        Return Col(Col(Space(20) & Col(partnum, 15) & "NAME", 188) & Right(Space(10) & retail, 10), 416)
    End Function

    <Fact>
    Public Sub LoadsStockWithRetailNormalised()
        ' Written in code page 1252, as FilePut writes it here.
        IO.File.WriteAllText(NetPath & "stock.dat", PartRec("P1", " 12.5") & PartRec("PÉ2", "3.14159"), Text.Encoding.GetEncoding(1252))
        Dim endi As Integer
        LOADpartFile("stock.dat", endi, 416)
        Assert.Equal(2, endi)
        Assert.Equal("PÉ2", Trim(Part0(2).partnum0))
        Assert.Equal("2", Part0(2).recordNum0)
        ' " 12.5" is expected to become "00012.50" and "3.14159" to become "00003.1416".
        Assert.Equal("00012.50", Part0(1).Retail0)
        Assert.Equal("00003.1416", Part0(2).Retail0)
    End Sub

    <Fact>
    Public Sub MissingOrEmptyStockGivesNoParts()
        Dim endi = 5
        LOADpartFile("stock.dat", endi, 416)
        Assert.Equal(0, endi)
        ' With a missing file, the arrays are sized to 500 spare slots and no records are loaded.
        Assert.Equal(500, UBound(Part0))
        IO.File.WriteAllText(NetPath & "stock.dat", "")
        endi = 5
        LOADpartFile("stock.dat", endi, 416)
        Assert.Equal(0, endi)
        ' A file of zero length is expected to be deleted rather than kept.
        Assert.False(IO.File.Exists(NetPath & "stock.dat"))
    End Sub

    <Fact>
    Public Sub SeedsCategoriesAndReadsThemBack()
        Dim endi As Integer
        LOADFile("cat.dat", endi, 2, Len(cat0(1)))
        Assert.Equal("007", cat0(7).catrec0)
        Assert.Equal(150 * Len(cat0(1)), FileLen(NetPath & "cat.dat"))
        ' A fresh array guarantees that the values checked next come from the file and not from
        ' the seeding pass.
        cat0 = New Cat(150) {}
        LOADFile("cat.dat", endi, 2, Len(cat0(1)))
        Assert.Equal(150, endi)
        ' Seeding numbers the records in 3 digits, so record 150 reads "150".
        Assert.Equal("150", cat0(150).catrec0)
        Assert.Equal("XXX", Trim(cat0(150).catnam0))
    End Sub

    <Fact>
    Public Sub SeedsBanksAndUsersAndReadsTablesBack()
        Dim endi As Integer
        LOADFile("bank.dat", endi, 8, Len(bank0(1)))
        Assert.Equal("Bank", Trim(bank0(20).bankname0))
        Assert.Equal(20 * Len(bank0(1)), FileLen(NetPath & "bank.dat"))
        LOADFile("user.dat", endi, 4, Len(User0(1)))
        Assert.Equal("50", User0(50).userNum0)
        ' This user file has already been seeded with 50 records. A non-empty file is read as
        ' exactly 50.
        User0 = New User(50) {}
        LOADFile("user.dat", endi, 4, Len(User0(1)))
        Assert.Equal(50, endi)
        Assert.Equal("50", User0(50).userNum0)
        PutRecs("deposit.dat", New Deposit With {.str0 = "FIRST"}, New Deposit With {.str0 = "SECOND"})
        ' A deposit file is never seeded, so endi is expected to be the record count, 2.
        LOADFile("deposit.dat", endi, 7, Len(deposit0(1)))
        Assert.Equal(2, endi)
        Assert.Equal("SECOND", Trim(deposit0(2).str0))
    End Sub

    Shared Function CustOnDisk(rcnum As Integer) As String
        Dim rec As New CustRec
        FileOpen(9, NetPath & "cust.dat", OpenMode.Random, , , Len(rec))
        FileGet(9, rec, rcnum)
        FileClose(9)
        Return Trim(rec.name0)
    End Function

    <Fact>
    Public Sub NewCustomerInAnEmptyFileTakesRecordTwo()
        ' A fresh array gives every in-memory slot a blank name, so the disk copy alone decides
        ' which slot is taken.
        custaray0 = New CustRec(20000) {}
        Dim endi, rcnum As Integer
        Savenewcust("cust.dat", endi, rcnum, Len(custrec0))
        ' Record 1 is never handed out, so an empty file gives record 2.
        Assert.Equal(2, rcnum)
        Assert.Equal("NEW NAME", Trim(custaray0(2).name0))
        Assert.Equal("NEW NAME", CustOnDisk(2))
    End Sub

    <Fact>
    Public Sub NewCustomerTakesASlotBlankOnDiskElseAppends()
        custaray0 = New CustRec(20000) {}
        Dim blank As New CustRec With {.custnum0 = "00000", .name0 = " "}
        ' On disk, records 1 and 3 are blank and records 2 and 4 hold BOB and DOG. Every in-memory
        ' slot is blank.
        PutRecs("cust.dat", blank, New CustRec With {.name0 = "BOB"}, blank, New CustRec With {.name0 = "DOG"})
        Dim endi, rcnum As Integer
        Savenewcust("cust.dat", endi, rcnum, Len(custrec0))
        ' The search starts at record 2 and skips BOB, so record 3 is the first blank on disk.
        Assert.Equal(3, rcnum)
        Savenewcust("cust.dat", endi, rcnum, Len(custrec0))
        ' Record 3 is now "NEW NAME" in memory. Record 4 is blank in memory, but DOG is on disk,
        ' so it is passed over and the new record goes to 4 + 1 = 5.
        Assert.Equal(5, rcnum)
        Assert.Equal("00005", custaray0(5).custnum0)
        Assert.Equal("NEW NAME", CustOnDisk(5))
    End Sub
End Class
