' Loads fixed-length record files from the shared NetPath folder into module-level arrays, and
' adds new customer records. The stock loader cuts each record into Part0 fields by character
' position. The table loader reads categories, users, deposits or banks with FileGet, and seeds
' default records when a table is short. Every routine sets endi to 0 on failure. All three share
' one retry scheme: on error 70 or 75 the routine waits a second and retries the failing
' statement, and after six straight failures it asks the user to Retry or Cancel.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports System.IO
Imports System.Threading.Thread
Partial Module rwmod
    Public Sub LOADpartFile(ByVal openname As String, ByRef endi As Integer, ByVal ln As Integer)
        Dim filelen As Integer
        Dim errorcounter As Integer = 0
        On Error GoTo errorhand

        ' A missing file is not an error: endi becomes 0 and both arrays are sized to 500 empty
        ' slots.
        If Not IO.File.Exists(NetPath & openname) Then
            endi = 0
            Redim Part0(500)
            Redim parttemp0(500)
            Exit Sub
        End If

        ' The file is opened briefly in Random mode, locked, only to count its records before the
        ' real read.
        FileOpen(2, NetPath & openname, OpenMode.Random, , OpenShare.LockReadWrite, ln)
        ' Format rounds the quotient to the nearest whole number. For example, LOF 832 with ln 416
        ' gives "2".
        endi = Format(LOF(2) / ln, "0")
        If endi = 0 Then
            FileClose(2)
            ' Only a truly zero-length file is deleted. A file shorter than half a record rounds
            ' to 0 but is kept.
            If FileSystem.FileLen(NetPath & openname) = 0 Then Kill(NetPath & openname)
            Redim Part0(500)
            Redim parttemp0(500)
            Exit Sub
        End If

        FileClose(2)
        endi = 1
        ' The file is reopened as a stream that lets other users keep reading and writing it
        ' during the parse. The buffer holds one record.
        Dim vfile As New FileStream(NetPath & openname, System.IO.FileMode.Open, FileAccess.Read, FileShare.ReadWrite, ln)
        filelen = vfile.Length / ln
        ' The arrays get 500 spare slots beyond the loaded records.
        Redim Part0(filelen + 500)
        Redim parttemp0(filelen + 500)
        'copy data into array
        Dim sr As New IO.StreamReader(vfile, RecEncoding)
        ' chrStr holds ln+1 characters and ReadBlock fills the first ln, so each Mid position
        ' below is a 1-based offset inside one record. The last field ends at position 416.
        Dim chrStr(ln) As Char
        Dim I As Integer
        For I = 1 To filelen
            sr.ReadBlock(chrStr, 0, ln)
            ' The first five characters of a record are never read. The record number comes from
            ' the loop position instead.
            Part0(I).recordNum0 = Trim(Format(I, "####0"))
            Part0(I).groupNam0 = Mid(chrStr, 6, 15)
            Part0(I).partnum0 = Mid(chrStr, 21, 15)
            Part0(I).partname0 = Mid(chrStr, 36, 45)
            Part0(I).catalogNum0 = Mid(chrStr, 81, 20)
            Part0(I).LinkPartNum0 = Mid(chrStr, 101, 15)
            Part0(I).LinkPartQut0 = Mid(chrStr, 116, 6)
            Part0(I).LinkPartrecnum0 = Mid(chrStr, 122, 5)
            Part0(I).minstk0 = Mid(chrStr, 127, 1)
            Part0(I).Points0 = Mid(chrStr, 128, 1)
            Part0(I).Musthave0 = Mid(chrStr, 129, 1)
            Part0(I).Build0 = Mid(chrStr, 130, 1)
            Part0(I).AskQut0 = Mid(chrStr, 131, 1)
            Part0(I).AskPrice0 = Mid(chrStr, 132, 1)
            Part0(I).AskDiscount0 = Mid(chrStr, 133, 1)
            Part0(I).AskCostAt0 = Mid(chrStr, 134, 1)
            Part0(I).buy0 = Mid(chrStr, 135, 10)
            Part0(I).cost0 = Mid(chrStr, 145, 10)
            Part0(I).tax0 = Mid(chrStr, 155, 4)
            Part0(I).wholeSale0 = Mid(chrStr, 159, 10)
            Part0(I).Bulk0 = Mid(chrStr, 169, 10)
            Part0(I).Trade0 = Mid(chrStr, 179, 10)
            ' Retail is normalised by value. A stored "12.5" becomes "00012.50", and non-numeric
            ' text becomes "00000.00".
            Part0(I).Retail0 = Format(Val(Mid(chrStr, 189, 10)), "00000.00##")
            Part0(I).RollBackCode0 = Mid(chrStr, 199, 3)
            Part0(I).RBPoints0 = Mid(chrStr, 202, 1)
            Part0(I).buy20 = Mid(chrStr, 203, 10)
            Part0(I).cost20 = Mid(chrStr, 213, 10)
            Part0(I).wholeSale20 = Mid(chrStr, 223, 10)
            Part0(I).bulk20 = Mid(chrStr, 233, 10)
            Part0(I).Trade20 = Mid(chrStr, 243, 10)
            Part0(I).Retail20 = Mid(chrStr, 253, 10)
            Part0(I).PerPack0 = Mid(chrStr, 263, 6)
            Part0(I).NormHeld0 = Mid(chrStr, 269, 6)
            Part0(I).ReOrderAt0 = Mid(chrStr, 275, 6)
            Part0(I).Stock0 = Mid(chrStr, 281, 8)
            Part0(I).OnOrder0 = Mid(chrStr, 289, 6)
            Part0(I).PartDate0 = Mid(chrStr, 295, 5)
            Part0(I).SuppAct0 = Mid(chrStr, 300, 5) 'supplier for this line  part number
            Part0(I).AddValInStock0 = Mid(chrStr, 305, 1)
            Part0(I).TaxBeforMarkup0 = Mid(chrStr, 306, 1)
            Part0(I).categoryNum0 = Mid(chrStr, 307, 3)
            Part0(I).TempTag0 = Mid(chrStr, 310, 1)
            Part0(I).NoPrint0 = Mid(chrStr, 311, 1)
            Part0(I).Documents0 = Mid(chrStr, 312, 1)
            Part0(I).partpict0 = Mid(chrStr, 313, 35)
            Part0(I).bin0 = Mid(chrStr, 348, 6)
            Part0(I).Hire0 = Mid(chrStr, 354, 1)
            Part0(I).backord0 = Mid(chrStr, 355, 6)
            Part0(I).oldStock0 = Mid(chrStr, 361, 6)
            Part0(I).partnote0 = Mid(chrStr, 367, 50)
        Next I
        sr = Nothing
        vfile.Close()
        ' Only now does endi hold the number of records loaded; the earlier 1 is interim.
        endi = filelen
        Exit Sub


