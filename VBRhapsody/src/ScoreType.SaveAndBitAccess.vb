' Tracks per-stave voice timing while notes are aligned, turns packed note values into lengths,
' writes the score's word array to disk either whole or as a reduced blank copy, and reads and
' writes bit fields inside those words. UpdateQueues gets note and rest lengths from
' CalculateNoteLength and keeps, for each stave, the end time of each of two voices plus a pending
' offset, with queue(0,0) as the current time. Setters that go through PutInteger pass every real
' change to UND.AddChange before writing, while the X variants write SCD or Bk directly. SaveScore
' and SaveBlankScore both write SCD words in order with a BinaryWriter.
Imports System.IO
Imports System.Math

Partial Public Class ScoreType

    ''' <summary>
    ''' Processes the slot at ptr for staves 1 to SCD(7). Returns False as soon as a note cluster or
    ''' rest is moved, so later staves are left untouched, and True otherwise. queue(qy,0) and
    ''' queue(qy,1) are the voice end times and queue(qy,2) is an offset not yet folded in.
    ''' </summary>
    Private Function UpdateQueues(ByVal ptr As Object, ByVal align As Object) As Boolean

        Dim qy, qn, qq, qb, ql As Integer
        Dim qx, ncptr As Integer
        Dim slotused As Boolean
        Dim len1, len2, len3 As Integer
        Dim notesmoved As Boolean

        UpdateQueues = False

        qq = SCD(7)
        slotused = False
        For qy = 1 To qq

            ' SND holds pointers to the slot's first note, second note and rest on stave qy, and
            ' zero means that item is absent.
            SND = GetFullNoteData(ptr, qy, 0, 0, 0)
            ' Here qn and qb say how far each voice's end, offset included, lies from the current
            ' time. With queue(0,0)=96, queue(qy,0)=48 and no offset, qn=-48 and voice 1 is
            ' behind; -1 to 1 counts as in step.
            qn = queue(qy, 0) + queue(qy, 2) - queue(0, 0)   'Note 1
            qb = queue(qy, 1) + queue(qy, 2) - queue(0, 0)   'Note 2
            len1 = 0 : len2 = 0 : len3 = 0
            If SND.p1 Then
                len1 = CalculateNoteLength(SCD(SND.p1 + 1))  'Note 1
                ClearBits(SND.p1 + 2, &HE00000)
            End If
            If SND.p2 Then
                len2 = CalculateNoteLength(SCD(SND.p2 + 1))  'Note 2
                ClearBits(SND.p2 + 2, &HE00000)
            End If
            If SND.p3 Then
                len3 = CalculateNoteLength(SCD(SND.p3 + 1))  'Rest
            End If

            ' Select Case True takes the first case that holds. Without align, a mismatch only
            ' appends a warning naming the stave.
            Select Case True
                Case qn < -1 And qb < -1 And (SND.p1 > 0 Or SND.p2 > 0)
                    If align Then
                        notesmoved = False
                        axptr = ptr
                        bxptr = SND.p2
                        If SND.p1 Then
                            notesmoved = MoveNotecluster(qy, ptr, SND.p1, True, False, align) > 0
                        End If
                        If SND.p2 Then
                            notesmoved = notesmoved Or MoveNotecluster(qy, axptr, bxptr, True, False, align) > 0
                        End If
                        If notesmoved Then Exit Function
                    Else
                        warning = warning & "   Possible missing note or rest on stave" & Str(qy) & vbCrLf
                    End If
                Case qn < -1 And qb < -1 And SND.p3 > 0 And align
                    If MoveRest(qy, ptr, SND.p3, True) Then Exit Function
                ' And binds tighter than Or, so this reads (qn < -1 And p1 > 0) Or (qb < -1 And p2
                ' > 0), and the lagging voice is moved, with voice 1 taking priority.
                Case qn < -1 And SND.p1 > 0 Or qb < -1 And SND.p2 > 0
                    If align Then
                        If qn < -1 Then ncptr = SND.p1 Else ncptr = SND.p2
                        notesmoved = MoveNotecluster(qy, ptr, ncptr, True, False, align) > 0
                        If notesmoved Then Exit Function
                    Else
                        warning = warning & "   Possible missing note or rest on stave" & Str(qy) & vbCrLf
                    End If
                ' A voice more than 1 ahead of the current time is moved with the opposite flags
                ' (False, True).
                Case qn > 1 And SND.p1 > 0 Or qb > 1 And SND.p2 > 0
                    If qn > 1 And SND.p1 Then ncptr = SND.p1 Else ncptr = SND.p2
                    If align Then
                        notesmoved = MoveNotecluster(qy, ptr, ncptr, False, True, align) > 0
                        If notesmoved Then Exit Function
                    Else
                        warning = warning & "   Possible misaligned note on stave" & Str(qy) & vbCrLf
                    End If
            End Select

            Select Case True
                ' A rest with bit 6 set in its third word sets every stave's offset to the rest's
                ' length.
                Case SND.p3 > 0 AndAlso GetBit(SND.p3 + 2, 6)
                    slotused = True
                    For qx = 1 To qq
                        queue(qx, 2) = len3
                    Next
                ' A lone rest extends whichever voice ends earlier. When both end together it goes
                ' into the offset instead, so voices at 96 and 144 with len3 48 put voice 1 at
                ' 144.
                Case SND.p1 = 0 And SND.p2 = 0 And SND.p3 > 0
                    slotused = True
                    Select Case True
                        Case queue(qy, 0) < queue(qy, 1)
                            queue(qy, 0) += len3
                            slotused = True
                        Case queue(qy, 1) < queue(qy, 0)
                            queue(qy, 1) += len3
                            slotused = True
                        Case Else
                            queue(qy, 2) += len3
                    End Select
                Case SND.p1 > 0 And SND.p3 > 0
                    slotused = True
                    ' The pending offset is folded into both voices, and then both restart from
                    ' the current time: voice 1 ends after the note and voice 2 after the rest.
                    queue(qy, 0) += queue(qy, 2)
                    queue(qy, 1) += queue(qy, 2)
                    queue(qy, 2) = 0
                    queue(qy, 0) = queue(0, 0) + len1
                    queue(qy, 1) = queue(0, 0) + len3
                Case SND.p2 > 0 And SND.p3 > 0
                    slotused = True
                    queue(qy, 0) += queue(qy, 2)
                    queue(qy, 1) += queue(qy, 2)
                    queue(qy, 2) = 0
                    queue(qy, 1) = queue(0, 0) + len2
                    queue(qy, 0) = queue(0, 0) + len3
                Case SND.p1 > 0 And SND.p2 > 0
                    slotused = True
                    queue(qy, 0) += queue(qy, 2)
                    queue(qy, 1) += queue(qy, 2)
                    queue(qy, 2) = 0
                    queue(qy, 0) = queue(0, 0) + len1
                    queue(qy, 1) = queue(0, 0) + len2
                Case SND.p1 > 0
                    slotused = True
                    queue(qy, 0) += queue(qy, 2)
                    queue(qy, 1) += queue(qy, 2)
                    queue(qy, 2) = 0
                    ' The current time catches up with voice 1 if that voice is later, and a voice
                    ' 2 that ended with voice 1 stays in step. With current 96, both voices at 96
                    ' and len1 48, both end at 144.
                    If queue(0, 0) < queue(qy, 0) Then queue(0, 0) = queue(qy, 0)
                    If queue(qy, 1) = queue(qy, 0) Then
                        queue(qy, 1) = queue(0, 0) + len1
                    End If
                    queue(qy, 0) = queue(0, 0) + len1

                Case SND.p2 > 0
                    slotused = True
                    queue(qy, 1) += queue(qy, 2)
                    queue(qy, 0) += queue(qy, 2)
                    queue(qy, 2) = 0
                    If queue(0, 0) < queue(qy, 1) Then queue(0, 0) = queue(qy, 1)
                    If queue(qy, 0) = queue(qy, 1) Then
                        queue(qy, 0) = queue(0, 0) + len2
                    End If
                    queue(qy, 1) = queue(0, 0) + len2
                ' A stave with nothing in this slot leaves its queues unchanged.
                Case SND.p1 = 0 And SND.p2 = 0 And SND.p3 = 0

                Case Else
                    ' This is reached only when a pointer is negative, because every mix of
                    ' positive and zero pointers is matched above.
                    Throw New Exception("Illegal combination")
            End Select
        Next
        ' When no stave used the slot, the next-event time queue(0,1) is left as it was.
        If slotused = False Then Return True
        ' queue(0,1) becomes the earliest voice end, offset included, that lies after the current
        ' time, and 9999 means none was found. With current 96 and ends at 144 and 120 the result
        ' is 120.
        ql = 9999
        For qy = 1 To qq
            If queue(qy, 0) + queue(qy, 2) > queue(0, 0) And queue(qy, 0) + queue(qy, 2) < ql Then
                ql = queue(qy, 0) + queue(qy, 2)
            End If
            If queue(qy, 1) + queue(qy, 2) > queue(0, 0) And queue(qy, 1) + queue(qy, 2) < ql Then
                ql = queue(qy, 1) + queue(qy, 2)
            End If
        Next
        If ql < 9999 Then queue(0, 1) = ql
        Return True

    End Function

    Private Function CalculateNoteLength(ByVal nv As Object) As Object
        Dim x, tc, tn As Integer
        Dim length As Double

        ' Bits 0-2 give the base 6 << n and bits 3-4 give a dot count d. The next line makes x
        ' into 2x - (x >> d), which is x, 1.5x or 1.75x for d = 0, 1 or 2; for example nv = 11
        ' turns 48 into 72.
        x = 6 << (nv And 7)
        x = x + x - (x >> (nv >> 3 And 3))
        length = x   'Convert to Double to avoid overflow problems
        ' Bit 5 scales the length by bits 12-15 over bits 8-11 when both are nonzero, so nv =
        ' &H2323 gives 48 * 2 / 3 = 32.
        If nv And 32 Then
            tn = nv >> 8 And 15
            tc = nv >> 12 And 15
            If tn > 0 And tc > 0 Then length = length * tc / tn
        End If
        Return length

    End Function


    ''' <summary>
    ''' Only marks the score modified and raises UpdateThisScore with ThisScNo; no score data
    ''' changes.
    ''' </summary>
    Sub ExtendAndUpdate()
        Modified = True
        RaiseEvent UpdateThisScore(ThisScNo)

    End Sub

    Public Sub SaveScore(ByVal filename As Object, ByVal keepName As Object)     'Purpose of keepName is to retain or not the Saved Filename

        Dim fs As FileStream, bw As BinaryWriter

        ' An empty filename means saving under SavedFilename, and nothing is written when that is
        ' empty too.
        If filename = "" Then
            filename = SavedFilename
        End If
        If filename = "" Then
            MsgBox("Use 'Save as...' to save this file")
            Exit Sub
        End If

        ' The extension test ignores case, so a name ending in ".VBR" is kept as it is.
        If LCase(Right(filename, 4)) <> ".vbr" Then filename = filename & ".vbr"
        Dim i As Integer
        fs = New FileStream(filename, FileMode.Create, FileAccess.Write)
        bw = New BinaryWriter(fs)
        Try
            ' Each SCD word is written in array order with no extra header, so the file size
            ' follows SCD.Length.
            For i = 0 To SCD.Length - 1
                bw.Write(SCD(i))
            Next
            bw.Close()
        Catch e As IOException
            ' The score stays modified under its old name, so the failed file does not look saved.
            MsgBox(e.Message)
            Exit Sub
        End Try
        ' Modified is cleared in either case, but SavedFilename and Name switch to the new file
        ' only when keepName is set.
        If keepName Then SavedFilename = filename
        Modified = False
        If keepName Then Name = IO.Path.GetFileNameWithoutExtension(SavedFilename)
        RaiseEvent UpdateThisScore(ThisScNo)

    End Sub

    ''' <summary>
    ''' Writes a reduced copy of SCD: the first four words, whole SC and ST blocks, main SY blocks,
    ''' a replacement HD block, and an SL block cut down to its clefs, where writing stops.
    ''' </summary>
    Sub SaveBlankScore(ByVal filename As Object)
        Dim ptr As Integer
        Dim i As Integer
        Dim tag As String
        Dim fs As FileStream
        fs = New FileStream(filename, FileMode.Create, FileAccess.Write)

        Using bw As BinaryWriter = New BinaryWriter(fs)
            With bw
                ptr = 0
                For i = 1 To 4
                    .Write(SCD(ptr))
                    ptr += 1
                Next

                ' NextBlock steps through the blocks in order and unlisted tags are skipped; the
                ' loop only ends inside the SL case.
                Do
                    tag = SSSS(ptr)
                    Select Case tag
                        Case "**SC"
                            ' The low 16 bits of a block's second word give its length in words,
                            ' and the copy starts at the tag word.
                            For i = 0 To (SCD(ptr + 1) And &HFFFF) - 1
                                .Write(SCD(ptr + i))
                            Next
                        Case "**ST"
                            For i = 0 To (SCD(ptr + 1) And &HFFFF) - 1
                                .Write(SCD(ptr + i))
                            Next
                        Case "**SY"
                            If (SCD(ptr + 1) And &HFF0000) = 0 Then 'Write main system only
                                For i = 0 To (SCD(ptr + 1) And &HFFFF) - 1
                                    .Write(SCD(ptr + i))
                                Next
                            End If
                        Case "**HD"
                            ' The HD block is replaced by three words ending in zero, so none of
                            ' its own content is written.
                            .Write(&H44482A2A)
                            .Write(3)
                            .Write(0)
                        Case "**SL"
                            .Write(&H4C532A2A)
                            ' The length 2 * clefs + 3 counts the three leading words plus two
                            ' words per clef, matching what the loop writes before the closing
                            ' word.
                            .Write(2 * NoOfClefs(ptr) + 3)
                            .Write(SCD(ptr + 2))
                            ptr += 3
                            Do
                                ' Each code for which SS returns "CL" is copied as two words. At
                                ' "**" a closing word is written and the file is closed, so no
                                ' block after SL is saved.
                                tag = SS(ptr)
                                If tag = "CL" Then
                                    .Write(SCD(ptr))
                                    .Write(SCD(ptr + 1))
                                ElseIf tag = "**" Then
                                    .Write(&H2A2A2A2A)
                                    .Close()
                                    Exit Sub
                                End If
                                ptr = NextCode(ptr)
                            Loop
                    End Select
                    ptr = NextBlock(ptr)
                Loop
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Counts the codes after the block's three leading words for which SS returns "CL", stopping
    ''' at "**". It walks the same codes as the SL loop in SaveBlankScore, so the length it yields
    ''' matches the words written.
    ''' </summary>
    Private Function NoOfClefs(ByVal ptr As Object) As Object
        Dim n As Integer = 0
        ptr += 3
        Do
            Select Case SS(ptr)
                Case "CL"
                    n += 1
                Case "**"
                    Return n
            End Select
            ptr = NextCode(ptr)
        Loop
    End Function

    Sub AddMarker()
        UND.AddMarker(cptr)
    End Sub
    Function GetBit(ByVal ptr As Object, ByVal n As Object) As Object
        GetBit = (SCD(ptr) And 1 << n) <> 0
    End Function

    ''' <summary>
    ''' SetBits, ClearBits, PutBits and ToggleBits go through PutInteger, while SetBitsX and
    ''' ClearBitsX write SCD directly and pass nothing to UND.
    ''' </summary>
    Sub SetBits(ByVal ptr As Integer, ByVal mask As Integer)
        PutInteger(ptr, SCD(ptr) Or mask)
    End Sub

    Sub SetBitsX(ByVal ptr As Integer, ByVal mask As Integer)
        SCD(ptr) = SCD(ptr) Or mask
    End Sub
    Sub ClearBits(ByVal ptr As Integer, ByVal mask As Integer)
        PutInteger(ptr, SCD(ptr) And Not mask)
    End Sub

    Sub ClearBitsX(ByVal ptr As Integer, ByVal mask As Integer)
        SCD(ptr) = SCD(ptr) And Not mask
    End Sub

    Sub PutBits(ByVal ptr As Object, ByVal mask As Object, ByVal value As Object)
        ' And binds tighter than Or, so bits inside mask take value's bits. For example, word &HF0
        ' with mask &H0F and value &H35 gives &HF5.
        PutInteger(ptr, (SCD(ptr) And Not mask) Or value And mask)

    End Sub

    Sub ToggleBits(ByVal ptr As Integer, ByVal mask As Integer)
        PutInteger(ptr, SCD(ptr) Xor mask)
    End Sub
    ''' <summary>
    ''' Byte 0 is the least significant. Value is cut to 8 bits first, and an n outside 0-3 leaves
    ''' the word unchanged.
    ''' </summary>
    Sub PutByte(ByVal ptr As Object, ByVal n As Object, ByVal value As Object)
        value = value And &HFF
        Select Case n
            Case 0
                PutInteger(ptr, (SCD(ptr) And &HFFFFFF00) Or value)
            Case 1
                PutInteger(ptr, (SCD(ptr) And &HFFFF00FF) Or (value << 8))
            Case 2
                PutInteger(ptr, (SCD(ptr) And &HFF00FFFF) Or (value << 16))
            Case 3
                PutInteger(ptr, (SCD(ptr) And &HFFFFFF) Or (value << 24))
        End Select

    End Sub

    ''' <summary>
    ''' Value is not masked here, so it must be 0-255 or its higher bits are ORed into the
    ''' neighbouring bytes; this write bypasses PutInteger.
    ''' </summary>
    Sub PutByteX(ByVal ptr As Object, ByVal n As Object, ByVal value As Object)
        Select Case n
            Case 0
                SCD(ptr) = (SCD(ptr) And &HFFFFFF00) Or value
            Case 1
                SCD(ptr) = (SCD(ptr) And &HFFFF00FF) Or (value << 8)
            Case 2
                SCD(ptr) = (SCD(ptr) And &HFF00FFFF) Or (value << 16)
            Case 3
                SCD(ptr) = (SCD(ptr) And &HFFFFFF) Or (value << 24)
        End Select

    End Sub

    ''' <summary>
    ''' Same byte placement as PutByteX, applied to Bk with no record passed to UND.
    ''' </summary>
    Sub PutBkByte(ByVal ptr As Object, ByVal n As Object, ByVal value As Object)
        Select Case n
            Case 0
                Bk(ptr) = (Bk(ptr) And &HFFFFFF00) Or value
            Case 1
                Bk(ptr) = (Bk(ptr) And &HFFFF00FF) Or (value << 8)
            Case 2
                Bk(ptr) = (Bk(ptr) And &HFF00FFFF) Or (value << 16)
            Case 3
                Bk(ptr) = (Bk(ptr) And &HFFFFFF) Or (value << 24)
        End Select

    End Sub

    Function GetByte(ByVal ptr As Object, ByVal n As Object) As Object
        ' The mask keeps only byte n, so any sign bits shifted in are dropped.
        Return (SCD(ptr) >> (8 * n)) And &HFF
    End Function

    Function GetBkByte(ByVal ptr As Object, ByVal n As Object) As Object
        Return (Bk(ptr) >> (8 * n)) And &HFF
    End Function

    Sub PutNibble(ByVal ptr As Object, ByVal n As Object, ByVal value As Object)
        ' n = 0 replaces the low 16 bits with value's low 16 bits, and any other n replaces the
        ' high 16 bits, with value's bits above 16 shifted out.
        If n = 0 Then
            PutInteger(ptr, (SCD(ptr) And &HFFFF0000) Or (value And &HFFFF))
        Else
            PutInteger(ptr, (SCD(ptr) And &HFFFF) Or (value << 16))
        End If
    End Sub

    Function GetNibble(ByVal ptr As Object, ByVal n As Object) As Object

        ' Both halves come back signed on 32-bit Integer words. The shift left then right
        ' sign-extends the low half, so &HFFFF reads back as -1.
        If n > 0 Then
            Return (SCD(ptr) >> 16)
        Else
            Return (SCD(ptr) << 16) >> 16
        End If

    End Function
    Sub PutInteger(ByVal ptr As Integer, ByVal value As Integer)
        ' An equal value is a no-op and records nothing. Otherwise the address, old value and new
        ' value go to UND.AddChange before SCD is overwritten.
        If SCD(ptr) = value Then Exit Sub
        UND.AddChange(New Integer() {16777217, ptr, SCD(ptr), value})
        SCD(ptr) = value

    End Sub

End Class
