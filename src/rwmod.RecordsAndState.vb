Option Strict Off
Option Explicit On

Partial Public Module rwmod

    ''' <summary>
    ''' One sale or invoice header of the archive -top files (338 characters). PosTop0 is the sale
    ''' being worked on; toparay0 holds the archived sales listed or found.
    ''' </summary>
    Public Structure PosTop
        ''' <summary>
        ''' Together the field widths give the 338 characters that postopln measures. Changing any
        ''' width changes where every later field sits in an existing -top file.
        ''' </summary>
        <VBFixedString(5)> Public recordnum0 As String
        <VBFixedString(2)> Public day0 As String
        <VBFixedString(2)> Public month0 As String
        <VBFixedString(4)> Public year0 As String
        <VBFixedString(8)> Public invoiceNo0 As String
        <VBFixedString(40)> Public Name0 As String
        <VBFixedString(40)> Public add0 As String
        <VBFixedString(30)> Public city0 As String
        <VBFixedString(8)> Public post0 As String
        <VBFixedString(2)> Public Staff0 As String
        <VBFixedString(1)> Public taxempt0 As String
        <VBFixedString(14)> Public ph0 As String
        <VBFixedString(5)> Public actnum0 As String
        <VBFixedString(1)> Public Stat0 As String
        <VBFixedString(9)> Public tottax0 As String
        <VBFixedString(10)> Public total0 As String
        <VBFixedString(10)> Public cashout0 As String
        <VBFixedString(10)> Public partpaid0 As String
        <VBFixedString(10)> Public cost0 As String
        <VBFixedString(10)> Public cash0 As String
        <VBFixedString(10)> Public Cheque0 As String
        <VBFixedString(10)> Public card10 As String
        <VBFixedString(10)> Public card20 As String
        <VBFixedString(10)> Public card30 As String
        <VBFixedString(10)> Public card40 As String
        <VBFixedString(10)> Public card50 As String
        <VBFixedString(10)> Public eftpos0 As String
        <VBFixedString(10)> Public tended0 As String
        <VBFixedString(1)> Public rate0 As String
        <VBFixedString(15)> Public orderNo0 As String
        <VBFixedString(10)> Public chequeNo0 As String
        <VBFixedString(10)> Public points0 As String
        <VBFixedString(1)> Public loadedInv0 As String
    End Structure

    ''' <summary>
    ''' One invoice header of invtop.iv4 (512 characters), also the entry type of the invoice list.
    ''' </summary>
    Public Structure InvTop
        ''' <summary>
        ''' LOADInvListFile reads invtop.iv4 by character position with Mid$, not through this
        ''' structure, so this field order fixes those positions. For example, recordnum0 takes
        ''' characters 1-5, so IPre0 is character 6 and Stat0 is character 7.
        ''' </summary>
        <VBFixedString(5)> Public recordnum0 As String
        <VBFixedString(1)> Public IPre0 As String
        <VBFixedString(1)> Public Stat0 As String
        <VBFixedString(1)> Public printStat0 As String
        <VBFixedString(2)> Public PageLen0 As String
        <VBFixedString(5)> Public Page2recnum0 As String
        <VBFixedString(5)> Public Actnum0 As String
        <VBFixedString(5)> Public LinkedActnum0 As String
        ''' <summary>
        ''' name0 is characters 26-65. The find-text search reads characters 26-310 as one span,
        ''' which covers name0 through MOB0.
        ''' </summary>
        <VBFixedString(40)> Public name0 As String
        <VBFixedString(15)> Public first0 As String
        <VBFixedString(30)> Public contact0 As String
        <VBFixedString(40)> Public add0 As String
        <VBFixedString(30)> Public city0 As String
        <VBFixedString(8)> Public post0 As String
        <VBFixedString(40)> Public Dadd0 As String
        <VBFixedString(30)> Public Dcity0 As String
        <VBFixedString(8)> Public Dpost0 As String
        <VBFixedString(1)> Public add2tag0 As String
        <VBFixedString(1)> Public sentEmail0 As String
        <VBFixedString(14)> Public ph0 As String
        <VBFixedString(14)> Public fax0 As String
        <VBFixedString(14)> Public MOB0 As String
        <VBFixedString(2)> Public term0 As String
        <VBFixedString(1)> Public rate0 As String
        <VBFixedString(1)> Public md0 As String
        <VBFixedString(2)> Public IDay0 As String
        <VBFixedString(2)> Public IMonth0 As String
        <VBFixedString(4)> Public IYear0 As String
        ''' <summary>
        ''' order0 begins at character 323. The second search span, characters 323-400, runs through
        ''' taxnum0.
        ''' </summary>
        <VBFixedString(16)> Public order0 As String
        <VBFixedString(16)> Public spare10 As String
        <VBFixedString(16)> Public code0 As String
        <VBFixedString(16)> Public job0 As String
        <VBFixedString(14)> Public taxnum0 As String
        <VBFixedString(8)> Public crdate0 As String
        ''' <summary>
        ''' invTotal0 is characters 409-419, one wider than the other money fields. LOADInvListFile
        ''' adds it to listtot through Val, so blank or non-numeric text counts as 0.
        ''' </summary>
        <VBFixedString(11)> Public invTotal0 As String
        <VBFixedString(10)> Public PartPaid0 As String
        <VBFixedString(10)> Public LabourTot0 As String
        <VBFixedString(10)> Public invtaxtot0 As String
        <VBFixedString(10)> Public ProfitXTaxTot0 As String
        <VBFixedString(14)> Public pointBAL0 As String
        ''' <summary>
        ''' Staff0 is characters 474-476. It is what the staff filter compares after Val.
        ''' </summary>
        <VBFixedString(3)> Public Staff0 As String
        <VBFixedString(10)> Public PaymentType0 As String
        <VBFixedString(1)> Public locktag0 As String
        <VBFixedString(1)> Public doctag0 As String
        <VBFixedString(1)> Public hiretag0 As String
        ''' <summary>
        ''' In the file this is characters 490-494, but the list never reads it. It is filled with
        ''' the entry's list position instead.
        ''' </summary>
        <VBFixedString(5)> Public ArayRecNum0 As String
        <VBFixedString(5)> Public time0 As String
        <VBFixedString(5)> Public pda0 As String
        <VBFixedString(8)> Public notUsed0 As String
    End Structure

    ''' <summary>
    ''' One ledger record of a month file (.LG6). Characters 6-8 are the category and 9-10 the
    ''' month, which is how FindEmptyLedRec finds a free record.
    ''' </summary>
    Public Structure LedRec
        ''' <summary>
        ''' saveDayToLedger writes "00000" here, so this field fills characters 1-5.
        ''' </summary>
        <VBFixedString(5)> Public AcctSuppNum0 As String
        ''' <summary>
        ''' cat0 is characters 6-8. saveDayToLedger always writes a value from 101 to 150, so any
        ''' record it writes fails the zero-category test in FindEmptyLedRec.
        ''' </summary>
        <VBFixedString(3)> Public cat0 As String
        <VBFixedString(2)> Public mon0 As String
        <VBFixedString(2)> Public day0 As String
        <VBFixedString(4)> Public year0 As String
        <VBFixedString(8)> Public inv0 As String
        <VBFixedString(15)> Public order0 As String
        <VBFixedString(40)> Public dis0 As String
        <VBFixedString(40)> Public nam0 As String
        <VBFixedString(2)> Public BANK0 As String
        <VBFixedString(10)> Public chk0 As String
        ''' <summary>
        ''' Eleven characters fit the "#00000000.00" format saveDayToLedger uses, for amounts below
        ''' 100000000.
        ''' </summary>
        <VBFixedString(11)> Public RecTot0 As String
        <VBFixedString(11)> Public RecPer0 As String
        ''' <summary>
        ''' Nine characters fit the "#000000.00" format used for the tax.
        ''' </summary>
        <VBFixedString(9)> Public tax0 As String
        <VBFixedString(2)> Public remit0 As String
        <VBFixedString(2)> Public deposit0 As String
        <VBFixedString(1)> Public bkrec0 As String
        ''' <summary>
        ''' saveDayToLedger fills this with dateyear0 followed by datemonth0, which gives 6
        ''' characters when those are 4 and 2 long.
        ''' </summary>
        <VBFixedString(6)> Public crdate0 As String
        ''' <summary>
        ''' 25 characters, written by saveDayToLedger as " " plus 24 spaces. branchdep0 and
        ''' accountdep0 are filled the same way to 28.
        ''' </summary>
        <VBFixedString(25)> Public bankname0 As String
        <VBFixedString(28)> Public branchdep0 As String
        <VBFixedString(28)> Public accountdep0 As String
        <VBFixedString(1)> Public locktag0 As String
        <VBFixedString(5)> Public araynum0 As String
        <VBFixedString(10)> Public reconDate0 As String
        <VBFixedString(1)> Public spare0 As String
    End Structure

    ''' <summary>One sale of a day-takings file (190 characters), as Loaddaytake reads it.</summary>
    Public Structure DayTake
        Public day0, invoiceNo0, Name0, Stat0, tottax0, total0, cashout0, cash0, Cheque0 As String
        Public card10, card20, card30, card40, card50, eftpos0, cost0, onAccount0, chequeNo0 As String
    End Structure

    ''' <summary>One archived sale line of a -bot archive file (160 characters).</summary>
    Public Structure PosItem
        Public recordNum0, FileName0, Qty0, partnum0, partname0, Points0, cost0, tax0, Sell0 As String
        Public Retail0, Bulk0, Trade0, Wholesale0, TaxBeforMarkup0, linkQty0, posInvRecnum0, spare0 As String
    End Structure

    ''' <summary>The lines of one sale.</summary>
    Public Structure PosBot
        Public posItem0() As PosItem
    End Structure

    ''' <summary>One line of an invoice bottom record.</summary>
    Public Structure IvLine
        ''' <summary>
        ''' Each line is 15 + 45 = 60 characters.
        ''' </summary>
        <VBFixedString(15)> Public partnum0 As String
        <VBFixedString(45)> Public partname0 As String
    End Structure

    ''' <summary>One invbot.iv4 record: the 20 lines of an invoice page.</summary>
    Public Structure IvBot
        ''' <summary>
        ''' VBFixedArray(19) gives bounds 0-19. That makes 20 lines of 60, or 1200 characters, which
        ''' matches StrIvBot, so one invbot.iv4 record can be read either as lines or as a single
        ''' string.
        ''' </summary>
        <VBFixedArray(19)> Public line0() As IvLine
    End Structure

    ''' <summary>An invbot.iv4 record read as one string.</summary>
    Public Structure StrIvBot
        <VBFixedString(1200)> Public str0 As String
    End Structure

    ''' <summary>An invbot2.iv4 record read as one string.</summary>
    Public Structure StrIvBot2
        ''' <summary>
        ''' LOADInvListFile reads this at the record number held in characters 11-15 of the header.
        ''' It does so only when bot2 is 1 and that number is above 0.
        ''' </summary>
        <VBFixedString(1200)> Public str20 As String
    End Structure

    ''' <summary>One customer or supplier record.</summary>
    Public Structure CustRec
        ''' <summary>
        ''' ClearcustRecord fills custnum0 with 5 spaces and name0 with 40.
        ''' </summary>
        <VBFixedString(5)> Public custnum0 As String
        <VBFixedString(40)> Public name0 As String
    End Structure

    ''' <summary>One hotkey of the till screen.</summary>
    Public Structure HotKey
        <VBFixedString(1)> Public AskQut0 As String
        <VBFixedString(1)> Public AskPrice0 As String
        <VBFixedString(1)> Public AskDis0 As String
        <VBFixedString(1)> Public findpartnum0 As String
        <VBFixedString(1)> Public findpartdes0 As String
        <VBFixedString(1)> Public findpartcatalog0 As String
        <VBFixedString(1)> Public findpartgroup0 As String
        <VBFixedString(1)> Public findpartnote0 As String
        <VBFixedString(30)> Public finddata0 As String
        <VBFixedString(20)> Public caption0 As String
        <VBFixedString(1)> Public color0 As String
        <VBFixedString(1)> Public hotmode0 As String
        <VBFixedString(1)> Public fullList0 As String
        <VBFixedString(1)> Public exstend0 As String
        <VBFixedString(1)> Public Precode0 As String
        <VBFixedString(5)> Public discount0 As String
    End Structure

    Public Structure AllSetup
        Public InvPerBook0 As String
    End Structure

    Public Structure LastInvNo
        Public Number0 As String
    End Structure

    ''' <summary>One stock record (416 characters), as LOADpartFile reads it.</summary>
    Public Structure Part
        Public recordNum0, groupNam0, partnum0, partname0, catalogNum0, LinkPartNum0, LinkPartQut0 As String
        Public LinkPartrecnum0, minstk0, Points0, Musthave0, Build0, AskQut0, AskPrice0, AskDiscount0 As String
        Public AskCostAt0, buy0, cost0, tax0, wholeSale0, Bulk0, Trade0, Retail0, RollBackCode0, RBPoints0 As String
        Public buy20, cost20, wholeSale20, bulk20, Trade20, Retail20, PerPack0, NormHeld0, ReOrderAt0 As String
        Public Stock0, OnOrder0, PartDate0, SuppAct0, AddValInStock0, TaxBeforMarkup0, categoryNum0 As String
        Public TempTag0, NoPrint0, Documents0, partpict0, bin0, Hire0, backord0, oldStock0, partnote0 As String
    End Structure

    ''' <summary>
    ''' cat0 is dimensioned to 150, the highest category saveDayToLedger posts.
    ''' </summary>
    Public Structure Cat
        <VBFixedString(3)> Public catrec0 As String
        <VBFixedString(25)> Public catnam0 As String
        <VBFixedString(1)> Public catgroup0 As String
        <VBFixedString(3)> Public catper0 As String
        <VBFixedString(3)> Public Field10 As String
        <VBFixedString(3)> Public Field20 As String
        <VBFixedString(3)> Public Field30 As String
        <VBFixedString(3)> Public Field40 As String
        <VBFixedString(1)> Public tag0 As String
    End Structure

    ''' <summary>
    ''' bank0 is dimensioned to 20, so banks 1-20, the range saveDayToLedger accepts, all fall
    ''' inside it.
    ''' </summary>
    Public Structure Bank
        <VBFixedString(25)> Public bankname0 As String
        <VBFixedString(10)> Public banklastchq0 As String
        <VBFixedString(20)> Public bankactnum0 As String
        <VBFixedString(1)> Public reconlock0 As String
        <VBFixedString(10)> Public bankspare0 As String
        <VBFixedString(5)> Public Expiry0 As String
        <VBFixedString(20)> Public cardname0 As String
    End Structure

    Public Structure User
        <VBFixedString(2)> Public userNum0 As String
        <VBFixedString(14)> Public username0 As String
        <VBFixedString(50)> Public userEmail0 As String
        <VBFixedString(4)> Public userpin0 As String
    End Structure

    ''' <summary>One deposit record, kept as one string.</summary>
    Public Structure Deposit
        <VBFixedString(80)> Public str0 As String
    End Structure

    ' The data folder, ending in a path separator, and this till and today, set by the caller.
    Public NetPath, computer, dateday0, datemonth0, dateyear0 As String
    ' Today as year*360 + month*30 + day, set by the caller.
    Public todaynumber As Integer
    Public custrecnum, CNT, I, J, K As Integer
    ''' <summary>
    ''' For status P, listpaid gains the full total. Otherwise listpaid gains the part paid and
    ''' listNPaid the rest. For example, total 100 with 40 paid under status N adds 100, 40 and 60.
    ''' </summary>
    Public listtot, listpaid, listNPaid As Decimal
    Public arctot, archcost, archpaid, archNPaid, archTax, archCashout, archCash, archChq, archEftpos, archCards As Decimal
    Public taxontype(), taxontypeTill() As Decimal
    Public Due(0), overDue(0) As Decimal
    ' One entry per archived sale number, filled by the caller: "1" to load it, then its retail.
    Public ivtaged() As String

    Public PosTop0 As PosTop
    Public toparay0() As PosTop
    ''' <summary>
    ''' IvTopRec0 is used here only so IvTopLn can be measured from it.
    ''' </summary>
    Public IvTopRec0 As InvTop
    ''' <summary>
    ''' Bounds 0-50000. ivcount rises before each store, and the cap is checked before that, so
    ''' entries fill 1-50000 and index 0 stays unused by the list.
    ''' </summary>
    Public IvAray0(50000) As InvTop
    ''' <summary>
    ''' saveDayToLedger fills LEDrec0, and saveone with typ 15 writes it.
    ''' </summary>
    Public LEDrec0 As LedRec
    Public DayTakeAy0() As DayTake
    ''' <summary>
    ''' Allocated with bounds 0-500, so a sale holds up to 501 lines.
    ''' </summary>
    Public posBot0 As PosBot = New PosBot With {.posItem0 = New PosItem(500) {}}
    Public parch0(100000) As PosItem
    ''' <summary>
    ''' The 20 lines are allocated up front. LOADInvListFile passes ArrayIsDynamic False to FileGet,
    ''' which fills the array at its existing size.
    ''' </summary>
    Public IvBot10 As IvBot = New IvBot With {.line0 = New IvLine(19) {}}
    Public strivbot10 As StrIvBot
    Public strivbot20 As StrIvBot2
    Public custrec0, CHECKcust0 As CustRec
    ''' <summary>
    ''' LOADInvListFile indexes this by account number, so account numbers above 20000 fall outside
    ''' it.
    ''' </summary>
    Public custaray0(20000) As CustRec
    Public hotkey0() As HotKey
    Public AllSetup0 As AllSetup
    ''' <summary>
    ''' saveDayToLedger appends Number0 to the ledger description.
    ''' </summary>
    Public lastinvNo0 As LastInvNo
    Public Part0(), parttemp0() As Part
    Public cat0(150) As Cat
    Public bank0(20) As Bank
    Public User0(50) As User
    Public deposit0(1000) As Deposit

    ''' <summary>
    ''' Each length comes from the fixed-string widths: 512 here, 1200 for both bottom files, 338
    ''' for postopln and 271 for RCln. These are the record lengths passed to FileOpen, and
    ''' FindEmptyLedRec divides the file size by them. For example, a 2710-byte .LG6 file holds 10
    ''' records.
    ''' </summary>
    Public IvTopLn As Integer = Len(IvTopRec0)
    Public IvbotLn As Integer = Len(strivbot10)
    Public Ivbot2Ln As Integer = Len(strivbot20)
    Public postopln As Integer = Len(PosTop0)
    Public RCln As Integer = Len(LEDrec0)
    ' The code page that FilePut and FileGet keep strings in; the routines that read records as
    ' text decode them with it, so an accented letter reads back as it was written.
    Public RecEncoding As Text.Encoding = Text.Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage)

End Module
