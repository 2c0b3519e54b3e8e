' Writes one point-of-sale till day total as a ledger record. It also finds the first free ledger
' slot for a month, and builds a filtered in-memory list of invoice headers from a book's
' fixed-width invoice files. saveDayToLedger fills the shared LEDrec0 record and passes it to
' saveone. FindEmptyLedRec and LOADInvListFile read fixed-length records as character blocks
' through a StreamReader using RecEncoding. LOADInvListFile appends matches to the shared IvAray0
' array and adds to listtot, listpaid and listNPaid without resetting them, so repeated calls
' accumulate. Both readers retry lock errors once a second and ask the user after six failures.
Imports System.IO

Partial Module rwmod
    Public Sub saveDayToLedger(ByVal filedate0 As String, ByVal cat As String, ByVal bank As String, ByVal amount As String, ByVal taxt As Decimal, ByVal type As String)
        Dim POpre$
        ' The order reference is the current month and day, "PS" and the trimmed computer name.
        POpre = datemonth0 & dateday0 & "PS" & Trim(computer)
        ' Any category outside 101 to 150, including non-numeric text that Val reads as 0, becomes
        ' 101; "7" is stored as "101" and "120" stays "120".
        If Val(cat) > 150 Or Val(cat) < 101 Then cat = "101"
        LEDrec0.cat0 = Trim(Format$(Val(cat), "000"))
        ' The first two characters of filedate0 are taken as the month and its last four as the
        ' year.
        LEDrec0.mon0 = Left$(filedate0, 2)
        LEDrec0.inv0 = " "
        LEDrec0.order0 = Trim(POpre) & " "
        LEDrec0.dis0 = "Last Pos Invoice " & lastinvNo0.Number0
        LEDrec0.nam0 = type & " DAY Till " & computer
        LEDrec0.day0 = dateday0
        ' Bank numbers outside 1 to 20 fall back to 1 and are stored as two digits, so "5" becomes
        ' "05".
        If Val(bank) < 1 Or Val(bank) > 20 Then bank = "1"
        LEDrec0.BANK0 = Trim(Format$(Val(bank), "00"))
        ' Padding then cutting keeps this field at exactly 10 characters whatever the length of
        ' type.
        LEDrec0.chk0 = Mid$((type & Space(10)), 1, 10)
        ' Amounts get at least eight integer digits and two decimals, so "12.5" becomes
        ' "00000012.50"; tax uses six integer digits, so 3.456 becomes "000003.46".
        LEDrec0.RecTot0 = Trim(Format$(Val(amount), "#00000000.00"))
        LEDrec0.RecPer0 = Trim(Format$(0, "#00000000.00"))
        LEDrec0.tax0 = Trim(Format$(taxt, "#000000.00"))
        LEDrec0.remit0 = "  "
        LEDrec0.deposit0 = "  "
        LEDrec0.bkrec0 = "0"
        LEDrec0.crdate0 = dateyear0 & datemonth0
        LEDrec0.year0 = Right$(filedate0, 4)
        ' Unused text fields are filled with spaces so every field keeps its fixed width in the
        ' record.
        LEDrec0.bankname0 = " " & Space(24)
        LEDrec0.branchdep0 = " " & Space(27)
        LEDrec0.accountdep0 = " " & Space(27)
        LEDrec0.araynum0 = " "
        LEDrec0.locktag0 = "0"
        LEDrec0.reconDate0 = Space(10)
        LEDrec0.AcctSuppNum0 = "00000"
        LEDrec0.spare0 = " "
        Dim openname$ = filedate0 & ".LG6"
        ' The record goes through saveone to the ledger file named after filedate0 with the .LG6
        ' extension.
        saveone(openname, 0, 0, 15, RCln)
    End Sub
    ''' <summary>
    ''' Returns in rcnum the 1-based number of the first record whose characters 6 to 8 read as zero
    ''' and whose characters 9 and 10 equal the month in the first two characters of openname. A
    ''' missing file gives rcnum 1 with endi 1, and endi 0 signals a failure.
    ''' </summary>
    Public Sub FindEmptyLedRec(ByVal openname As String, ByRef endi As Integer, ByRef rcnum As Integer, ByVal ln As Integer)
        Dim errcount = 0
        Dim openfile As IO.FileStream
        Dim R As IO.StreamReader
        On Error GoTo ferror0
        endi = 1
        Dim openfile2 As New IO.FileInfo(NetPath & openname)
        If openfile2.Exists = False Then
            rcnum = 1
            Exit Sub
        Else
            openfile = New FileStream(NetPath & openname, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, ln)
            ' Length / ln is a Double and is rounded to the nearest integer when assigned to endi.
            endi = openfile.Length / ln
            Dim I As Integer
            With openfile
                R = New IO.StreamReader(openfile, RecEncoding)
                Dim anarray(ln) As Char
                For I = 1 To endi
                    R.ReadBlock(anarray, 0, ln)
                    If Val(Mid$(anarray, 6, 3)) = 0 And Val(Mid$(anarray, 9, 2)) = Val(Left(openname, 2)) Then
                        rcnum = I
                        Exit For
                    End If
                Next
                rcnum = I
                endi = rcnum
                R = Nothing
                .Close()
                Exit Sub
            End With
        End If
ferror0:
        ' Errors 70 and 75 are sharing or access failures. The handler waits one second and Resume
        ' retries the failing statement. On the sixth failure the user chooses: Retry resets the
        ' count, and Cancel falls through to the failure path.
        If Err.Number = 70 Or Err.Number = 75 Then
            Threading.Thread.Sleep(1000)
            errcount += 1
            If errcount = 6 Then
                If MsgBox(openname & " is " & Err.Description & " - " & Str(Err.Number), MsgBoxStyle.SystemModal Or MsgBoxStyle.RetryCancel, "File Locked") = MsgBoxResult.Retry Then errcount = 0 : Resume
            Else
                Resume
            End If
        End If 'lock violation
        ' Any other error, or Cancel, closes the file, reports the record reached and sets endi to
        ' 0.
        R = Nothing
        If Not openfile Is Nothing Then openfile.Close()
        MsgBox(openname & Str(I) & " Record could not be loaded " & Err.Description & " FindEmptyLedRec")
        endi = 0
    End Sub
    ''' <summary>
    ''' Appends to IvAray0 each header record from prefix &amp; "invtop.iv4" that passes every
    ''' filter, continuing from the caller's ivcount. Zero filter values switch that filter off.
    ''' </summary>
    Public Sub LOADInvListFile(ByVal prefix As String, ByRef ivcount As Integer, ByVal findtext As String, ByVal staff As Integer, ByVal paytype As Integer, ByVal invType As String, ByVal actnum As Integer, ByVal bot1 As Integer, ByVal bot2 As Integer, ByVal printed As Integer, ByVal firstlineshow As Integer)
        Dim nameArray, getbot As String
        Dim openfile3 As FileStream
        Dim R As IO.StreamReader
        Dim endi As Integer
        Dim errcount = 0
        On Error GoTo L1
        ' A missing or empty header file returns at once and leaves ivcount and the totals
        ' untouched.
        If File.Exists(NetPath & prefix & "invtop.iv4") = False Then
            endi = 0
            Exit Sub
        End If
        openfile3 = New FileStream(NetPath & prefix & "invtop.iv4", FileMode.Open, FileAccess.Read, FileShare.ReadWrite, IvTopLn)
        endi = openfile3.Length / IvTopLn
        Dim dueday As Double
        If endi = 0 Then
            If Not openfile3 Is Nothing Then openfile3.Close()
            Exit Sub
        End If
        saveone(prefix & "invbot2.iv4", 0, 0, 100, Ivbot2Ln)
        ' Both bottom files are held with a read/write lock on file numbers 1 and 2, and only the
        ' FileClose calls below release them.
        FileOpen(1, NetPath & prefix & "invbot.iv4", OpenMode.Random, OpenAccess.Default, OpenShare.LockReadWrite, IvbotLn)
        FileOpen(2, NetPath & prefix & "invbot2.iv4", OpenMode.Random, OpenAccess.Default, OpenShare.LockReadWrite, Ivbot2Ln)
        With openfile3
            R = New IO.StreamReader(openfile3, RecEncoding)
            Dim anarray(IvTopLn) As Char
            CNT = 0
            For I = 1 To endi
                getbot = Space(IvbotLn)
                R.ReadBlock(anarray, 0, IvTopLn)
                ' The list stops growing once ivcount passes 49999.
                If ivcount > 49999 Then Exit For
                If actnum > 0 Then
                    ' An invoice matches the account if either its own account (characters 16 to
                    ' 20) or its linked account (21 to 25) equals actnum.
                    If Not actnum = CInt(Val(Mid$(anarray, 16, 5))) And Not actnum = CInt(Val(Mid$(anarray, 21, 5))) Then Continue For
                End If
                If paytype > 0 Then
                    ' Character 7 is the status: paytype 1 drops paid "P" invoices and paytype 2
                    ' keeps only them.
                    If paytype = 1 And Mid$(anarray, 7, 1) = "P" Then Continue For
                    If paytype = 2 And Not Mid$(anarray, 7, 1) = "P" Then Continue For
                End If
                If staff > 0 Then If Not staff = CInt(Val(Mid$(anarray, 474, 3))) Then Continue For
                If paytype < 2 Then
                    ' invType lists the accepted status letters, so "NL" keeps "N" and "L"
                    ' invoices and skips "P". The "-" prefix means a "-" status always passes.
                    If Not Trim(invType) = "" Then If InStr("-" & invType, Mid$(anarray, 7, 1)) = 0 Then Continue For
                End If
                ' With printed = 1, an invoice needs a non-zero print flag (character 8) or
                ' sent-email flag (character 268).
                If printed = 1 Then If Val(Mid$(anarray, 8, 1)) = 0 And Val(Mid$(anarray, 268, 1)) = 0 Then Continue For
                If Not Trim(findtext) = "" Then
                    ' Only the record text is uppercased here, not findtext.
                    nameArray = UCase(Mid$(anarray, 26, 285) & " " & Mid$(anarray, 323, 78))
                    If InStr(nameArray, findtext) > 0 Then GoTo nray
                Else
                    GoTo nray
                End If
                If bot1 = 0 And bot2 = 0 Then Continue For 'no text to comp. top only
                FileGet(1, strivbot10, I)
                getbot = strivbot10.str0
                If InStr(UCase(getbot), findtext) > 0 Then
                    'all right
                Else
                    ' Characters 11 to 15 give the second-page record number, and 0 means there is
                    ' no second page to search.
                    K = Val(Mid$(anarray, 11, 5)) 'recnum for iv bottom 2
                    If bot2 = 1 And K > 0 Then 'search 2 file too
                        FileGet(2, strivbot20, K)
                        getbot = strivbot20.str20
                        If InStr(UCase(getbot), findtext) > 0 Then
                            GoTo nray
                        End If
                    End If
                    Continue For
                End If
nray:
                ivcount += 1
                ' recordnum0 keeps the file record number, while ArayRecNum0 below holds the
                ' position in the list.
                IvAray0(ivcount).recordnum0 = I.ToString
                IvAray0(ivcount).IPre0 = prefix
                IvAray0(ivcount).Stat0 = Mid$(anarray, 7, 1)
                IvAray0(ivcount).printStat0 = Mid$(anarray, 8, 1)
                IvAray0(ivcount).PageLen0 = Mid$(anarray, 9, 2)
                IvAray0(ivcount).Page2recnum0 = Mid$(anarray, 11, 5)
                IvAray0(ivcount).Actnum0 = Format$(Val(Mid$(anarray, 16, 5)), "00000")
                IvAray0(ivcount).LinkedActnum0 = Mid$(anarray, 21, 5)
                ' When one customer's invoices are listed and the header name matches the
                ' customer, firstlineshow = 1 shows the first line's part number and name instead.
                If actnum > 1 And UCase(Trim(custaray0(actnum).name0)) = UCase(Trim(Mid$(anarray, 26, 40))) And firstlineshow = 1 Then
                    FileGet(1, IvBot10.line0, I, False, False)
                    getbot = IvBot10.line0(1).partname0
                    IvAray0(ivcount).name0 = Trim(IvBot10.line0(0).partnum0) & " " & IvBot10.line0(0).partname0
                Else
                    IvAray0(ivcount).name0 = Mid$(anarray, 26, 40)
                End If
                IvAray0(ivcount).first0 = Mid$(anarray, 66, 15)
                IvAray0(ivcount).contact0 = Mid$(anarray, 81, 30)
                IvAray0(ivcount).add0 = Mid$(anarray, 111, 40)
                IvAray0(ivcount).city0 = Mid$(anarray, 151, 30)
                IvAray0(ivcount).post0 = Mid$(anarray, 181, 8)
                IvAray0(ivcount).Dadd0 = Mid$(anarray, 189, 40)
                IvAray0(ivcount).Dcity0 = Mid$(anarray, 229, 30)
                IvAray0(ivcount).Dpost0 = Mid$(anarray, 259, 8)
                IvAray0(ivcount).add2tag0 = Mid$(anarray, 267, 1)
                IvAray0(ivcount).sentEmail0 = Mid$(anarray, 268, 1)
                IvAray0(ivcount).ph0 = Mid$(anarray, 269, 14)
                IvAray0(ivcount).fax0 = Mid$(anarray, 283, 14)
                IvAray0(ivcount).MOB0 = Mid$(anarray, 297, 14)
                IvAray0(ivcount).term0 = Format$(Val(Mid$(anarray, 311, 2)), "00")
                IvAray0(ivcount).rate0 = Mid$(anarray, 313, 1)
                IvAray0(ivcount).md0 = Mid$(anarray, 314, 1)
                IvAray0(ivcount).IDay0 = Mid$(anarray, 315, 2)
                IvAray0(ivcount).IMonth0 = Mid$(anarray, 317, 2)
                IvAray0(ivcount).IYear0 = Mid$(anarray, 319, 4)
                IvAray0(ivcount).order0 = Mid$(anarray, 323, 16)
                IvAray0(ivcount).spare10 = Mid$(anarray, 339, 16)
                IvAray0(ivcount).code0 = Mid$(anarray, 355, 16)
                IvAray0(ivcount).job0 = Mid$(anarray, 371, 16)
                IvAray0(ivcount).taxnum0 = Mid$(anarray, 387, 14)
                IvAray0(ivcount).crdate0 = Mid$(anarray, 401, 8)
                IvAray0(ivcount).invTotal0 = Mid$(anarray, 409, 11)
                IvAray0(ivcount).PartPaid0 = Mid$(anarray, 420, 10)
                IvAray0(ivcount).LabourTot0 = Mid$(anarray, 430, 10)
                IvAray0(ivcount).invtaxtot0 = Mid$(anarray, 440, 10)
                IvAray0(ivcount).ProfitXTaxTot0 = Mid$(anarray, 450, 10)
                IvAray0(ivcount).pointBAL0 = Mid$(anarray, 460, 14)
                IvAray0(ivcount).Staff0 = Mid$(anarray, 474, 3)
                IvAray0(ivcount).PaymentType0 = Mid$(anarray, 477, 10)
                IvAray0(ivcount).locktag0 = Mid$(anarray, 487, 1)
                IvAray0(ivcount).doctag0 = Mid$(anarray, 488, 1)
                IvAray0(ivcount).hiretag0 = Mid$(anarray, 489, 1)
                IvAray0(ivcount).ArayRecNum0 = Format$(ivcount, "00000")
                IvAray0(ivcount).time0 = Mid$(anarray, 495, 5)
                IvAray0(ivcount).pda0 = Mid$(anarray, 500, 5)
                IvAray0(ivcount).notUsed0 = Mid$(anarray, 505, 8)
                ' A paid invoice counts fully as paid. Otherwise, a total of 100 with 30 part-paid
                ' adds 30 to listpaid and 70 to listNPaid.
                listtot += CDec(Val(IvAray0(ivcount).invTotal0))
                If IvAray0(ivcount).Stat0 = "P" Then
                    listpaid += CDec(Val(IvAray0(ivcount).invTotal0))
                Else
                    listpaid += CDec(Val(IvAray0(ivcount).PartPaid0))
                    listNPaid += CDec(Val(IvAray0(ivcount).invTotal0) - Val(IvAray0(ivcount).PartPaid0))
                End If
                If IvAray0(ivcount).Stat0 = "N" Or IvAray0(ivcount).Stat0 = "L" Or IvAray0(ivcount).Stat0 = "H" Then
                    ' The due day uses 360-day years and 30-day months. For 10/03/2024 with term
                    ' 14 and md0 not "M", it is 728640 + 90 + 14 + 10 + 1 = 728755. An "M" invoice
                    ' uses 31 in place of the invoice day plus one.
                    dueday = (Val(IvAray0(ivcount).IYear0) * 360) + (Val(IvAray0(ivcount).IMonth0) * 30) + Val(IvAray0(ivcount).term0)
                    If IvAray0(ivcount).md0 = "M" Then dueday = dueday + 30 + 1 Else dueday = dueday + Val(IvAray0(ivcount).IDay0) + 1
                    ' Unpaid N, L and H invoices are marked "O" once todaynumber reaches the due
                    ' day; other statuses keep the file's hire tag.
                    If todaynumber >= dueday Then IvAray0(ivcount).hiretag0 = "O" Else IvAray0(ivcount).hiretag0 = " "
                End If
            Next
            R = Nothing
            FileClose(1)
            FileClose(2)
            If Not openfile3 Is Nothing Then openfile3.Close()
            Exit Sub
        End With
L1:
        ' Error 57, a device I/O error, is retried here too, with the same six-try prompt as
        ' FindEmptyLedRec.
        If Err.Number = 70 Or Err.Number = 75 Or Err.Number = 57 Then
            Threading.Thread.Sleep(1000)
            errcount += 1
            If errcount = 6 Then
                If MsgBox("book " & prefix & Str(I) & " is " & Err.Description & " - " & Str(Err.Number), MsgBoxStyle.SystemModal Or MsgBoxStyle.RetryCancel, "saveone error") = MsgBoxResult.Retry Then errcount = 0 : Resume
            Else
                Resume
            End If
        End If 'lock violation
        ' On failure, the entries already appended stay in IvAray0 and ivcount keeps counting
        ' them.
        R = Nothing
        If Not openfile3 Is Nothing Then openfile3.Close()
        FileClose(1)
        FileClose(2)
        MsgBox("book " & prefix & Str(I) & " Record could not be loaded " & Err.Number & "<" & Err.Description & " LOADInvListFile")
        endi = 0
    End Sub
End Module
