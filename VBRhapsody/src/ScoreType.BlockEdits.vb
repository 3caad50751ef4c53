' Edits notes and other score codes, either over the selected block or at the cursor. ShiftBlock
' and ModifyBlock walk slots from sbptr up to ebptr, restricted to staves sbst to ebst, and act on
' the codes chosen by bit flags in bud. ModifyBlock and ChangeNoteValue take note pointers from
' the shared SND record and hand them to small helpers that rewrite bit fields in place. The
' public routines end with ExtendAndUpdate. The two transposition helpers rewrite the note word
' found at cdptr+3+n.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class ScoreType

    ''' <summary>
    ''' Moves note n by the step distance between key(0, st) and key(1, st), then chooses a written
    ''' accidental that keeps the note's offset from the new key's shift.
    ''' </summary>
    Private Sub TransposeNoteInKey(ByVal cdptr, ByVal st, ByVal n, ByVal interval)

        Dim k, c, cl As Integer
        k = key(0, st) And 255
        c = key(1, st) And 255
        cl = clef(st) And 255
        Dim accCode, shift As Integer

        Dim pitchchange As Integer
        Dim noteName As Integer
        Dim existing As Integer
        Dim newnotename As Integer
        Dim newshift As Integer
        Dim oldshift As Integer

        ' Turns the key difference into staff steps; the +70 keeps the Mod operand non-negative.
        ' For example, k=0 and c=1 give 4*71=284, and 284 Mod 7 = 4 steps.
        pitchchange = (4 * (c - k + 70)) Mod 7
        If interval = 12 Then pitchchange = 7
        If interval = -12 Then pitchchange = -7
        ' A downward interval makes the step count negative, so 4 becomes -3.
        If interval < 0 And pitchchange > 0 Then pitchchange = pitchchange - 7

        existing = SCD(cdptr + 3 + n)
        noteName = existing And 63
        ' The note name is the low 6 bits. Removing the clef offset gives the position within the
        ' 7-step cycle, which is looked up in the old key here and in the new key after moving.
        newnotename = (noteName - ClefOffset(cl) + 70) Mod 7
        oldshift = Mastershift(k, newnotename)
        newnotename = (noteName + pitchchange - ClefOffset(cl) + 70) Mod 7

        newshift = Mastershift(c, newnotename)

        ' Bits 8-10 hold the accidental code, and AccShift turns it into a shift.
        accCode = (existing >> 8) And 7
        shift = AccShift(accCode)

        ' Select Case True takes the first true case. A note with no accidental (code 0) keeps
        ' none. Otherwise the case is chosen by how the written shift differs from the old key's
        ' shift, and the code picked gives the same difference against newshift.
        Select Case True
            Case accCode = 0
            Case shift = oldshift Or (accCode = 3 And oldshift = 0)
                Select Case True
                    Case newshift = 0 : accCode = 3
                    Case newshift = 1 : accCode = 1
                    Case newshift = -1 : accCode = 2
                End Select
            Case shift = oldshift + 1 Or (accCode = 3 And oldshift = -1)
                Select Case True
                    Case newshift = 0 : accCode = 1
                    Case newshift = 1 : accCode = 4
                    Case newshift = -1 : accCode = 3
                End Select
            Case shift = oldshift - 1 Or (accCode = 3 And oldshift = 1)
                Select Case True
                    Case newshift = 0 : accCode = 2
                    Case newshift = 1 : accCode = 3
                    Case newshift = -1 : accCode = 5
                End Select
            Case shift = oldshift + 2
                Select Case True
                    Case newshift = 0 : accCode = 4
                    Case newshift = 1 : accCode = -1
                    Case newshift = -1 : accCode = 1
                End Select
            Case shift = oldshift - 2
                Select Case True
                    Case newshift = 0 : accCode = 5
                    Case newshift = 1 : accCode = 2
                    Case newshift = -1 : accCode = -1
                End Select
            Case Else : accCode = -1
        End Select
        ' When no code can express the result, the routine beeps and drops the accidental.
        If accCode = -1 Then Beep() : accCode = 0

        ' The mask clears bits 0-5 and 8-10 and keeps the other flags. The new name is the old one
        ' plus pitchchange.
        PutInteger(cdptr + 3 + n, (existing And &HFFFFF8C0) + noteName + pitchchange + (accCode << 8))
    End Sub
    Private Sub TransposeNoteChromatic(ByVal cdptr, ByVal st, ByVal n, ByVal interval)

        Dim existing, a, x As Integer

        existing = SCD(cdptr + 3 + n)
        a = (existing >> 8) And 7
        Dim original As Integer = existing
        ' Converts the note to an absolute pitch, adds interval semitones, and re-encodes it with
        ' CodePitch. AccSh slot 0 records the old accidental shift and slot 1 the new one, each
        ' plus 16.
        x = CalcPitch(0, st, existing)
        If a > 0 Then AccSh(0, st, existing And &H3F) = AccShift(a) + 16 'captures accidental shift code
        existing = CodePitch(st, x + interval)
        a = (existing >> 8) And 7
        If a > 0 Then AccSh(1, st, existing And &H3F) = AccShift(a) + 16 'captures accidental shift code
        ' Only the pitch and accidental fields come from CodePitch; all other bits of the original
        ' word stay.
        PutInteger(cdptr + 3 + n, (original And &HFFFFF8C0) Or existing)
    End Sub
    ''' <summary>
    ''' Moves positional fields by d steps. Each field stores steps times 8, so its low 3 bits are
    ''' left untouched. With no block selected (sbptr = 0), nothing happens.
    ''' </summary>
    Public Sub ShiftBlock(ByVal d, ByVal bud, ByVal altkey)
        Dim c, i, st As Integer
        Dim scode As String
        If sbptr = 0 Then Exit Sub
        c = sbptr
        Do While Not EndOfScore(c) And c <= ebptr
            i = c + 3
            Do While Not EndOfCodes(i)
                st = GetByte(i, 2)
                If st >= sbst And st <= ebst Then
                    scode = SS(i)
                    If scode = "NC" Then
                        Dim critsplit, altered As Boolean
                        altered = GetBit(i + 2, 16) <> 0
                        critsplit = GetBit(i + 3, 19) <> 0
                        ' Notes flagged at bit 19 are shifted only when altkey is set.
                        If Not critsplit Or altkey And critsplit Then
                            ' In bud, bit 1 shifts every note, bit 2 only notes without bit 16
                            ' set, and bit 4 only notes with it set.
                            If (bud And 1) > 0 Or (bud And 2) > 0 And Not altered Or (bud And 4) > 0 And altered Then ShiftNote(i, d)
                        End If
                    End If
                    If scode = "TX" Then
                        Dim p1 As Integer = GetNibble(i + 1, 0)
                        p1 = p1 And &HFFFFFFF8
                        ' Bit 8 shifts every text code. Bit 16 shifts only text whose position
                        ' equals the cursor position cpos.
                        If (bud And 8) Or (bud And 16) And p1 = 8 * cpos Then
                            p1 += d * 8
                            PutNibble(i + 1, 0, p1)
                        End If
                    End If
                    ' Bits 32 to 16384 each select one code type. HP/HQ and PM/PN keep their
                    ' position one word further on, at i+2.
                    If scode = "PD" And bud And 32 Then Shifty(i + 1, d)
                    If scode = "OC" And bud And 64 Then Shifty(i + 1, d)
                    If scode = "DR" And bud And 128 Then Shifty(i + 1, d)
                    If scode = "DN" And bud And 256 Then Shifty(i + 1, d)
                    If scode = "BM" And bud And 512 Then Shifty(i + 1, d)
                    If scode = "GP" And bud And 1024 Then Shifty(i + 1, d)
                    If (scode = "HP" Or scode = "HQ") And bud And 2048 Then Shifty(i + 2, d)
                    If (scode = "PM" Or scode = "PN") And bud And 4096 Then Shifty(i + 2, d)
                    If scode = "SB" And bud And 8192 Then Shifty(i + 1, d)
                    If scode = "GC" And bud And 16384 Then Shifty(i + 1, d)
                End If
                i = NextCode(i)
            Loop
            c = NextSlot(c)
        Loop
        ExtendAndUpdate()
    End Sub
    Private Sub Shifty(ByVal p, ByVal d)
        PutNibble(p, 0, GetNibble(p, 0) + d * 8)
    End Sub

    ''' <summary>
    ''' A value of -1 is rejected. FindNearestNote fills SND with the pointers of the note nearest
    ''' the cursor.
    ''' </summary>
    Public Sub ChangeNoteValue(ByVal value, ByVal altkey)

        If cptr = 0 Or value = -1 Then Beep() : Exit Sub
        FindNearestNote(cptr, cst, altkey, cpos)

        Select Case True
            ' A negative value is stored only through p3, masked to its low 16 bits, so -2 becomes
            ' 65534. A positive value goes to p1 first, otherwise to p2.
            Case value < 0 And SND.p3 > 0 : PutInteger(SND.p3 + 1, value And 65535)
            Case value > 0 And SND.p1 > 0 : PutInteger(SND.p1 + 1, value)
            Case value > 0 And SND.p2 > 0 : PutInteger(SND.p2 + 1, value)
            Case Else : Beep() : Exit Sub
        End Select
        TidySlot(cptr, -1, 0)
        ExtendAndUpdate()
    End Sub
    ''' <summary>
    ''' modify picks the operation and d its variant. In bud, bit 2 selects the p1 note and bit 1
    ''' the p2 note; the doubling cases and case 11 ignore bud. A negative value aborts the whole
    ''' call.
    ''' </summary>
    Public Sub ModifyBlock(ByVal modify, ByVal d, ByVal value, ByVal bud, ByVal alternative)
        Dim i, j As Integer

        If sbptr = 0 Or value < 0 Then Beep() : Exit Sub
        i = sbptr
        Do While Not EndOfScore(i) And i <= ebptr
            For j = sbst To ebst
                SND = GetShortNoteData(i, j, 0, alternative, 0)
                Select Case modify

                    Case 2
                        If SND.p1 > 0 And bud And 2 Then ClusterStyle(SND.p1, d)
                        If SND.p2 > 0 And bud And 1 Then ClusterStyle(SND.p2, d)

                    Case 3
                        Select Case d
                            Case 0, 1, 2, 3
                                If SND.p1 > 0 And bud And 2 Then PartStyle(SND.p1, d)
                                If SND.p2 > 0 And bud And 1 Then PartStyle(SND.p2, d)

                            Case 4, 5, 6
                                If SND.p1 > 0 And bud And 2 Then BeamStyle(SND.p1, d - 4)
                                If SND.p2 > 0 And bud And 1 Then BeamStyle(SND.p2, d - 4)

                            Case 7, 8, 9, 10
                                If SND.p1 > 0 Then MakeDouble(SND.p1, d)
                                If SND.p2 > 0 Then MakeDouble(SND.p2, d)
                                If SND.p3 > 0 Then MakeDouble(SND.p3, d)

                            Case 11
                                If SND.p1 > 0 Then PutInteger(SND.p1 + 1, value)
                                If SND.p2 > 0 Then PutInteger(SND.p2 + 1, value)
                                If SND.p3 > 0 Then PutInteger(SND.p3 + 1, value)

                            Case 12
                                ' The pointer with the larger address is handled first and then
                                ' zeroed, so the next two lines handle only the remaining one.
                                If SND.p1 > SND.p2 And bud And 2 Then AddOctave(i, SND.p1) : SND.p1 = 0
                                If SND.p2 > SND.p1 And bud And 1 Then AddOctave(i, SND.p2) : SND.p2 = 0
                                If SND.p1 > 0 And bud And 2 Then AddOctave(i, SND.p1) : SND.p1 = 0
                                If SND.p2 > 0 And bud And 1 Then AddOctave(i, SND.p2) : SND.p2 = 0

                        End Select

                    Case 4
                        If SND.p1 > 0 And bud And 2 Then AccentNote(SND.p1, d)
                        If SND.p2 > 0 And bud And 1 Then AccentNote(SND.p2, d)


                End Select
            Next
            i = NextSlot(i)
        Loop
        ' Only the style changes of modify 3 call ResetScore before the marker is added.
        If modify = 3 Then ResetScore()
        AddMarker()
        ExtendAndUpdate()
    End Sub

    Private Sub MakeDouble(ByVal ptr, ByVal d)
        Dim lp As Integer
        Select Case d
            Case 7
                ' Cases 7 and 8 step the 3-bit field at ptr+1 down or up, clamped to the range 0
                ' to 7.
                lp = GetByte(ptr + 1, 0) And &H7
                If lp > 0 Then lp = lp - 1
                PutBits(ptr + 1, 7, lp)
            Case 8
                lp = GetByte(ptr + 1, 0) And &H7
                If lp < 7 Then lp = lp + 1
                PutBits(ptr + 1, 7, lp)
            Case 9 ' make triplet
                lp = GetInt(ptr + 1)
                Dim nt As Integer = CalculateNoteLength(lp)
                ' A triplet takes two thirds of the length (96 becomes 64), and a dotted note
                ' takes three halves (96 becomes 144). If GetExactNoteValue finds no exact value
                ' (-1), the note stays unchanged.
                nt = (nt * 2) \ 3
                lp = GetExactNoteValue(nt)
                If lp > -1 Then PutInteger(ptr + 1, lp)
            Case 10 ' make dotted
                lp = GetInt(ptr + 1)
                Dim nt As Integer = CalculateNoteLength(lp)
                nt = (nt * 3) \ 2
                lp = GetExactNoteValue(nt)
                If lp > -1 Then PutInteger(ptr + 1, lp)

        End Select
    End Sub
    Private Sub AccentNote(ByVal ptr, ByVal d)
        ' The accent code d goes into the low 4 bits of the word at ptr+2.
        PutBits(ptr + 2, 15, d)
    End Sub
    Private Sub ClusterStyle(ByVal ptr, ByVal d)
        Dim nnotes, i As Integer
        ' The low 4 bits give the number of notes in the cluster, and the notes follow at ptr+4
        ' onward.
        nnotes = GetByte(ptr + 3, 0) And 15
        For i = 1 To nnotes
            NoteStyle(ptr + 3 + i, d)
        Next

    End Sub
    Private Sub NoteStyle(ByVal ptr, ByVal d)
        ' The note style occupies bits 18-20 of the note word.
        PutBits(ptr, 7 << 18, d << 18)
    End Sub
    Private Sub BeamStyle(ByVal ptr, ByVal d)
        ' The beam style occupies bits 6-7; ModifyBlock passes 0 to 2 here.
        PutBits(ptr + 2, 3 << 6, d << 6)
    End Sub

End Class
