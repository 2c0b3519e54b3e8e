' Reads a till's daily archive of sale lines, a file of fixed-width records whose name is built
' from the date and the till, in three ways. It can load the lines of one sale into posBot0, load
' the lines of sales flagged in ivtaged into parch0, or load the sale headers from the matching
' -top archive for every line of one part number into toparay0 and add them to module totals. Each
' routine first opens the file in Random mode only to count records, then closes it and streams
' the records through a StreamReader using RecEncoding. All three use the same column layout and
' the same error handler, which retries while the file is locked.
Option Strict Off
Option Explicit On
Partial Module rwmod
	''' <summary>
	''' Copies each line whose sale link equals recnum into posBot0.posItem0, starting at index 1
	''' and keeping the order in which lines are read.
	''' </summary>
	Public Sub getArchiveBotLines(ByVal NameDate As String, ByVal recnum As Integer, ByVal Till As String, ByVal ln As Integer)
		Dim errcount As Integer
		Dim tmptot As Integer
		Dim archivefile As String
        Dim readfile As System.IO.StreamReader
		Dim fs As System.IO.FileStream
        Dim tmprec() As Char ''Increased the Dimension by 1.
		archivefile = NameDate & "-bot" & Till & ".arc"
		errcount = 0
		On Error GoTo L0

		' Random mode creates a missing file, so an absent archive and an empty archive both give
		' a count of zero, and the zero-length file is then deleted.
		FileOpen(2, NetPath & archivefile, OpenMode.Random, , OpenShare.LockReadWrite, ln)
		' Format with "0" rounds to a whole number of records, so 480 bytes with ln of 160 gives
		' 3.
		tmptot = CInt(Format(LOF(2) / ln, "0"))
		If tmptot = 0 Then
			FileClose(2)
			If FileLen(NetPath & archivefile) = 0 Then
				Kill(NetPath & archivefile)
			End If
			Exit Sub
		End If ''----end add on if no file return
		FileClose(2)
		tmptot = 1
		' FileShare.ReadWrite lets other users keep the archive open for writing while it is read
		' here.
		fs = New System.IO.FileStream(NetPath & archivefile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite, ln)
		tmptot = CInt(fs.Length / ln)
		readfile = New System.IO.StreamReader(fs, RecEncoding)
        Dim extend As Integer = 0
        ' tmprec holds ln+1 chars, and ReadBlock fills only the first ln, so each pass overwrites
        ' the previous record in place.
        ReDim tmprec(ln)
        For I = 1 To tmptot
            readfile.ReadBlock(tmprec, 0, ln)
            ' Columns 152-158 hold the record number of the line's sale, and Val turns a blank
            ' field into 0.
            If Val(Mid$(tmprec, 152, 7)) = recnum Then
                extend += 1
                ' Record layout by 1-based column: 1-5 record number, 6-13 file name, 14-19 qty,
                ' 20-34 part number, 35-79 name, 80 points, 81-90 cost, 91-94 tax, 95-144 five
                ' 10-wide prices, 145 flag, 146-151 link qty, 152-158 sale link, 159-160 spare.
                posBot0.posItem0(extend).recordNum0 = Mid$(tmprec, 1, 5)
                posBot0.posItem0(extend).FileName0 = Mid$(tmprec, 6, 8)
                posBot0.posItem0(extend).Qty0 = Mid$(tmprec, 14, 6)
                posBot0.posItem0(extend).partnum0 = Mid$(tmprec, 20, 15)
                posBot0.posItem0(extend).partname0 = Mid$(tmprec, 35, 45)
                posBot0.posItem0(extend).Points0 = Mid$(tmprec, 80, 1)
                posBot0.posItem0(extend).cost0 = Mid$(tmprec, 81, 10)
                posBot0.posItem0(extend).tax0 = Mid$(tmprec, 91, 4)
                posBot0.posItem0(extend).Sell0 = Mid$(tmprec, 95, 10)
                posBot0.posItem0(extend).Retail0 = Mid$(tmprec, 105, 10)
                posBot0.posItem0(extend).Bulk0 = Mid$(tmprec, 115, 10)
                posBot0.posItem0(extend).Trade0 = Mid$(tmprec, 125, 10)
                posBot0.posItem0(extend).Wholesale0 = Mid$(tmprec, 135, 10)
                posBot0.posItem0(extend).TaxBeforMarkup0 = Mid$(tmprec, 145, 1)
                posBot0.posItem0(extend).linkQty0 = Mid$(tmprec, 146, 6)
                posBot0.posItem0(extend).posInvRecnum0 = Mid$(tmprec, 152, 7)
                posBot0.posItem0(extend).spare0 = Mid$(tmprec, 159, 2)
            End If
            ' The early exit relies on lines being stored in ascending order of sale link, so a
            ' matching line placed after a larger link is never reached.
            If Val(Mid$(tmprec, 152, 7)) > recnum Then Exit For
        Next I
		readfile = Nothing
		tmptot = extend
		fs.Close()
		Exit Sub