errorhand:
        ' Errors 70 and 75 are retried: each waits 1000 ms and Resume reruns the failing
        ' statement. On the sixth failure the user chooses: Retry restarts the count, and Cancel
        ' falls through to cleanup.
        If (Err.Number = 70) Or (Err.Number = 75) Then
            Sleep(1000)
            errorcounter = errorcounter + 1
            If errorcounter = 6 Then
                Select Case MsgBox(openname & " is " & Err.Description & " - " & Str(Err.Number), MsgBoxStyle.RetryCancel + MsgBoxStyle.SystemModal, "File locked")
                    Case MsgBoxResult.Retry
                        errorcounter = 0
                        Resume
                End Select
            Else
                Resume
            End If
        End If

        ' Any other error, or a cancelled retry, ends here. The message includes I, the record
        ' being read.
        sr = Nothing
        If Not vfile Is Nothing Then vfile.Close()
        FileClose(2)
        MsgBox("A Stock book has not been Selected " & openname & Str$(I) & "OR a Record could not be loaded " & Err.Description)
        endi = 0
    End Sub
    ''' <summary>
    ''' typ picks the table: 2 categories, 4 users, 7 deposits, 8 banks. ln must match that table's
    ''' record length.
    ''' </summary>
    Public Sub LOADFile(ByVal openname As String, ByRef endi As Integer, ByVal typ As Integer, ByVal ln As Integer)
        Dim errorcounter As Integer = 0
        On Error GoTo errorhand
        endi = 1

        FileOpen(1, NetPath & openname, OpenMode.Random, OpenAccess.ReadWrite, OpenShare.LockReadWrite, ln)
        endi = Format(LOF(1) / ln, "0")
        ' A category file with fewer than 150 records is overwritten with 150 placeholders, and
        ' the routine exits without reading. cat0 keeps the placeholders in memory, while endi
        ' keeps the earlier count.
        If typ = 2 And (endi < 150) Then
            For I = 1 To 150
                ' The category number is zero-padded to three digits, so I = 7 gives "007".
                cat0(I).catrec0 = Right("000" & Trim(Str(I)), 3)
                cat0(I).catnam0 = "XXX" & Space(22)
                cat0(I).catgroup0 = "2"
                cat0(I).catper0 = "  0"
                cat0(I).Field10 = "   "
                cat0(I).Field20 = "   "
                cat0(I).Field30 = "   "
                cat0(I).Field40 = "   "
                cat0(I).tag0 = "0"
                FILEPUT(1, cat0(I), I)
            Next I
            FileClose(1)
            Exit Sub

        End If
        ' A bank file with fewer than 20 records is likewise reset to 20 placeholders, and nothing
        ' is read back.
        If typ = 8 And (endi < 20) Then
            For I = 1 To 20
                bank0(I).bankname0 = "Bank"
                bank0(I).banklastchq0 = "0 "
                bank0(I).bankactnum0 = "0"
                bank0(I).reconlock0 = "0"
                bank0(I).bankspare0 = " "
                bank0(I).Expiry0 = " "
                bank0(I).cardname0 = " "
                FILEPUT(1, bank0(I), I)
            Next I
            FileClose(1)
            Exit Sub
        End If

        If typ = 4 Then
            ' An empty user file is seeded with 50 blank users, but endi stays 0, so the read loop
            ' skips them. A non-empty file always reads 50 records, whatever its length.
            If endi = 0 Then
                For I = 1 To 50
                    User0(I).userNum0 = Format(I, "00")
                    User0(I).username0 = Space(14)
                    User0(I).userEmail0 = Space(50)
                    User0(I).userpin0 = Space(4)
                    FILEPUT(1, User0(I), I)
                Next
            Else
                endi = 50
            End If
        End If

        ' Deposits (typ 7) are never seeded, only read.
        For I = 1 To endi
            If typ = 2 Then FileGet(1, cat0(I), I)
            If typ = 4 Then FileGet(1, User0(I), I)
            If typ = 7 Then FileGet(1, deposit0(I), I)
            If typ = 8 Then FileGet(1, bank0(I), I)
        Next I

        FileClose(1)
        Exit Sub

