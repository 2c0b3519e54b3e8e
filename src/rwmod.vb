' Loads a day's takings file of fixed-width records into the shared array DayTakeAy0, and writes
' one ledger record for a payment against the current invoice. Loaddaytake first opens the file
' exclusively to test for a lock, then reopens it shared and parses each record by column
' position. While parsing it builds grand totals, totals for records with status "T", and
' per-tender tax shares in taxontype and taxontypeTill. saveinvToLedger fills LEDrec0 from PosTop0
' and hands it to saveone. Both routines use GettaxonsubF to work out the tax share of a tender
' amount.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility

Partial Module rwmod

    ''' <summary>
    ''' Reads records of ln characters each from NetPath &amp; openname and returns the record count
    ''' in endi, or 0 after a failure. Slot 0 of DayTakeAy0 holds grand totals, slot 1 holds totals
    ''' of status "T" records, and records are stored from slot 2.
    ''' </summary>
    Sub Loaddaytake(ByVal openname As String, ByRef endi As Integer, ByVal ln As Integer)
        Dim scnt As Integer
        Dim tries As Integer
        Dim fstream As System.IO.FileStream
        Dim sreader As System.IO.StreamReader
        On Error GoTo ErrorHandler
        ' The exclusive open on channel 2 tests for a lock. If another process holds the file,
        ' error 70 or 75 goes to the handler, which retries this statement. The channel is then
        ' closed and the file reopened shared for reading.
        FileOpen(2, NetPath & openname, OpenMode.Random, , OpenShare.LockReadWrite, ln)
        ' Format "0" rounds the record count: LOF 380 with ln 190 gives 2, and LOF 100 with ln 190
        ' gives 0.53, which becomes "1".
        endi = Format(LOF(2) / ln, "0")

        If endi = 0 Then
            FileClose(2)
            ' Only a file of zero bytes is deleted. The array is still sized so that callers can
            ' index slots 0 and 1.
            If FileLen(NetPath & openname) = 0 Then Kill(NetPath & openname)
            ReDim DayTakeAy0(endi + 100)
        Else

            FileClose(2)
            endi = 1

            fstream = New System.IO.FileStream(NetPath & openname, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite, ln)
            ' The count is taken again from the stream length, and the conversion to Integer
            ' rounds it.
            endi = fstream.Length / ln
            sreader = New System.IO.StreamReader(fstream, RecEncoding)
            ReDim DayTakeAy0(endi + 10)
            ' Each load clears the tax buckets. The loop fills 1 to 5 from the card columns, 6
            ' from cheque, 7 from eftpos and 8 from cash.
            ReDim taxontype(8)
            ReDim taxontypeTill(8)


            ' scnt starts at 1, so the first kept record lands in slot 2. At most endi records are
            ' kept, so endi + 10 slots are enough.
            scnt = 1

            Dim tmprec(ln) As Char
            For I = 1 To endi
                ' Each pass reads one record of ln characters. Mid then picks fields by 1-based
                ' column: day 1-2, invoice 3-10, name 11-50, status 51, tax 52-60, then
                ' ten-character money fields from 61.
                sreader.ReadBlock(tmprec, 0, ln)

                ' A record whose two-character day field evaluates to zero, such as "00" or
                ' blanks, is skipped and uses no slot.
                If Val(Mid(tmprec, 1, 2)) <> 0 Then
                    scnt = scnt + 1
                    DayTakeAy0(scnt).day0 = Mid(tmprec, 1, 2)
                    DayTakeAy0(scnt).invoiceNo0 = Mid(tmprec, 3, 8)
                    DayTakeAy0(scnt).Name0 = Mid(tmprec, 11, 40)
                    DayTakeAy0(scnt).Stat0 = Mid(tmprec, 51, 1)
                    DayTakeAy0(scnt).tottax0 = Mid(tmprec, 52, 9)
                    ' Totals are kept as strings and parsed again with Val on each add. For
                    ' example, slot 0 holding "10.5" plus a record of "2" gives 12.5.
                    DayTakeAy0(0).tottax0 = Val(DayTakeAy0(0).tottax0) + Val(DayTakeAy0(scnt).tottax0)
                    ' Only status "T" records add into slot 1, so slot 1 is always a subset of
                    ' slot 0.
                    If DayTakeAy0(scnt).Stat0 = "T" Then _
                    DayTakeAy0(1).tottax0 = Val(DayTakeAy0(1).tottax0) + Val(DayTakeAy0(scnt).tottax0)
                    DayTakeAy0(scnt).total0 = Mid(tmprec, 61, 10)
                    DayTakeAy0(0).total0 = Val(DayTakeAy0(0).total0) + Val(DayTakeAy0(scnt).total0)
                    If DayTakeAy0(scnt).Stat0 = "T" Then _
                    DayTakeAy0(1).total0 = Val(DayTakeAy0(1).total0) + Val(DayTakeAy0(scnt).total0)
                    DayTakeAy0(scnt).cashout0 = Mid(tmprec, 71, 10)
                    DayTakeAy0(0).cashout0 = Val(DayTakeAy0(0).cashout0) + Val(DayTakeAy0(scnt).cashout0)
                    If DayTakeAy0(scnt).Stat0 = "T" Then _
                    DayTakeAy0(1).cashout0 = Val(DayTakeAy0(1).cashout0) + Val(DayTakeAy0(scnt).cashout0)
                    ' Name0 of slot 0 is used as a running sum of total minus cashout for invoice
                    ' numbers containing "#". A total of 50 with cashout 20 adds 30.
                    If InStr(DayTakeAy0(scnt).invoiceNo0, "#") > 0 Then DayTakeAy0(0).Name0 = Val(DayTakeAy0(0).Name0) + (Val(DayTakeAy0(scnt).total0) - Val(DayTakeAy0(scnt).cashout0))
                    DayTakeAy0(scnt).cash0 = Mid(tmprec, 81, 10)
                    DayTakeAy0(0).cash0 = Val(DayTakeAy0(0).cash0) + Val(DayTakeAy0(scnt).cash0)
                    If Val(DayTakeAy0(scnt).cash0) <> 0 And DayTakeAy0(scnt).Stat0 = "T" Then
                        DayTakeAy0(1).cash0 = Val(DayTakeAy0(1).cash0) + Val(DayTakeAy0(scnt).cash0)
                        ' GettaxonsubF receives the tender amount, the invoice total and the
                        ' invoice tax. taxontypeTill only gathers status "T" records, while
                        ' taxontype gathers all of them.
                        taxontypeTill(8) = taxontypeTill(8) + GettaxonsubF(Val(DayTakeAy0(scnt).cash0), Val(DayTakeAy0(scnt).total0), Val(DayTakeAy0(scnt).tottax0))
                    End If
                    ' Bucket 8 is updated for every kept record, even with zero cash, whereas slot
                    ' 1 and taxontypeTill need nonzero cash.
                    taxontype(8) = taxontype(8) + GettaxonsubF(Val(DayTakeAy0(scnt).cash0), Val(DayTakeAy0(scnt).total0), Val(DayTakeAy0(scnt).tottax0))
                    DayTakeAy0(scnt).Cheque0 = Mid(tmprec, 91, 10)
                    If Val(DayTakeAy0(scnt).Cheque0) <> 0 Then
                        DayTakeAy0(0).Cheque0 = Val(DayTakeAy0(0).Cheque0) + Val(DayTakeAy0(scnt).Cheque0)
                        If DayTakeAy0(scnt).Stat0 = "T" Then
                            DayTakeAy0(1).Cheque0 = Val(DayTakeAy0(1).Cheque0) + Val(DayTakeAy0(scnt).Cheque0)
                            taxontypeTill(6) = taxontypeTill(6) + GettaxonsubF(Val(DayTakeAy0(scnt).Cheque0), Val(DayTakeAy0(scnt).total0), Val(DayTakeAy0(scnt).tottax0))
                        End If
                    End If
                    ' Bucket 6 follows the same pattern for cheques. The card and eftpos blocks
                    ' below repeat it with their own columns and buckets.
                    taxontype(6) = taxontype(6) + GettaxonsubF(Val(DayTakeAy0(scnt).Cheque0), Val(DayTakeAy0(scnt).total0), Val(DayTakeAy0(scnt).tottax0))
                    DayTakeAy0(scnt).card10 = Mid(tmprec, 101, 10)
                    If Val(DayTakeAy0(scnt).card10) <> 0 Then
                        DayTakeAy0(0).card10 = Val(DayTakeAy0(0).card10) + Val(DayTakeAy0(scnt).card10)
                        If DayTakeAy0(scnt).Stat0 = "T" Then
                            DayTakeAy0(1).card10 = Val(DayTakeAy0(1).card10) + Val(DayTakeAy0(scnt).card10)
                            taxontypeTill(1) = taxontypeTill(1) + GettaxonsubF(Val(DayTakeAy0(scnt).card10), Val(DayTakeAy0(scnt).total0), Val(DayTakeAy0(scnt).tottax0))
                        End If
                    End If
                    taxontype(1) = taxontype(1) + GettaxonsubF(Val(DayTakeAy0(scnt).card10), Val(DayTakeAy0(scnt).total0), Val(DayTakeAy0(scnt).tottax0))
                    DayTakeAy0(scnt).card20 = Mid(tmprec, 111, 10)
                    If Val(DayTakeAy0(scnt).card20) <> 0 Then
                        DayTakeAy0(0).card20 = Val(DayTakeAy0(0).card20) + Val(DayTakeAy0(scnt).card20)
                        If DayTakeAy0(scnt).Stat0 = "T" Then
                            DayTakeAy0(1).card20 = Val(DayTakeAy0(1).card20) + Val(DayTakeAy0(scnt).card20)
                            taxontypeTill(2) = taxontypeTill(2) + GettaxonsubF(Val(DayTakeAy0(scnt).card20), Val(DayTakeAy0(scnt).total0), Val(DayTakeAy0(scnt).tottax0))
                        End If
                    End If
                    taxontype(2) = taxontype(2) + GettaxonsubF(Val(DayTakeAy0(scnt).card20), Val(DayTakeAy0(scnt).total0), Val(DayTakeAy0(scnt).tottax0))
                    DayTakeAy0(scnt).card30 = Mid(tmprec, 121, 10)
                    If Val(DayTakeAy0(scnt).card30) <> 0 Then
                        DayTakeAy0(0).card30 = Val(DayTakeAy0(0).card30) + Val(DayTakeAy0(scnt).card30)
                        If DayTakeAy0(scnt).Stat0 = "T" Then
                            DayTakeAy0(1).card30 = Val(DayTakeAy0(1).card30) + Val(DayTakeAy0(scnt).card30)
                            taxontypeTill(3) = taxontypeTill(3) + GettaxonsubF(Val(DayTakeAy0(scnt).card30), Val(DayTakeAy0(scnt).total0), Val(DayTakeAy0(scnt).tottax0))
                        End If
                    End If
                    taxontype(3) = taxontype(3) + GettaxonsubF(Val(DayTakeAy0(scnt).card30), Val(DayTakeAy0(scnt).total0), Val(DayTakeAy0(scnt).tottax0))
                    DayTakeAy0(scnt).card40 = Mid(tmprec, 131, 10)
                    If Val(DayTakeAy0(scnt).card40) <> 0 Then
                        DayTakeAy0(0).card40 = Val(DayTakeAy0(0).card40) + Val(DayTakeAy0(scnt).card40)
                        If DayTakeAy0(scnt).Stat0 = "T" Then
                            DayTakeAy0(1).card40 = Val(DayTakeAy0(1).card40) + Val(DayTakeAy0(scnt).card40)
                            taxontypeTill(4) = taxontypeTill(4) + GettaxonsubF(Val(DayTakeAy0(scnt).card40), Val(DayTakeAy0(scnt).total0), Val(DayTakeAy0(scnt).tottax0))
                        End If
                    End If
                    taxontype(4) = taxontype(4) + GettaxonsubF(Val(DayTakeAy0(scnt).card40), Val(DayTakeAy0(scnt).total0), Val(DayTakeAy0(scnt).tottax0))
                    DayTakeAy0(scnt).card50 = Mid(tmprec, 141, 10)
                    If Val(DayTakeAy0(scnt).card50) <> 0 Then
                        DayTakeAy0(0).card50 = Val(DayTakeAy0(0).card50) + Val(DayTakeAy0(scnt).card50)
                        If DayTakeAy0(scnt).Stat0 = "T" Then
                            DayTakeAy0(1).card50 = Val(DayTakeAy0(1).card50) + Val(DayTakeAy0(scnt).card50)
                            taxontypeTill(5) = taxontypeTill(5) + GettaxonsubF(Val(DayTakeAy0(scnt).card50), Val(DayTakeAy0(scnt).total0), Val(DayTakeAy0(scnt).tottax0))
                        End If
                    End If
                    taxontype(5) = taxontype(5) + GettaxonsubF(Val(DayTakeAy0(scnt).card50), Val(DayTakeAy0(scnt).total0), Val(DayTakeAy0(scnt).tottax0))
                    DayTakeAy0(scnt).eftpos0 = Mid(tmprec, 151, 10)
                    If Val(DayTakeAy0(scnt).eftpos0) <> 0 Then
                        DayTakeAy0(0).eftpos0 = Val(DayTakeAy0(0).eftpos0) + Val(DayTakeAy0(scnt).eftpos0)
                        If DayTakeAy0(scnt).Stat0 = "T" Then
                            DayTakeAy0(1).eftpos0 = Val(DayTakeAy0(1).eftpos0) + Val(DayTakeAy0(scnt).eftpos0)
                            taxontypeTill(7) = taxontypeTill(7) + GettaxonsubF(Val(DayTakeAy0(scnt).eftpos0), Val(DayTakeAy0(scnt).total0), Val(DayTakeAy0(scnt).tottax0))
                        End If
                    End If
                    taxontype(7) = taxontype(7) + GettaxonsubF(Val(DayTakeAy0(scnt).eftpos0), Val(DayTakeAy0(scnt).total0), Val(DayTakeAy0(scnt).tottax0))
                    ' Cost and on-account are totalled into slots 0 and 1 but feed no tax bucket.
                    DayTakeAy0(scnt).cost0 = Mid(tmprec, 161, 10)
                    DayTakeAy0(0).cost0 = Val(DayTakeAy0(0).cost0) + Val(DayTakeAy0(scnt).cost0)
                    If DayTakeAy0(scnt).Stat0 = "T" Then
                        DayTakeAy0(1).cost0 = Val(DayTakeAy0(1).cost0) + Val(DayTakeAy0(scnt).cost0)
                    End If
                    DayTakeAy0(scnt).onAccount0 = Mid(tmprec, 171, 10)
                    DayTakeAy0(0).onAccount0 = Val(DayTakeAy0(0).onAccount0) + Val(DayTakeAy0(scnt).onAccount0)
                    If DayTakeAy0(scnt).Stat0 = "T" Then
                        DayTakeAy0(1).onAccount0 = Val(DayTakeAy0(1).onAccount0) + Val(DayTakeAy0(scnt).onAccount0)
                    End If
                    ' The cheque number is only copied, never totalled.
                    DayTakeAy0(scnt).chequeNo0 = Mid(tmprec, 181, 10)
                End If
            Next I
            sreader = Nothing
            ' Closing the FileStream releases the file handle that the reader used.
            fstream.Close()
            ' Shows net cash on the setup form. For example, cash 500 and cashout 120 give
            ' "380.00".
            If scnt <> 0 Then setupform.TextBox15.Text = Format(Val(DayTakeAy0(0).cash0) - Val(DayTakeAy0(0).cashout0), "0.00")

        End If

        Exit Sub
ErrorHandler:
        ' On a lock error it waits one second and retries the failing statement. After the sixth
        ' failure it asks the user, and Retry restarts the count.
        If Err.Number = 70 Or Err.Number = 75 Then
            System.Threading.Thread.Sleep(1000)
            tries = tries + 1
            If tries = 6 Then
                If MsgBox(openname & " is " & Err.Description & " - " & Str(Err.Number), MsgBoxStyle.RetryCancel + MsgBoxStyle.SystemModal, "File locked") = MsgBoxResult.Retry Then
                    tries = 0
                    Resume
                End If
            Else
                Resume
            End If
        End If
        sreader = Nothing
        If Not fstream Is Nothing Then fstream.Close()

        FileClose(2)
        MsgBox(openname & Str(I) & " Record could not be loaded in Loaddaytake " & Err.Description)
        endi = 0

        Exit Sub

    End Sub

    ''' <summary>
    ''' Builds one ledger record in LEDrec0 for a payment of amount against the current invoice in
    ''' PosTop0, then writes it to filedate0 &amp; ".LG6".
    ''' </summary>
    Sub saveinvToLedger(ByVal filedate0 As String, ByVal cat As String, ByVal bank As String, _
    ByVal amount As String, ByVal type As String)
        Dim tax As Decimal
        ' Tax is the share of the invoice tax that falls on this amount, computed by the same
        ' helper the day loader uses.
        tax = GettaxonsubF(Val(amount), Val(PosTop0.total0), Val(PosTop0.tottax0))

        custrecnum = Val(PosTop0.actnum0)
        ' cat is kept within 101 to 150. For example, "99", "151" or text becomes "101", while
        ' "120" stays and is written as three digits.
        If Val(cat) > 150 Or Val(cat) < 101 Then cat = "101"
        LEDrec0.cat0 = Trim(Format(Val(cat), "000"))
        ' mon0 comes from the first two characters of filedate0 and year0 from its last four. The
        ' same string also names the output file.
        LEDrec0.mon0 = Left$(filedate0, 2)
        LEDrec0.inv0 = PosTop0.invoiceNo0 & " "
        LEDrec0.order0 = Trim(PosTop0.orderNo0) & " "
        LEDrec0.dis0 = type & " INV Till " & computer
        LEDrec0.nam0 = BCaseF(LCase(Trim(PosTop0.Name0))) & " "
        LEDrec0.day0 = dateday0

        ' bank is kept within 1 to 20, otherwise it becomes 1. It is written as two digits, so "7"
        ' becomes "07".
        If Val(bank) < 1 Or Val(bank) > 20 Then bank = "1"
        LEDrec0.BANK0 = Trim(Format(Val(bank), "00"))
        ' The cheque number is padded with spaces and cut so it is always exactly 10 characters.
        LEDrec0.chk0 = Mid$(PosTop0.chequeNo0 & Space(10), 1, 10)
        ' The amount is zero-padded, so "12.5" becomes "00000012.50". RecPer0 is always written as
        ' zero.
        LEDrec0.RecTot0 = Trim(Format(Val(amount), "#00000000.00"))
        LEDrec0.RecPer0 = Trim(Format(0, "#00000000.00"))
        LEDrec0.tax0 = Trim(Format(tax, "#000000.00"))
        LEDrec0.remit0 = "  "
        LEDrec0.deposit0 = "  "
        LEDrec0.bkrec0 = "0"

        LEDrec0.crdate0 = PosTop0.year0 & PosTop0.month0
        LEDrec0.year0 = Right(filedate0, 4)

        ' These fixed-width blank fields keep every ledger record the same length.
        LEDrec0.bankname0 = " " & Space(24)
        LEDrec0.branchdep0 = " " & Space(27)
        LEDrec0.accountdep0 = " " & Space(27)
        LEDrec0.locktag0 = "0"
        LEDrec0.araynum0 = " "
        LEDrec0.reconDate0 = Space(10)
        ' The account number from PosTop0 is written as five digits, so 42 becomes "00042".
        LEDrec0.AcctSuppNum0 = Format(custrecnum, "00000")
        LEDrec0.spare0 = " "

        Dim openname As String
        openname = filedate0 & ".LG6"
        ' saveone receives the ledger file name and the record length RCln, along with the filled
        ' LEDrec0.
        saveone(openname, 0, 0, 15, RCln)

    End Sub

End Module