L0: 
		' Errors 70 and 75 wait one second and Resume the statement that failed. errcount is never
		' reset on success, so the sixth such failure in one call asks the user, and Retry starts
		' another five silent attempts.
		If Err.Number = 70 Or Err.Number = 75 Then ''70 permission denied ,75 path file access error
			System.Threading.Thread.Sleep(1000)
			errcount = errcount + 1
			If errcount = 6 Then
				If MsgBox(archivefile & " is " & Err.Description & " - " & Str(Err.Number), MsgBoxStyle.RetryCancel Or MsgBoxStyle.SystemModal, "File locked") = MsgBoxResult.Retry Then
					errcount = 0
					Resume
				End If
			Else
				Resume
			End If
		End If
		' Cancel, or any other error, ends here: both file handles are closed and the message
		' shows the loop counter I.
		readfile = Nothing
		If Not (fs Is Nothing) Then
			fs.Close()
		End If
		FileClose(2)
		MsgBox(archivefile & Str(I) & " Record could not be loaded in findPartArchive " & Err.Description)
		tmptot = 0
	End Sub
	''' <summary>
	''' Loads into parch0 the lines of every sale whose ivtaged entry starts with "1", and returns
	''' the number stored through endi.
	''' </summary>
	Public Sub saleslistArchiveload(ByVal NameDate As String, ByRef endi As Integer, ByVal Till As String, ByVal ln As Integer)
		Dim errcount As Integer
        Dim tmptot As Integer
        Dim readfile As System.IO.StreamReader
        Dim archivefile As String
        Dim fs As System.IO.FileStream
        Dim tmprec() As Char ''Increased the Dimension by 1.
        archivefile = NameDate & "-bot" & Till & ".arc"
		errcount = 0
		On Error GoTo L0

		FileOpen(2, NetPath & archivefile, OpenMode.Random, , OpenShare.LockReadWrite, ln)
		' endi first serves as the record count for the loop and is replaced at the end by the
		' number of lines stored.
		endi = CInt(Format(LOF(2) / ln, "0"))
		If endi = 0 Then
			FileClose(2)
			If FileLen(NetPath & archivefile) = 0 Then
				Kill(NetPath & archivefile)
			End If
			Exit Sub
		End If ''----end add on if no file return
		FileClose(2)
		endi = 1
		fs = New System.IO.FileStream(NetPath & archivefile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite, ln)
		endi = CInt(fs.Length / ln)
		readfile = New System.IO.StreamReader(fs, RecEncoding)
		tmptot = 0
        ReDim tmprec(ln)
        Dim extend As Integer = 0
        Dim recnum As Integer
        For I = 1 To endi
            readfile.ReadBlock(tmprec, 0, ln)
            ' recnum indexes ivtaged directly, so a blank link field reads ivtaged(0).
            recnum = CInt(Val(Mid$(tmprec, 152, 7))) ''record number of the line's sale
            If Mid$(ivtaged(recnum), 1, 1) = "1" Then ''finds items that have been Voided and zero as well as credit
                tmptot = tmptot + 1
                parch0(tmptot).recordNum0 = Mid$(tmprec, 1, 5)
                parch0(tmptot).FileName0 = Mid$(tmprec, 6, 8)
                parch0(tmptot).Qty0 = Mid$(tmprec, 14, 6)
                parch0(tmptot).partnum0 = Mid$(tmprec, 20, 15)
                parch0(tmptot).partname0 = Mid$(tmprec, 35, 45)
                parch0(tmptot).Points0 = Mid$(tmprec, 80, 1)
                parch0(tmptot).cost0 = Mid$(tmprec, 81, 10)
                parch0(tmptot).tax0 = Mid$(tmprec, 91, 4)
                parch0(tmptot).Sell0 = Mid$(tmprec, 95, 10)
                ' Retail0 takes 8 characters from the sale's ivtaged entry instead of the line's
                ' own retail column.
                parch0(tmptot).Retail0 = Mid$(ivtaged(recnum), 2, 8)
                parch0(tmptot).Bulk0 = Mid$(tmprec, 115, 10)
                parch0(tmptot).Trade0 = Mid$(tmprec, 125, 10)
                parch0(tmptot).Wholesale0 = Mid$(tmprec, 135, 10)
                parch0(tmptot).TaxBeforMarkup0 = Mid$(tmprec, 145, 1)
                ' linkQty0 is reused to hold the line's own index in parch0, so the 42nd stored
                ' line gets "000042".
                parch0(tmptot).linkQty0 = Format(tmptot, "000000") ''Record number in this parch0
                parch0(tmptot).posInvRecnum0 = Mid$(tmprec, 152, 7) ''Record number in posInvDir080n
                parch0(tmptot).spare0 = Mid$(tmprec, 159, 2)
            End If
            ' extend counts lines read, not lines stored, so the label is refreshed once every 100
            ' records.
            extend += 1
            ''add in port with larger progress bar
            If extend = 100 Then
                ArcForm.LoadingLabel.Text = " Loading Sales "
                ArcForm.LoadingLabel.Refresh()
                extend = 0
            End If
            ' The check runs after storing, so the loop stops once 99999 lines are in parch0.
            If tmptot > 99998 Then Exit For '' As Sales Summary was adapted to handle only up to 100000 records, exit this loop when it reaches this no. of records to avoid Index Out of bound error.
        Next I
		readfile = Nothing
		endi = tmptot
		fs.Close()
		Exit Sub