errorhand:

        If (Err.Number = 70) Or (Err.Number = 75) Then
            Sleep(1000)
            errorcounter = errorcounter + 1
            If errorcounter = 6 Then
                Select Case MsgBox(openname & " is " & Err.Description & " - " & Str(Err.Number), MsgBoxStyle.RetryCancel + MsgBoxStyle.SystemModal, "File locked")
                    Case MsgBoxResult.Retry
                        errorcounter = 0
                        Resume
                End Select
            Else
                Resume
            End If

        End If
        ' Cleanup for other errors or a cancelled retry closes file 1 and reports failure through
        ' endi = 0.
        FileClose(1)
        MsgBox(openname & Str$(I) & " Record could not be loaded " & Str$(Err.Number) & Err.Description)
        endi = 0
    End Sub

    ''' <summary>
    ''' Finds a free or new slot and writes a blank "NEW NAME" record there. The slot number comes
    ''' back in rcnum and the file's record count in endi.
    ''' </summary>
    Public Sub Savenewcust(ByVal openname As String, ByRef endi As Integer, ByRef rcnum As Integer, ByVal ln As Integer)
        Dim errorcounter As Integer = 0
        On Error GoTo errorhand

        FileOpen(1, NetPath & openname, OpenMode.Random, , OpenShare.LockReadWrite, ln)
        endi = Format(LOF(1) / ln, "0")
        rcnum = 0
        ' The scan starts at record 2, so record 1 is never reused. A slot qualifies only when
        ' both the cached custaray0 entry and the on-disk copy, re-read into CHECKcust0, have
        ' blank names.
        For I = 2 To endi
            If Trim(custaray0(I).name0) = "" Then
                FileGet(1, CHECKcust0, I)
                If Trim(CHECKcust0.name0) = "" Then
                    rcnum = I
                    Exit For
                End If
            End If
        Next

        If rcnum = 0 Then
            ' An empty file counts as one record, so the first customer gets slot 2. For example,
            ' endi 37 with no gaps gives rcnum 38 and endi 38.
            If endi = 0 Then endi = 1
            rcnum = endi + 1
            endi = endi + 1
            ' The file is capped at 20000 records. endi 0 signals the failure, and rcnum keeps the
            ' rejected number.
            If endi > 20000 Then
                MsgBox("Customer & Suppliers File is FULL 20000 only")
                FileClose(1)
                endi = 0
                Exit Sub
            End If
        End If
        ClearcustRecord()
        ' For example, rcnum 38 is stored as "00038". The "NEW NAME" placeholder stops later scans
        ' from treating the slot as free.
        custrec0.custnum0 = Trim(Format(rcnum, "00000"))
        custrec0.name0 = "NEW NAME"
        ' The cache and the file are updated with the same record, so the next scan sees the slot
        ' as taken in both.
        custaray0(rcnum) = custrec0
        FilePut(1, custrec0, rcnum)
        FileClose(1)

        Exit Sub

errorhand:
        ' Same lock retry as the loaders: one-second waits, then a Retry or Cancel prompt on every
        ' sixth failure.
        If (Err.Number = 70) Or (Err.Number = 75) Then
            Sleep(1000)
            errorcounter = errorcounter + 1
            If errorcounter = 6 Then
                Select Case MsgBox(openname & " is " & Err.Description & " - " & Str(Err.Number), MsgBoxStyle.RetryCancel + MsgBoxStyle.SystemModal, "File locked")
                    Case MsgBoxResult.Retry
                        errorcounter = 0
                        Resume
                End Select
            Else
                Resume
            End If

        End If

        ' Any other failure closes the file and sets endi to 0 before reporting.
        FileClose(1)
        endi = 0
        MsgBox(openname & " Save New Cust Record could not be saved " & Str(Err.Number) & " - " & Err.Description)

    End Sub
End Module
