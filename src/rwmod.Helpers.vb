Option Strict Off
Option Explicit On

Partial Module rwmod
    ''' <summary>
    ''' The part of a sale's tax carried by one payment: amount * tottax / total, or 0 when the
    ''' total is 0.
    ''' </summary>
    Public Function GettaxonsubF(ByVal amount As Decimal, ByVal total As Decimal, ByVal tottax As Decimal) As Decimal
        If total = 0 Then Return 0
        Return amount * tottax / total
    End Function

    ''' <summary>
    ''' The text with the first letter of each word in capitals, e.g. "jo bloggs" gives "Jo Bloggs".
    ''' </summary>
    Public Function BCaseF(ByVal text As String) As String
        Return StrConv(text, VbStrConv.ProperCase)
    End Function

    ''' <summary>
    ''' Blanks every field of custrec0 with spaces, so a cleared record reads blank from disk.
    ''' </summary>
    Public Sub ClearcustRecord()
        custrec0.custnum0 = Space(5)
        custrec0.name0 = Space(40)
    End Sub

    ''' <summary>
    ''' Saves one record of type typ into openname at record rcnum, the file locked while it
    ''' writes. typ 15 writes LEDrec0, at the record FindEmptyLedRec gives when rcnum is 0. typ 100
    ''' only makes sure the file is there.
    ''' </summary>
    Public Sub saveone(ByVal openname As String, ByVal endi As Integer, ByVal rcnum As Integer, ByVal typ As Integer, ByVal ln As Integer)
        Dim errorcounter As Integer = 0
        On Error GoTo errorhand
        If typ = 15 And rcnum = 0 Then FindEmptyLedRec(openname, endi, rcnum, ln)

        FileOpen(1, NetPath & openname, OpenMode.Random, OpenAccess.ReadWrite, OpenShare.LockReadWrite, ln)
        If typ = 15 Then FilePut(1, LEDrec0, rcnum)
        FileClose(1)
        Exit Sub

errorhand:
        If (Err.Number = 70) Or (Err.Number = 75) Then
            System.Threading.Thread.Sleep(1000)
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
        FileClose(1)
        MsgBox(openname & Str$(rcnum) & " Record could not be saved " & Str$(Err.Number) & Err.Description)
    End Sub
End Module
