Partial Public Class ScoreType

    Private Function InsertAccent(ByVal action, ByVal accent, ByVal slptr, ByVal st, ByVal altkey, ByVal pos)
        If slptr = 0 Or st = 0 Then
            Beep() : Return False
        End If
        FindNearestNote(cptr, cst, altkey, cpos)
        Dim acc, notetied As Boolean
        ' Computed before p1 is replaced by p2 below, so it reflects the original stem pointer. An
        ' unstemmed note never counts as tied.
        notetied = (SND.p1 > 0) And ((SND.p2 > 0) Or (SND.p3 > 0))      ' true if this note is tied
        If SND.p1 = 0 Then SND.p1 = SND.p2                              ' if the note has no stem, put the accent on the first chord element
        If SND.p1 = 0 Then        ' shouldn't happen
            Beep() : Return False
        End If
        ' Read before PutBits overwrites the low five bits, which include &H10, so this is the
        ' accent state before the edit.
        acc = GetBit(SND.p1 + 2, &H10) <> 0
        Select Case action
            Case "At"

                ' Accents 8, 12 and 15 need the low three bits of the word at p1+1 to be at least
                ' 4. Accents 9 and 13 need at least 3, and 10 and 14 need at least 2.
                If (accent = 8 Or accent = 12 Or accent = 15) AndAlso (SCD(SND.p1 + 1) And &H7) < 4 Then Beep() : Return False
                If (accent = 9 Or accent = 13) AndAlso (SCD(SND.p1 + 1) And &H7) < 3 Then Beep() : Return False
                If (accent = 10 Or accent = 14) AndAlso (SCD(SND.p1 + 1) And &H7) < 2 Then Beep() : Return False

                ' Mask 31 limits the accent code to bits 0-4, values 0 to 31. Higher bits of the
                ' value are dropped.
                PutBits(SND.p1 + 2, 31, accent)
                If acc Xor notetied Then                                    ' if only one of the accent and tie is in place...
                    PutBits(SND.p1 + 3, &H7C000, 0)                         ' accent goes to front of note (note data is at p1+3, not p1+2)
                Else
                    If accent < 2 Then
                        ' Under mask &H7C000, &HFFFFC000 sets all five bits 14-18, the same as
                        ' writing &H7C000.
                        PutBits(SND.p1 + 3, &H7C000, &HFFFFC000)            ' push accent behind note (note data is at p1+3, not p1+2)
                    Else
                        PutBits(SND.p1 + 3, &H7C000, 0)                     ' accent to front of note (note data is at p1+3, not p1+2)
                    End If
                End If
            Case "Delete"
                ' Only the accent code is cleared. The placement bits 14-18 in p1+3 keep their
                ' last value.
                ClearBits(SND.p1 + 2, 31)
            Case Else
                Beep() : Return False
        End Select
        Return True
    End Function

    ' function to put or remove a pause mark in a note or link to another note
    Private Function InsertPause(ByVal action, ByVal pause, ByVal slptr, ByVal st, ByVal f, ByVal pos)
        If slptr = 0 Then Beep() : Return False
        Dim off, ptr As Integer
        off = 64
        ' As a signed Integer this is -80, against the default of 64.
        If pause = 1 Then off = &HFFFFFFB0
        ' pos is scaled by 8 and replaces either default. For example, pos 5 gives 40.
        If f Then off = (pos << 3)

        ' The stave-0 pause and the pause on stave st are both removed first, so "At" replaces
        ' rather than adds. Each scan removes only the one code it finds.
        ptr = ScanSlotForCode(slptr, 0, "GP")
        If ptr > 0 Then             ' if there is one ...
            DeleteCode(slptr, ptr)      ' ... we cannot specify to delete it based on value unless we know if pause is 1 or 2
        End If
        ' delete any there might be in this slot
        ptr = ScanSlotForCode(slptr, st, "GP")
        If ptr > 0 Then             ' if there is one ...
            DeleteCode(slptr, ptr)      ' ... we cannot specify to delete it based on value unless we know if pause is 1 or 2
        End If
        ' Any action other than "At" only deletes, and still returns True.
        If action = "At" Then
            NewTripletCode(slptr, st, "GP", 0, off, pause, 0)
        End If
        Return True
    End Function

    ' function to put or remove a bowing mark in a note or link to another note
    Private Function InsertBowingMark(ByVal action, ByVal mark, ByVal slptr, ByVal st, ByVal f, ByVal pos)
        If slptr = 0 Then Beep() : Return False
        Dim off, ptr As Integer
        off = 64
        If f Then off = (pos << 3)

        ' delete any there might be in this slot
        ptr = ScanSlotForCode(slptr, st, "BM")
        If ptr > 0 Then             ' if there is one ...
            DeleteCode(slptr, ptr)
        End If
        If action = "At" Then
            NewTripletCode(slptr, st, "BM", 0, off, mark, 0)
        End If
        Return True
    End Function

    ' function to put or remove a harmonic in a note or chord
    Private Function InsertHarmonic(ByVal action, ByVal slptr, ByVal st, ByVal altkey, ByVal pos)
        If slptr = 0 Or st = 0 Then Beep() : Return False

        FindNearestNote(slptr, st, altkey, pos)
        If SND.p1 = 0 Then SND.p1 = SND.p2          ' make sure we target the chord stem
        If SND.p1 = 0 Then          ' shouldn't happen
            Beep() : Return False
        End If

        Select Case action
            Case "At"
                SetBits(SND.p1 + 2, &H20)                           ' bit harmonic
            Case "Delete"
                ClearBits(SND.p1 + 2, &H20)                         ' bit harmonic
            Case Else
                Beep() : Return False
        End Select
        Return True
    End Function

    ' function to put or remove a repeat bar sign (3 dots) in a slot
    Private Function InsertRepeatBarSign(ByVal action, ByVal slptr, ByVal st)
        If slptr = 0 Then Beep() : Return False
        Dim ptr As Integer
        ptr = ScanSlotForCode(slptr, st, "RB")
        If ptr > 0 Then             ' if there is one ...
            DeleteCode(slptr, ptr)
        End If
        If action = "At" Then
            NewTripletCode(slptr, st, "RB", 0, 0, 0, 0)
        End If
        TidySlot(slptr, -1, 0)
        Return True
    End Function

    ' function to put or remove a pedal instruction in a slot or link to another slot
    Private Function InsertPedal(ByVal action, ByVal ped, ByVal slptr, ByVal st, ByVal shiftkey, ByVal altkey, ByVal pos)
        If slptr = 0 Then Beep() : Return False
        Dim off, ptr As Integer
        ' Only slptr is checked, so st must be a valid index into stavebot.
        off = -stavebot(st)                 ' assume pedal mark goes below stave
        If shiftkey Then off = (pos << 3)

        ' Maps 0 to 1 and 1 to 3. Other values pass through unchanged, before the &H80 flag is
        ' added.
        Select Case ped
            Case 0
                ped = 1
            Case 1
                ped = 3
            Case 2
                ped = 2
        End Select
        If altkey Then ped = ped Or &H80

        ' delete any there might be in this slot
        ptr = ScanSlotForCode(slptr, st, "PD")
        If ptr > 0 Then             ' if there is one ...
            DeleteCode(slptr, ptr)
        End If

        If action = "At" Then
            NewTripletCode(slptr, st, "PD", 0, off, ped, 0)
        End If

        SetInfoAndLongCodeFlags(slptr)
        Return True
    End Function

    ' function to put or remove loco in slot or link to an earlier slot
    Private Function InsertOctavo(ByVal action, ByVal oct, ByVal slptr, ByVal st, ByVal f, ByVal pos)
        If slptr = 0 Then Beep() : Return False
        Dim off, ptr, lastseg As Integer
        off = stavetop(st)              ' assume loco mark goes above stave
        lastseg = 12                     ' assume loco is 8va alta
        ' lastseg follows the sign of pos even when f overrides the offset below.
        If pos < 0 Then                 ' unless we want 8bb, 15bb, etc.
            off = -stavebot(st)         ' the mark now will go below stave
            lastseg = -12
        End If
        If f Then off = (pos << 3)

        ' delete any there might be in this slot
        ptr = ScanSlotForCode(slptr, st, "OC")
        If ptr > 0 Then             ' if there is one ...
            DeleteCode(slptr, ptr)
        End If
        If action = "At" Then
            ' lastseg goes into the top byte. 12 gives &H0C000000, and -12 gives &HF4000000. oct
            ' must fit in the low 24 bits.
            NewTripletCode(slptr, st, "OC", 0, off, oct Or (lastseg << 24), oct)
        End If

        SetInfoAndLongCodeFlags(slptr)
        Return True
    End Function

    ' function to put or remove a hairpin in a slot or link to another slot
    Private Function InsertHairpin(ByVal action, ByVal hpin, ByVal slptr, ByVal st, ByVal pos)
        If slptr = 0 Or st = 0 Then Beep() : Return False
        Dim ptr1, ptr2, ptr3, ptr4, id As Integer
        Dim rnd As New System.Random()

        ' look for an existing hairpin
        ptr1 = ScanSlotForCode(slptr, st, "HP")
        ' The existing hairpin is removed for every action. If no bar slot is found below, the old
        ' one is already gone when this returns False.
        If ptr1 <> 0 Then
            id = SCD(ptr1 + 1)      ' get ID of this hairpin
            DeleteCode(slptr, ptr1) ' delete it
            ptr4 = slptr
            ' The HQ partner is found by the shared id read from ptr1+1, so both halves must carry
            ' the same id.
            scan_for_id("HQ", id, ptr4, ptr1, ptr3, ptr2)        ' find corresponding hairpins in other slots
            DeleteCode(ptr4, ptr1)  ' delete it
        End If

        If action = "At" Then
            ptr1 = FindSlot(slptr, 3)       ' ptr1 = next or previous slot that contains bar sign
            If ptr1 > 0 Then                ' if there is one ...
                ' Random.Next's bound is exclusive, so ids run from 0 to &HFFFFFE.
                id = rnd.Next(&HFFFFFF)     ' generate random number 0 to &HFFFFFF
                ' Both ends get the same id. The HQ end is placed in the bar slot, and the HP
                ' start in slptr.
                NewHairpin(ptr1, st, "HQ", id, pos, hpin)
                NewHairpin(slptr, st, "HP", id, pos, hpin)
            Else
                Beep() : Return False
            End If
        End If
        SetInfoAndLongCodeFlags(slptr)
        Return True
    End Function

    ' function to put or remove a phrase mark in a slot or link to another slot
    Private Function InsertPhraseMark(ByVal action, ByVal f, ByVal slptr, ByVal st, ByVal pos)
        If slptr = 0 Or st = 0 Then Beep() : Return False
        Dim ptr1, ptr2, ptr3, ptr4, id, off As Integer
        Dim rnd As New System.Random()

        Select Case action
            ' Unlike the hairpin, "At" does not remove an existing phrase mark first.
            Case "At"
                ptr1 = FindSlot(slptr, 3)       ' ptr1 = next slot that contains bar sign
                If ptr1 > 0 Then                ' if there is one ...
                    id = rnd.Next(&HFFFFFF)     ' generate random number 0 to &HFFFFFF
                    If f Then                   ' if phrase mark goes above stave ...
                        off = -32           ' distance above stave
                    Else                        ' otherwise ...
                        off = 32            ' distance below stave
                    End If
                    ' The end mark gets -32 and the start mark 32 in the same argument position.
                    ' off picks above or below.
                    NewPhraseMark(ptr1, st, "PN", id, 0, (pos << 3), -32, off)  ' phrase end mark
                    NewPhraseMark(slptr, st, "PM", id, 0, (pos << 3), 32, off) ' phrase start mark
                Else
                    Beep() : Return False
                End If
            Case "Delete"

                ' look for an existing phrase mark
                ptr1 = ScanSlotForCode(slptr, st, "PM")
                If ptr1 <> 0 Then
                    id = SCD(ptr1 + 1)      ' get ID of this phrase mark
                    DeleteCode(slptr, ptr1) ' delete it
                    ptr4 = slptr
                    scan_for_id("PN", id, ptr4, ptr1, ptr3, ptr2)      ' find corresponding phrase mark end in other slot
                    DeleteCode(ptr4, ptr1)  ' delete it
                End If
        End Select
        SetInfoAndLongCodeFlags(slptr)
        Return True
    End Function

    ' function to put or remove a dashed square bracket in a slot or link to another slot
    Private Function InsertSquareBracket(ByVal action, ByVal sb, ByVal slptr, ByVal st, ByVal pos)
        If slptr = 0 Then Beep() : Return False
        Dim len, Start, ptr As Integer
        If sb = 1 Then
            ' For example, slot width 120 and front space 24 give a length of 80.
            len = Slotwidth(slptr) - Frontspace(slptr) - 16
            ' Same low value &H1C as the other form, plus the top bit set.
            Start = &H8000001C
        Else
            len = 0
            Start = &H1C
        End If
        Dim off As Integer = (pos << 3)
        Select Case action
            Case "At"
                ' "At" never removes an earlier bracket, so several can share a slot. Delete takes
                ' the one nearest pos.
                NewTripletCode(slptr, st, "SB", len, off, Start, 0)
            Case "Delete"

                ' look for an existing square bracket
                ptr = ScanSlotForNearestCode(slptr, st, pos, "SB")
                If ptr > 0 Then             ' if there is one ...
                    DeleteCode(slptr, ptr)
                Else
                    Beep() : Return False
                End If
        End Select
        TidySlot(slptr, -1, 0)
        Return True
    End Function

    ' function to add or remove a tremolo or arpeggiated chord line
    Private Function InsertSpreadChord(ByVal action, ByVal a, ByVal slptr, ByVal st, ByVal downstalk, ByVal checkboxflags, ByVal data)
        If slptr = 0 Then Beep() : Return False

        If a = 2 Then                                   ' add 1 to code for arpeggio
            data = data Or &H10
        End If
        If checkboxflags And &H4 Then data = data Or &H20       ' rolled chord
        ' Any a above 0 sets &H40, so an arpeggio (a = 2) carries both &H10 and &H40.
        If a > 0 Then data = data Or &H40       ' cross notes

        ' This uses slptr, st and downstalk directly, instead of FindNearestNote.
        SND = GetShortNoteData(slptr, st, downstalk, 0, 0)                    ' get data for this note
        If SND.p1 = 0 Then SND.p1 = SND.p2          ' make sure we target the chord stem
        If SND.p1 = 0 Then          ' shouldn't happen
            Beep() : Return False
        End If

        Select Case action
            Case "At"
                ' data must fit in seven bits to stay inside mask &H7F00. For example, data &H51
                ' is written as &H5100.
                PutBits(SND.p1 + 2, &H7F00, data << 8)           ' put the data into the chord stem
            Case "Delete"
                ClearBits(SND.p1 + 2, &H7F00)           ' clearing all bits in the mask, not just the chord line code.
        End Select
        ' Tidies after the edit so the slot reflects the new stem data.
        TidySlot(slptr, -1, 0)
        Return True
    End Function


    ' function to put or remove a dynamic mark or gliss in a slot or link to another slot
    Private Function InsertDirective(ByVal action, ByVal symbol, ByVal slptr, ByVal st, ByVal f, ByVal pos)
        If slptr = 0 Then Beep() : Return False
        Dim off, ptr As Integer
        ' The default offset here is 56, not the 64 used for the other marks.
        off = 56
        If f Then off = (pos << 3)

        ' delete any there might be in this slot
        ptr = ScanSlotForCode(slptr, st, "DR")
        If ptr > 0 Then             ' if there is one ...
            DeleteCode(slptr, ptr)
        End If
        If action = "At" Then
            NewTripletCode(slptr, st, "DR", 0, off, symbol, 0)
        End If
        Return True
    End Function

    ' function to put or remove a global directive in a slot
    Private Function InsertGlobalDirective(ByVal action, ByVal symbol, ByVal slptr, ByVal f, ByVal pos)
        If slptr = 0 Then Beep() : Return False
        Dim off, ptr As Integer
        off = 64
        If f Then off = (pos << 3)

        ' delete any there might be in this slot
        ptr = ScanSlotForCode(slptr, 0, "GD")
        If ptr > 0 Then             ' if there is one ...
            DeleteCode(slptr, ptr)
        End If
        If action = "At" Then
            NewTripletCode(slptr, 0, "GD", 0, off, symbol, 0)
        End If
        SetInfoAndLongCodeFlags(slptr)
        Return True
    End Function

End Class
