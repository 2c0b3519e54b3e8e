' Reads and writes fixed-length record files under NetPath. One routine loads the invoice headers
' from an archive file into toparay0, applies optional filters and a search, and adds up
' module-level money totals. Another sums the due and overdue balances for the account in
' custrecnum. Two more load or seed the hotkey table and claim a free invoice record. Every
' routine shares the same lock handler: errors 70 and 75 wait one second and retry, and on the
' sixth failure in a row the user chooses Retry or Cancel. Stream readers cut each record into
' fields with Mid, while hotkeys and invoice slots use random-access channels 1 and 2.
Option Strict Off
Option Explicit On
Imports C1.Win.C1Spell
Imports System.IO
Partial Module rwmod
	
	Public Sub LOADArchArayListFile(ByVal Till As String, ByRef ivcount As Integer, ByVal findtext As String, ByVal staff As Integer, ByVal paytype As Integer, ByVal dayDt As Integer, ByVal actnum As Integer, ByVal dateMY As String)
		Dim Upperfind As String
        Dim TotRecords As Integer = 0
        Dim Count As Integer = 0
        On Error GoTo lock
        ' The archive name joins NetPath, dateMY, "-top", Till and ".arc". If the file is missing,
        ' toparay0 gets 11 empty slots and ivcount is 0, but the money totals are not cleared.
        Dim fs As System.IO.FileInfo = New System.IO.FileInfo(NetPath & dateMY & "-top" & Till & ".arc")

        If fs.Exists = False Then
            ReDim toparay0(0 + 10)
            ivcount = 0
            fs = Nothing
            Exit Sub
        End If

        fs = Nothing

        Dim fst As System.IO.FileStream = New System.IO.FileStream(NetPath & dateMY & "-top" & Till & ".arc", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite, postopln)
        ' The record count is length divided by postopln, rounded on conversion to Integer. For
        ' example, 1000 bytes with postopln 400 gives 2.5, which rounds to 2.
        TotRecords = fst.Length / postopln
        ' An empty file returns before toparay0, ivcount and the totals are reset, so they keep
        ' their earlier values.
        If TotRecords = 0 Then
            If Not (fst Is Nothing) Then
                fst.Close()
            End If
            Exit Sub
        End If

        Dim ast As StreamReader = New StreamReader(fst, RecEncoding)
        Dim IvTopRec11(postopln) As Char

        ' Index 0 is never filled, because ivcount is incremented before each store. The 10 extra
        ' slots are spare room.
        ReDim toparay0(TotRecords + 10)
        ' The totals are cleared here so they only cover the records that match in this load.
        CNT = 0
        ivcount = 0
        arctot = 0
        archpaid = 0
        archNPaid = 0
        archTax = 0
        archcost = 0
        archCashout = 0
        archCash = 0
        archChq = 0
        archEftpos = 0
        archCards = 0

        For I = 1 To TotRecords
            ast.ReadBlock(IvTopRec11, 0, postopln)

            ' Loading stops after 50000 matches, and the remaining records are not read.
            If ivcount > 49999 Then Exit For

            ' CNT counts every record read, whether or not it passes the filters.
            CNT = CNT + 1


            'filter day
            If dayDt > 0 Then
                ' Each filter is off when its argument is 0 or less. The day filter compares
                ' columns 6-7 as a number, so "05" matches dayDt 5.
                If Not (CInt(Val(Mid(IvTopRec11, 6, 2))) = dayDt) Then
                    GoTo dl
                End If
            End If

            'filter actnum
            If actnum > 0 Then
                If Not (actnum = CInt(Val(Mid(IvTopRec11, 157, 5)))) Then
                    GoTo dl
                End If
            End If

            'filter paytype
            If paytype > 0 Then
                ' Pay types 1-5 map to card columns 1-5, type 6 to cheque, 7 to eftpos and 8 to
                ' cash. A record is dropped when that amount is zero. Any value above 8 filters
                ' nothing.
                If paytype = 1 And Val(Mid(IvTopRec11, 232, 10)) = 0 Then
                    GoTo dl
                End If
                If paytype = 2 And Val(Mid(IvTopRec11, 242, 10)) = 0 Then
                    GoTo dl
                End If
                If paytype = 3 And Val(Mid(IvTopRec11, 252, 10)) = 0 Then
                    GoTo dl
                End If
                If paytype = 4 And Val(Mid(IvTopRec11, 262, 10)) = 0 Then
                    GoTo dl
                End If
                If paytype = 5 And Val(Mid(IvTopRec11, 272, 10)) = 0 Then
                    GoTo dl
                End If
                If paytype = 6 And Val(Mid(IvTopRec11, 222, 10)) = 0 Then
                    GoTo dl
                End If
                If paytype = 7 And Val(Mid(IvTopRec11, 282, 10)) = 0 Then
                    GoTo dl
                End If
                If paytype = 8 And Val(Mid(IvTopRec11, 212, 10)) = 0 Then
                    GoTo dl
                End If
            End If

            'filter staff
            If staff > 0 Then
                If Not (staff = CInt(Val(Mid(IvTopRec11, 140, 2)))) Then
                    GoTo dl
                End If
            End If

            'search
            If Not Trim(findtext) = "" Then
                ' The search is a case-insensitive substring match. It covers columns 14-139
                ' (invoice number, name, address, city, postcode), the phone, and 25 characters
                ' from 303, which holds the order number followed by the cheque number.
                Upperfind = UCase(Mid(IvTopRec11, 14, 126) & " " & Mid(IvTopRec11, 143, 14) & " " & Mid(IvTopRec11, 303, 25))
                If InStr(Upperfind, UCase(findtext)) = 0 Then GoTo dl
            End If

            ivcount = ivcount + 1

            ' recordnum0 keeps the record's 1-based position in the file, so a filtered row can
            ' still be traced back to its record.
            toparay0(ivcount).recordnum0 = I.ToString
            toparay0(ivcount).day0 = Mid(IvTopRec11, 6, 2)
            toparay0(ivcount).month0 = Mid(IvTopRec11, 8, 2)
            toparay0(ivcount).year0 = Mid(IvTopRec11, 10, 4)
            toparay0(ivcount).invoiceNo0 = Mid(IvTopRec11, 14, 8)
            toparay0(ivcount).Name0 = Mid(IvTopRec11, 22, 40)
            toparay0(ivcount).add0 = Mid(IvTopRec11, 62, 40)
            toparay0(ivcount).city0 = Mid(IvTopRec11, 102, 30)
            toparay0(ivcount).post0 = Mid(IvTopRec11, 132, 8)
            toparay0(ivcount).Staff0 = Mid(IvTopRec11, 140, 2)

            toparay0(ivcount).taxempt0 = Mid(IvTopRec11, 142, 1)
            toparay0(ivcount).ph0 = Mid(IvTopRec11, 143, 14)
            ' Leading zeros are dropped, for example "00042" becomes "42".
            toparay0(ivcount).actnum0 = Format(Val(Mid(IvTopRec11, 157, 5)), "####0")
            toparay0(ivcount).Stat0 = Mid(IvTopRec11, 162, 1)
            toparay0(ivcount).tottax0 = Mid(IvTopRec11, 163, 9)
            toparay0(ivcount).total0 = Mid(IvTopRec11, 172, 10)
            toparay0(ivcount).cashout0 = Mid(IvTopRec11, 182, 10)
            toparay0(ivcount).partpaid0 = Mid(IvTopRec11, 192, 10)
            toparay0(ivcount).cost0 = Mid(IvTopRec11, 202, 10)
            toparay0(ivcount).cash0 = Mid(IvTopRec11, 212, 10)
            toparay0(ivcount).Cheque0 = Mid(IvTopRec11, 222, 10)
            toparay0(ivcount).card10 = Mid(IvTopRec11, 232, 10)
            toparay0(ivcount).card20 = Mid(IvTopRec11, 242, 10)
            toparay0(ivcount).card30 = Mid(IvTopRec11, 252, 10)
            toparay0(ivcount).card40 = Mid(IvTopRec11, 262, 10)

            toparay0(ivcount).card50 = Mid(IvTopRec11, 272, 10)
            toparay0(ivcount).eftpos0 = Mid(IvTopRec11, 282, 10)
            toparay0(ivcount).tended0 = Mid(IvTopRec11, 292, 10)
            toparay0(ivcount).rate0 = Mid(IvTopRec11, 302, 1)
            toparay0(ivcount).orderNo0 = Mid(IvTopRec11, 303, 15)
            toparay0(ivcount).chequeNo0 = Mid(IvTopRec11, 318, 10)
            toparay0(ivcount).points0 = Mid(IvTopRec11, 328, 10)
            toparay0(ivcount).loadedInv0 = "0"

            arctot = arctot + CDec(Val(toparay0(ivcount).total0))
            ' For status "P", the total minus cashout counts as paid. Otherwise the part-paid
            ' amount counts as paid and the rest as unpaid. For example, total 100 with part-paid
            ' 30 adds 30 to archpaid and 70 to archNPaid.
            If toparay0(ivcount).Stat0 = "P" Then
                archpaid = archpaid + CDec(Val(toparay0(ivcount).total0)) - CDec(Val(toparay0(ivcount).cashout0))
            Else
                archpaid = archpaid + CDec(Val(toparay0(ivcount).partpaid0))
                archNPaid = archNPaid + CDec(Val(toparay0(ivcount).total0) - Val(toparay0(ivcount).partpaid0))
            End If
            archcost = archcost + CDec(Val(toparay0(ivcount).cost0))
            archTax = archTax + CDec(Val(toparay0(ivcount).tottax0))
            ' archCashout builds up as a negative sum.
            archCashout = archCashout - CDec(Val(toparay0(ivcount).cashout0))

            archCash = archCash + CDec(Val(toparay0(ivcount).cash0))
            archChq = archChq + CDec(Val(toparay0(ivcount).Cheque0))
            archEftpos = archEftpos + CDec(Val(toparay0(ivcount).eftpos0))
            archCards = archCards + CDec(Val(toparay0(ivcount).card10)) + CDec(Val(toparay0(ivcount).card20)) + CDec(Val(toparay0(ivcount).card30)) + CDec(Val(toparay0(ivcount).card40)) + CDec(Val(toparay0(ivcount).card50))