L0: 
		If Err.Number = 70 Or Err.Number = 75 Then ''70 permission denied ,75 path file access error
			System.Threading.Thread.Sleep(1000)
			errcount = errcount + 1
			If errcount = 6 Then
				If MsgBox(archivefile & " is " & Err.Description & " - " & Str(Err.Number), MsgBoxStyle.RetryCancel Or MsgBoxStyle.SystemModal, "File locked") = MsgBoxResult.Retry Then
					errcount = 0
					Resume
				End If
			Else
				Resume
			End If
		End If
		readfile = Nothing
		If Not (fs Is Nothing) Then
			fs.Close()
		End If
		FileClose(2)
		MsgBox(archivefile & Str(I) & " Record could not be loaded in findPartArchive " & Err.Description)
		' On failure the caller gets a count of zero, whatever was already written into parch0.
		endi = 0
	End Sub
	''' <summary>
	''' For every line whose part number matches findtext, reads that line's sale header from the
	''' -top archive and adds its amounts to the module's arch totals, returning the number of
	''' matches through endi.
	''' </summary>
	Public Sub findPartArchive(ByVal NameDate As String, ByRef endi As Integer, ByVal findtext As String, ByVal Till As String, ByVal ln As Integer)
		Dim errcount As Integer
        Dim tmptot As Integer
        Dim readfile As System.IO.StreamReader
        Dim archivefile As String
        Dim fs As System.IO.FileStream
        Dim tmprec() As Char
        archivefile = NameDate & "-bot" & Till & ".arc"
        errcount = 0
        On Error GoTo L0


        FileOpen(2, NetPath & archivefile, OpenMode.Random, , OpenShare.LockReadWrite, ln)
        endi = CInt(Format(LOF(2) / ln, "0"))
        If endi = 0 Then
            FileClose(2)
            If FileLen(NetPath & archivefile) = 0 Then
                Kill(NetPath & archivefile)
            End If
            Exit Sub
        End If ''----end add on if no file return
        FileClose(2)
        ' toparay0 takes one entry for each matching line, so it is sized from the number of -bot
        ' lines, plus 10.
        ReDim toparay0(endi + 10)
        ' The -top archive holds one header per sale with record length postopln, and the sale
        ' link in each bot line is its record number.
        FileOpen(1, NetPath & NameDate & "-top" & Till & ".arc", OpenMode.Random, , OpenShare.LockReadWrite, postopln)
        endi = CInt(Format(LOF(1) / postopln, "0"))
        ' The -top record count is overwritten, and only the bot line count drives the loop.
        endi = 1
        fs = New System.IO.FileStream(NetPath & archivefile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite, ln)
        endi = CInt(fs.Length / ln)
        readfile = New System.IO.StreamReader(fs, RecEncoding)
        tmptot = 0
        ReDim tmprec(ln)
        For I = 1 To endi
            readfile.ReadBlock(tmprec, 0, ln)
            ' Both sides are trimmed and upper-cased, so " ab12 " matches "AB12".
            If UCase(Trim(Mid$(tmprec, 20, 15))) = UCase(Trim(findtext)) Then
                tmptot = tmptot + 1
                FileGet(1, toparay0(tmptot), Val(Mid$(tmprec, 152, 7)))
                ' The totals are not zeroed here, so each call adds to what they already hold, and
                ' a sale is counted once for each matching line.
                arctot = arctot + CDec(Val(toparay0(tmptot).total0)) ''calc toall of all items with a link
                archcost = archcost + CDec(Val(toparay0(tmptot).cost0))
                ' A sale with status "P" adds total minus cash-out to paid, so 50 and 10 add 40.
                ' Any other sale adds partpaid to paid and the rest to unpaid, so 50 with 20 part
                ' paid adds 20 and 30.
                If toparay0(tmptot).Stat0 = "P" Then
                    archpaid = archpaid + CDec(Val(toparay0(tmptot).total0)) - CDec(Val(toparay0(tmptot).cashout0))
                Else
                    archpaid = archpaid + CDec(Val(toparay0(tmptot).partpaid0))
                    archNPaid = archNPaid + CDec(Val(toparay0(tmptot).total0) - Val(toparay0(tmptot).partpaid0))
                End If
                archTax = archTax + CDec(Val(toparay0(tmptot).tottax0))
                ' Cash-out is subtracted, so archCashout grows more negative.
                archCashout = archCashout - CDec(Val(toparay0(tmptot).cashout0))
                archCash = archCash + CDec(Val(toparay0(tmptot).cash0))
                archChq = archChq + CDec(Val(toparay0(tmptot).Cheque0))
                archEftpos = archEftpos + CDec(Val(toparay0(tmptot).eftpos0))
                archCards = archCards + CDec(Val(toparay0(tmptot).card10)) + CDec(Val(toparay0(tmptot).card20)) + CDec(Val(toparay0(tmptot).card30)) + CDec(Val(toparay0(tmptot).card40)) + CDec(Val(toparay0(tmptot).card50))
            End If
        Next I
        readfile = Nothing
        endi = tmptot
        fs.Close()
        FileClose(1)
        Exit Sub
L0:
        If Err.Number = 70 Or Err.Number = 75 Then ''70 permission denied ,75 path file access error
            System.Threading.Thread.Sleep(1000)
            errcount = errcount + 1
            If errcount = 6 Then
                If MsgBox(archivefile & " is " & Err.Description & " - " & Str(Err.Number), MsgBoxStyle.RetryCancel Or MsgBoxStyle.SystemModal, "File locked") = MsgBoxResult.Retry Then
                    errcount = 0
                    Resume
                End If
            Else
                Resume
            End If
        End If
        readfile = Nothing
        If Not (fs Is Nothing) Then
            fs.Close()
        End If
        ' This routine also holds handle 1 for the -top file, so the cleanup closes both handles.
        FileClose(1)
        FileClose(2)
        MsgBox(archivefile & Str(I) & " Record could not be loaded in findPartArchive " & Err.Description)
        endi = 0
    End Sub
End Module
