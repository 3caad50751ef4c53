Imports System.Math

Partial Public Class ScoreType

    ' PutIntegers - acts like a normal instruction to put integers in the score data
    Sub PutIntegers(ByVal ptr, ByVal n, ByVal values)
        ' The undo record is a header int, the address, n old ints, then n new ints: 2 + 2n
        ' entries in all.
        Dim change(1 + 2 * n) 'space for a fake instruction (add redo information)'
        ' The high byte tags the record as a put (inserts use &H2000000, deletes &H3000000); the
        ' low part is the count n.
        change(0) = 16777216 + n
        change(1) = ptr
        For i As Integer = 0 To n - 1
            change(2 + i) = SCD(ptr + i)
            change(2 + i + n) = values(i) 'new int is stored after old ints'
            SCD(ptr + i) = values(i)     'store new int'
        Next
        UND.AddChange(change)
    End Sub

    ' PutIntegers - puts the first n of three or four integers given one by one in the score data
    Sub PutIntegers(ByVal ptr, ByVal n, ByVal v0, ByVal v1, ByVal v2, Optional ByVal v3 = 0)
        PutIntegers(ptr, n, New Integer() {v0, v1, v2, v3})
    End Sub

    ' GetInt - returns score integer at ptr
    Function GetInt(ByVal ptr)
        Return SCD(ptr)
    End Function

    ' Increment - add n to an integer at ptr
    Sub Increment(ByVal ptr, ByVal n)
        PutInteger(ptr, SCD(ptr) + n)
    End Sub

    ' PutLong - stores a long in the score data
    Sub PutLong(ByVal ptr, ByVal value)
        ' The low 32 bits, as the signed word that holds them.
        PutInteger(ptr, value << 32 >> 32)
        PutInteger(ptr + 1, value >> 32)
    End Sub

    ' GetLong - returns a long from the score data
    Function GetLong(ByVal ptr) As Long
        Return (SCD(ptr) And &HFFFFFFFFL) Or (CLng(SCD(ptr + 1)) << 32)
    End Function

    ' PutString - converts text to score data ints at ptr
    Sub PutString(ByVal ptr As Integer, ByVal text As String)
        ' One int per four bytes, with room for the terminating 13: "ABC" needs 1 int, "ABCD"
        ' needs 2.
        Dim n = (text.Length + 4) >> 2
        Dim ints(n - 1) As Integer
        Dim c = 0, p = 0
        For i = 0 To text.Length - 1
            ' Each char enters the top byte while earlier ones shift down, so the first char ends
            ' in the low byte, the order GetString and CodeNumber use.
            ints(p) = ints(p) >> 8 And &HFFFFFF Or Asc(text.Substring(i, 1)) << 24
            c += 1
            If c = 4 Then p += 1 : c = 0
        Next
        ints(p) = ints(p) >> 8 And &HFFFFFF Or &HD000000
        ' For a partly filled int, this drops the empty low bytes so the first char sits in the
        ' low byte. For "A" the result is A | 13 << 8.
        While (ints(p) And &HFF) = 0 : ints(p) >>= 8 : End While
        PutIntegers(ptr, n, ints)
    End Sub

    ' PutOffsetString - converts text to score data ints at ptr, with a descriptive length int at ptr
    Sub PutOffsetString(ByVal ptr As Integer, ByVal text As String)
        ' The length int counts itself plus the string ints from PutString.
        PutInteger(ptr, 1 + (Len(text) + 4 >> 2)) 'include length'
        PutString(ptr + 1, text)
    End Sub

    ' PutBkString - stores text byte by byte at ptr, terminated with RETURN
    Sub PutBkString(ByVal ptr As Integer, ByVal text As String)
        Dim c = 0
        For i = 0 To text.Length - 1
            PutBkByte(ptr, c, Asc(text.Substring(i, 1)))
            c += 1
            If c = 4 Then ptr += 1 : c = 0 'count to dword'
        Next
        PutBkByte(ptr, c, 13) 'terminate with RETURN'
    End Sub

    ' GetString - takes int ptr and converts data into a string, can be inserted into text box
    Function GetString(ByVal ptr As Integer) As String
        Dim tx As String = ""
        Dim fin As Boolean = False
        Do
            ' Any byte below 32 ends the text, so control characters cannot be stored and the
            ' RETURN written by PutString stops the read.
            If Not fin Then fin = AddChar(tx, SCD(ptr) And &HFF)
            If Not fin Then fin = AddChar(tx, SCD(ptr) >> 8 And &HFF)
            If Not fin Then fin = AddChar(tx, SCD(ptr) >> 16 And &HFF)
            If Not fin Then fin = AddChar(tx, SCD(ptr) >> 24 And &HFF)
            ptr += 1
        Loop Until fin Or ptr >= SCD.Length
        Return tx
    End Function

    ' AddChar - Helper function, adds character to string. Returns true when end of data is reached.'
    Function AddChar(ByRef str As String, ByVal a As Integer) As Boolean
        If a > 31 Then str &= Chr(a) : Return False
        Return True
    End Function

    ' CodeNumber - Takes the alpha code and returns an integer representing the alpha code (ex. code = "**TO")
    Function CodeNumber(ByVal code)
        Dim j = 0
        For i = 0 To Len(code) - 1
            j += Asc(code.substring(i, 1)) << (8 * i)
        Next
        Return j
    End Function

    ' SSSS - Gets the Alpha code from the score
    Function SSSS(ByVal ptr) As String
        If ptr >= SCD.Length Then Throw New Exception("Error from SSSS: pointer not pointing to score")
        Return Chr(SCD(ptr) And &HFF) & Chr(SCD(ptr) >> 8 And &HFF) & Chr(SCD(ptr) >> 16 And &HFF) & Chr(SCD(ptr) >> 24 And &HFF)
    End Function

    ' SS - Looks at the first two digits of the Alpha code which are the block type
    Function SS(ByVal ptr) As String
        Return Chr(SCD(ptr) And &HFF) & Chr(SCD(ptr) >> 8 And &HFF)
    End Function

    ' Stave - Returns the stave number of the code at cdptr
    Function Stave(ByVal cdptr) As Integer
        Return SCD(cdptr) >> 16 And &HFF
    End Function

    ' PreviousBlock - Returns the address of the previous block
    Function PreviousBlock(ByVal p)
        Dim startptr As Integer = p
        Do
            p = p - 1
            If p = 0 Then Return 0
        Loop Until SS(p) = "**" AndAlso (p + GetNibble(p + 1, 0) = startptr)
        Return p
    End Function

    ' NextSlot - Returns the address of the next time slot
    Function NextSlot(ByVal p)
        If SS(p) <> "**" Then Throw New Exception("Error from NextSlot: not a block pointer")
        ' The end marker is returned unchanged, so repeated calls stay on it.
        If SSSS(p) = "****" Then Return p
        Do : p = NextBlock(p) : Loop Until SSSS(p) = "**SL" Or SSSS(p) = "****"
        Return p
    End Function

    ' EndOfScore - Returns the address of the final ending header of the score
    Function EndOfScore()
        ' SCD(12) holds the array length (MoveData writes it), so this is the last index.
        Return SCD(12) - 1
    End Function

    ' NextBlock - Finds the address of the next block in the linked list
    Function NextBlock(ByVal p)
        Dim np As Integer = p + GetNibble(p + 1, 0)
        If np >= SCD.Length OrElse SS(np) <> "**" Then Throw New Exception("Error from NextBlock: corrupt block pointer at " & Hex(p))
        Return np
    End Function

    ' NextBar - Returns the next barline'
    Function NextBar(ByVal ptr)
        Do : ptr = NextSlot(ptr) : Loop Until IsBarline2(ptr)
        Return ptr
    End Function

    ' PreviousSlot - This function takes a time slot and moves back the pointer until the start of the previous slot.
    Function PreviousSlot(ByVal p)
        Do : p = PreviousBlock(p) : Loop Until SSSS(p) = "**SL" Or p = 0
        Return p
    End Function

    ' NextCode - Function calculates the next code starting with p end returns its address
    Function NextCode(ByVal p)
        ' The top byte of a code's first int is its length in ints.
        Return p + (SCD(p) >> 24)  'Endof Block Code
    End Function

    'This method moves data in the score up or down by n ints
    Sub MoveData(ByVal ptr, ByVal n)
        Dim p, oldlen As Integer
        p = ptr
        ' On delete, a pointer exactly at ptr keeps its value, since the data after the deleted
        ' range slides down to it.
        If n < 0 Then p += 1    'Code being deleted
        oldlen = SCD.Length
        If cptr >= p Then cptr += n
        If oldsysptr >= p Then oldsysptr += n
        If sbptr >= p Then sbptr += n
        If ebptr >= p Then ebptr += n
        If sxptr >= p Then sxptr += n
        If exptr >= p Then exptr += n
        If axptr >= p Then axptr += n
        If bxptr >= p Then bxptr += n
        If xxptr >= p Then xxptr += n
        If MDIWindow.psptr >= p Then MDIWindow.psptr += n
        If MDIWindow.repeatbar_ptr >= p Then MDIWindow.repeatbar_ptr += n
        If MDIWindow.repeatbar_ptr1 >= p Then MDIWindow.repeatbar_ptr1 += n
        If MDIWindow.repeat_ptr >= p Then MDIWindow.repeat_ptr += n
        If MDIWindow.segno_ptr >= p Then MDIWindow.segno_ptr += n
        ' The bound is inclusive, so aptr needs SCD(7) + 1 entries.
        For i = 0 To SCD(7)
            If aptr(i) >= p Then aptr(i) += n
        Next
        If n > 0 Then   'Code Inserted'
            ReDim Preserve SCD(oldlen + n - 1)
            ' Copying from the top down keeps the overlapping range from being overwritten before
            ' it is moved.
            For i As Integer = oldlen - 1 To ptr Step -1
                SCD(i + n) = SCD(i)
            Next
            ' Only count and address are recorded; callers fill the gap through PutInteger or
            ' PutIntegers, which records the values.
            Dim change() As Object = {&H2000000 + n, ptr}
            UND.AddChange(change)
        ElseIf n < 0 Then
            n = -n
            Dim change(1 + n)
            change(0) = &H3000000 + n
            change(1) = ptr
            ' Old ints are saved before being overwritten so the delete can be undone.
            For i As Integer = 0 To n - 1
                change(2 + i) = SCD(ptr + i)
            Next
            UND.AddChange(change)
            For i As Integer = ptr + n To oldlen - 1
                SCD(i - n) = SCD(i)
            Next
            ReDim Preserve SCD(oldlen - n - 1)
        End If
        PutInteger(12, SCD.Length)
    End Sub

    ' InsertSlot - Inserts a time slot
    Private Sub InsertSlot(ByVal slptr, ByVal flags, ByVal time)
        Dim hold(2) As Integer
        Dim width = &H10    'width of time slot'
        If time < 0 Then
            ' Underneath End Signs is invalid for time slots, if they exist
            Dim timeslot As Integer = slptr
            If EndOfScore(timeslot) Then timeslot = PreviousSlot(timeslot)
            time = GetNibble(timeslot + 2, 1)
        End If

        MoveData(slptr, 3) 'insert 3 ints'

        hold(0) = CodeNumber("**SL")
        ' The low part of the second int is the slot length in ints; a new slot has no codes, so
        ' it is 3.
        hold(1) = 3 Or flags << 16
        hold(2) = width Or &H800 Or time << 16
        PutIntegers(slptr, 3, hold)
        Increment(13, width)         'increment FIRST BACKUP BYTE'
    End Sub

    ' DeleteSlot - Deletes a time slot
    Public Sub DeleteSlot(ByVal slptr)
        If slptr = 0 Then Exit Sub 'not part of score
        If SSSS(slptr) <> "**SL" Then Exit Sub 'not a time slot'
        ' Slotwidth is read before the slot is removed. SCD(13) is the running total that
        ' InsertSlot adds &H10 to.
        Increment(13, -Slotwidth(slptr))
        MoveData(slptr, -GetNibble(slptr + 1, 0))
        ' Keeps the current block on a slot rather than the end marker.
        If SSSS(cptr) = "****" Then cptr = PreviousSlot(cptr)
    End Sub

    ' DeleteBlock - Deletes a block
    Private Sub DeleteBlock(ByVal slptr)
        MoveData(slptr, -GetNibble(slptr + 1, 0))
    End Sub

    ' MoveCode - Moves a code from one slot to another
    Sub MoveCode(ByVal slptr, ByVal cdptr, ByVal slptr2) 'moves code at cdptr from slot slptr to slot slptr2'
        Dim n As Integer
        Dim destptr As Integer
        n = GetByte(cdptr, 3)
        destptr = slptr2 + 3
        ' The copy goes in as the first code after the destination header, and the slot length
        ' grows to match.
        MoveData(destptr, n)
        Increment(slptr2 + 1, n)
        ' Inserting before the source slot shifts it up by n.
        If slptr2 < slptr Then
            slptr += n
            cdptr += n
        End If
        For i = 0 To n - 1
            PutInteger(destptr + i, GetInt(cdptr + i))
        Next
        MoveData(cdptr, -n)
        Increment(slptr + 1, -n)
    End Sub

    ' DeleteCode - Deletes a code
    Private Sub DeleteCode(ByVal slptr, ByVal ptr)
        Dim n As Integer

        If slptr = 0 Or ptr = 0 Then Exit Sub ' Not part of score
        n = SCD(ptr) >> 24
        MoveData(ptr, -n)
        ' Shrinking the length keeps NextBlock landing on the next header.
        Increment(slptr + 1, -n)
    End Sub

End Class