' Filtered-out records jump here, so they add nothing to ivcount or the totals.
dl:
        Next

        ast = Nothing
        If Not (fst Is Nothing) Then
            fst.Close()
        End If
        Exit Sub
' Resume runs the failing statement again. Cancel, or any error other than 70 or 75, falls through
' to close the stream and report the record I. Rows already gathered stay in toparay0.
lock:
        If Err.Number = 70 Or Err.Number = 75 Then
            System.Threading.Thread.Sleep(1000)
            Count = Count + 1
            If Count = 6 Then
                If MsgBox("The Archive file is " & Err.Description & " - " & Str(Err.Number), MsgBoxStyle.RetryCancel + MsgBoxStyle.SystemModal, "File locked") = MsgBoxResult.Retry Then
                    Count = 0
                    Resume
                End If
            Else
                Resume
            End If
        End If
        ast = Nothing
        If Not (fst Is Nothing) Then
            fst.Close()
        End If
        MsgBox("The Archive file record " & Str(I) & " Record could not be loaded " & Err.Description)

        TotRecords = 0
    End Sub


    ''' <summary>
    ''' Adds into Due(0) and overDue(0) for records with status N, L or H whose account or linked
    ''' account equals custrecnum. The sums are never cleared here, so the caller must zero them
    ''' first.
    ''' </summary>
    Public Sub LOADInvDueTotals(ByVal openname As String, ByRef endi As Integer, ByVal ln As Integer)

        Dim status As String

        Dim actnum As Integer
        Dim linkedactnum As Integer
        Dim recNo As Integer
        Dim errcount As Integer = 0

        On Error GoTo lock


        If File.Exists(NetPath & openname) = False Then
            endi = 0
            Exit Sub
        End If
        ' This random-mode open with LockReadWrite fails with a lock error while another user
        ' holds the file, which sends control to the retry handler. Once it succeeds, the file is
        ' closed and read through a shared stream.
        FileOpen(2, NetPath & openname, OpenMode.Random, , OpenShare.LockReadWrite, ln)

        endi = Format(LOF(2) / (ln), "0")
        If endi = 0 Then
            FileClose(2)
            Exit Sub
        End If

        FileClose(2)

        endi = 1

        Dim fs As FileStream = New FileStream(NetPath & openname, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, ln)

        ' endi is worked out again from the stream length, replacing the value set just before.
        endi = fs.Length / ln


        Dim sr As StreamReader = New StreamReader(fs, RecEncoding)
        Dim IvTopRec11(ln) As Char

        Dim dueday As Double


        For recNo = 1 To endi
            sr.ReadBlock(IvTopRec11, 0, ln)

            status = Mid(IvTopRec11, 7, 1)
            If status = "N" Or status = "L" Or status = "H" Then


                actnum = Val(Mid(IvTopRec11, 16, 5))
                linkedactnum = Val(Mid(IvTopRec11, 21, 5))

                If actnum = custrecnum Or linkedactnum = custrecnum Then

                    ' The due date becomes a day number using 360-day years and 30-day months:
                    ' year from 319-322, month from 317-318, day from 311-312. For example,
                    ' 15/03/2024 gives 2024*360+90+15 = 728745.
                    dueday = (Val(Mid(IvTopRec11, 319, 4)) * 360) + (Val(Mid(IvTopRec11, 317, 2)) * 30) + Val(Mid(IvTopRec11, 311, 2))

                    ' Terms "M" add one 30-day month. Otherwise the day count in columns 315-316
                    ' is added, so 14 days turns 728745 into 728759.
                    If Mid(IvTopRec11, 314, 1) = "M" Then
                        dueday = dueday + 30
                    Else
                        dueday = dueday + Val(Mid(IvTopRec11, 315, 2))
                    End If

                    ' todaynumber must be on the same scale. Since the test is strictly greater
                    ' than, an invoice that falls due today counts as due, not overdue.
                    If todaynumber > dueday Then
                        ' The outstanding amount is the 11-character total at 409 minus the
                        ' 10-character paid amount at 420.
                        overDue(0) = overDue(0) + CDec(Val(Mid(IvTopRec11, 409, 11)) - Val(Mid(IvTopRec11, 420, 10)))
                    Else
                        Due(0) = Due(0) + CDec(Val(Mid(IvTopRec11, 409, 11)) - Val(Mid(IvTopRec11, 420, 10)))
                    End If

                End If
            End If
        Next

        sr = Nothing
        fs.Close()
        Exit Sub
lock:


        If Err.Number = 70 Or Err.Number = 75 Then
            System.Threading.Thread.Sleep(1000)
            errcount = errcount + 1
            If errcount = 6 Then
                If MsgBox(openname & " is " & Err.Description & " - " & Str(Err.Number), MsgBoxStyle.RetryCancel + MsgBoxStyle.SystemModal, "File locked") = MsgBoxResult.Retry Then
                    errcount = 0
                    Resume
                End If
            Else
                Resume
            End If
        End If

        ' The error path also closes channel 2, which the normal path has already closed after
        ' measuring the file.
        sr = Nothing
        If Not (fs Is Nothing) Then
            fs.Close()
        End If
        FileClose(2)
        MsgBox(openname & Str(I) & " Record could not be loaded " & Err.Description & " LOADInvDueTotals")
        endi = 0
        Exit Sub


    End Sub
    ''' <summary>
    ''' endi is passed ByVal, so the record count worked out here is never returned to the caller.
    ''' </summary>
    Public Sub Loadhotkeys(ByVal openname As String, ByVal endi As Integer, ByVal ln As Integer)

        Dim Count As Integer
        On Error GoTo lock

        ' 166 slots are allocated, but only indexes 1-164 are read or written.
        ReDim hotkey0(165)

        FileOpen(2, NetPath & openname, OpenMode.Random, , OpenShare.LockReadWrite, ln)

        endi = Format(LOF(2) / (ln), "0")

        ' An empty file is seeded with defaults and written back, so the next call reads them.
        ' Keys 1-160 are captioned with their number, and keys 161-164 become "Menu 1" to "Menu
        ' 4".
        If endi = 0 Then
            For I = 1 To 164 'hotkey
                hotkey0(I).AskQut0 = "0"
                hotkey0(I).AskPrice0 = "0"
                hotkey0(I).AskDis0 = "0"
                hotkey0(I).findpartnum0 = "1"
                hotkey0(I).findpartdes0 = "1"
                hotkey0(I).findpartcatalog0 = "1"

                hotkey0(I).findpartgroup0 = "1"
                hotkey0(I).findpartnote0 = "1"
                hotkey0(I).finddata0 = " "
                If I > 160 Then

                    hotkey0(I).caption0 = "Menu " & (I - 160).ToString

                Else

                    hotkey0(I).caption0 = I.ToString

                End If

                hotkey0(I).color0 = "1"
                hotkey0(I).hotmode0 = "1"
                hotkey0(I).fullList0 = "0"
                hotkey0(I).exstend0 = "0"
                hotkey0(I).Precode0 = "0"
                hotkey0(I).discount0 = "0"
                FilePut(2, hotkey0(I), I)
            Next

            FileClose(2)
            Exit Sub

        End If


        ' A non-empty file is assumed to hold all 164 hotkey records, in key order.
        For I = 1 To 164
            FileGet(2, hotkey0(I), I)
        Next


        FileClose(2)


        Exit Sub

lock:


        If Err.Number = 70 Or Err.Number = 75 Then
            System.Threading.Thread.Sleep(1000)
            Count = Count + 1
            If Count = 6 Then
                If MsgBox(openname & " is " & Err.Description & " - " & Str(Err.Number), MsgBoxStyle.RetryCancel + MsgBoxStyle.SystemModal, "File locked") = MsgBoxResult.Retry Then
                    Count = 0
                    Resume
                End If
            Else
                Resume
            End If
        End If

        FileClose(2)

        MsgBox(openname & " = " & Str(I) & " Record could not be loaded " & Err.Description & " LOAD hot keys")
        endi = 0
        Exit Sub


    End Sub
    ''' <summary>
    ''' Claims an invoice record by writing IvTopRec0 with locktag0 "1". Channel 1 stays open with
    ''' LockReadWrite through the search and the write, so other stations are kept out until the
    ''' slot is marked. rcnum returns the slot, or 0 when the book is full.
    ''' </summary>
    Public Sub FindEmptyInvoice(ByVal openname As String, ByVal endi As Integer, ByRef rcnum As Integer, ByVal ln As Integer)

        Dim Count As Integer
        Dim test As InvTop
        On Error GoTo lock

        FileOpen(1, NetPath & openname, OpenMode.Random, , OpenShare.LockReadWrite, ln)

        endi = Format(LOF(1) / ln, "0")
        ' The name written to the claimed record is PosTop0.Name0 with a trailing space.
        IvTopRec0.name0 = PosTop0.Name0 & " "
        ' An empty file gets record 1, numbered "00001".
        If endi = 0 Then
            rcnum = 1


            IvTopRec0.recordnum0 = "00001"
            IvTopRec0.locktag0 = "1"
            FilePut(1, IvTopRec0, rcnum)

            FileClose(1)
            Exit Sub
        End If


        ' Only the last 21 records are searched for reuse. For example, endi 50 scans 30 to 50,
        ' and endi 15 scans 1 to 15.
        If (endi - 20) < 1 Then
            J = 1
        Else
            J = endi - 20
        End If

        For I = J To endi
            FileGet(1, test, I)
            ' A record can be reused when its trimmed name is "* DELETED *" in any case and it has
            ' not been claimed (locktag0 "0").
            If (UCase(Trim(test.name0)) = "* DELETED *") And (test.locktag0 = "0") Then

                rcnum = I
                IvTopRec0.recordnum0 = Format(rcnum, "00000")
                IvTopRec0.locktag0 = "1"

                FilePut(1, IvTopRec0, rcnum)
                FileClose(1)

                Exit Sub
            End If

        Next I

        ' When no deleted record is found and the count has reached InvPerBook0, rcnum is 0 and
        ' nothing is written. For example, a limit of 500 with endi 500 gives 0.
        If endi >= Val(AllSetup0.InvPerBook0) Then
            rcnum = 0
            FileClose(1)
            Exit Sub
        End If

        ' Otherwise a new record is appended. For example, endi 120 claims 121, stored as "00121".
        rcnum = endi + 1

        IvTopRec0.recordnum0 = Format(rcnum, "00000")
        IvTopRec0.locktag0 = "1"

        FilePut(1, IvTopRec0, rcnum)

        FileClose(1)

        Exit Sub
' On failure rcnum keeps whatever value it had before the call. Setting endi to 0 only changes the
' local copy.
lock:

        If Err.Number = 70 Or Err.Number = 75 Then
            System.Threading.Thread.Sleep(1000)
            Count = Count + 1
            If Count = 6 Then
                If MsgBox(openname & " is " & Err.Description & " - " & Str(Err.Number), MsgBoxStyle.RetryCancel + MsgBoxStyle.SystemModal, "File locked") = MsgBoxResult.Retry Then
                    Count = 0
                    Resume
                End If
            Else
                Resume
            End If
        End If
        FileClose(1)
        endi = 0
        MsgBox(openname & " Record could not be loaded " & Str(Err.Number) & " - " & Err.Description)

        Exit Sub

    End Sub
End Module
