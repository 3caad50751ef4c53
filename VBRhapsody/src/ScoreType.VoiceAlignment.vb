Partial Public Class ScoreType

    ' MoveNotecluster - Moves a note cluster to the slot where its voice ends (used by UpdateQueues)
    Private Function MoveNotecluster(ByVal st, ByVal slptr, ByVal cdptr, ByVal earlier, ByVal later, ByVal align) As Integer
        ' The stalk side is the voice: GetFullNoteData gives stalk up as p1 (queue column 0)
        ' and stalk down as p2 (queue column 1). queue(0, 0) is the position of slot slptr.
        ' Returns the slot the cluster went to, or 0 if it was not moved.
        Dim d, alt, beat As Integer
        If align = False Or cdptr = 0 Or earlier = later Then Return 0
        If SS(cdptr) <> "NC" Then Return 0
        d = (SCD(cdptr + 2) >> 16) And 1
        alt = (SCD(cdptr + 3) >> 19) And 1
        beat = queue(st, d) + queue(st, 2)
        If earlier And beat >= queue(0, 0) Then Return 0
        If later And beat <= queue(0, 0) Then Return 0
        Return MoveCodeToBeat(slptr, cdptr, st, beat, earlier, d, alt)
    End Function

    ' MoveRest - Moves a lone rest to the slot where the voice that is behind ends
    Private Function MoveRest(ByVal st, ByVal slptr, ByVal cdptr, ByVal earlier) As Boolean
        ' A lone rest fills whichever voice is behind (see UpdateQueues), so it starts where
        ' that voice ends.
        Dim beat As Integer
        If cdptr = 0 Then Return False
        If SS(cdptr) <> "RS" Then Return False
        beat = Least(queue(st, 0), queue(st, 1)) + queue(st, 2)
        If earlier And beat >= queue(0, 0) Then Return False
        If Not earlier And beat <= queue(0, 0) Then Return False
        Return MoveCodeToBeat(slptr, cdptr, st, beat, earlier, -1, 0) > 0
    End Function

    ' MoveCodeToBeat - Moves the code at cdptr from slot slptr to a slot at beat in the same bar
    Private Function MoveCodeToBeat(ByVal slptr, ByVal cdptr, ByVal st, ByVal beat, ByVal earlier, ByVal d, ByVal alt) As Integer
        ' d = stalk side of a note (0/1) or -1 for a rest. MoveData does not adjust these local
        ' pointers, so the moves before them are allowed for here.
        Dim dest, n As Integer
        Dim hold As MainModule.SlotNoteData
        dest = FindSlotForBeat(slptr, beat, earlier, st, d, alt)
        If dest = 0 Then Return 0
        n = GetByte(cdptr, 3)
        MoveCode(slptr, cdptr, dest)
        ' MoveCode inserts at dest and then deletes at cdptr: whichever comes later shifts by n
        If dest < slptr Then slptr += n Else dest -= n
        ' TidySlot overwrites SND, which UpdateQueues still reads after the first of two moves
        hold = SND
        TidySlot(dest, -1, 0)
        If SlotIsEmpty(slptr) Then
            DeleteSlot(slptr)
            If slptr < dest Then dest -= 3
        Else
            TidySlot(slptr, -1, 0)
        End If
        SND = hold
        Return dest
    End Function

    ' FindSlotForBeat - Returns a slot of the bar holding slptr at the given beat with space for the code
    Private Function FindSlotForBeat(ByVal slptr, ByVal beat, ByVal earlier, ByVal st, ByVal d, ByVal alt)
        ' earlier: look from the start of the bar up to slptr (these slots already hold the
        ' positions of this pass); else look from slptr to the closing barline, where a new slot
        ' is inserted in front of the first slot beyond the beat if none at the beat has space.
        ' Returns 0 if the beat is outside the bar or no slot is found.
        Dim q, b As Integer
        If beat < 0 Or beat >= microbeats Then Return 0
        If earlier Then q = NextSlot(StartOfBar(slptr)) Else q = NextSlot(slptr)
        Do Until IsBarline(q) Or (earlier And q >= slptr)
            b = GetNibble(q + 2, 1)
            If b > beat Then Exit Do
            If b = beat Then
                If d < 0 Then
                    If ScanSlotForSpaceToAddNote(q, st, 2, 0) And ScanSlotForCode(q, st, "RS") = 0 Then Return q
                ElseIf ScanSlotForSpaceToAddNote(q, st, d, alt) Then
                    Return q
                End If
            End If
            q = NextSlot(q)
        Loop
        ' Each voice end before slptr has had its own slot in this pass. A new slot behind a slot
        ' with notes would take the next position, not this beat.
        If earlier Then Return 0
        InsertSlot(q, 0, beat)
        Return q
    End Function

    ' IsSelected - Returns whether stave st is in a stave selection (bit st; -1 = all staves)
    Private Function IsSelected(ByVal st, ByVal selection) As Boolean
        ' The selection is 64 bits wide, so the shift is done on a Long
        Return ((CLng(selection) >> CInt(st)) And 1L) <> 0
    End Function

    ' ScanSlotForObject - What a slot holds for the staves in selection, for building systems
    Private Function ScanSlotForObject(ByVal slptr, ByVal selection) As Integer
        ' 0 = nothing for these staves, 1 = bar sign only (barline or OB code),
        ' 2 = a code on a selected stave (TS counts for every selection, as in
        ' CalculateSlotWidth), 3 = both.
        Dim p, result As Integer
        result = 0
        If Not IsSlotBlock(slptr) Then Return 0
        If IsBarline(slptr) Then result = 1
        p = slptr + 3
        Do Until EndOfCodes(p)
            Select Case SS(p)
                Case "OB"
                    result = result Or 1
                Case "TS"
                    result = result Or 2
                Case Else
                    If IsSelected(Stave(p), selection) Then result = result Or 2
            End Select
            p = NextCode(p)
        Loop
        Return result
    End Function

    ' GetRestPos - Position of a rest on stave st (from the middle line) clear of the notes in the slot
    Private Function GetRestPos(ByVal slptr, ByVal st) As Integer
        ' The rest belongs to the other voice: below notes with stalks up, above notes with
        ' stalks down, on a line 6 steps clear of them. In the middle when the stave has no
        ' notes in the slot, or notes with both stalks.
        Dim up, down As MainModule.SlotNoteData
        up = GetShortNoteData(slptr, st, 0, 0, 0)
        down = GetShortNoteData(slptr, st, &H10000, 0, 0)
        If up.p1 > 0 And down.p1 = 0 Then Return limit(Least(0, (up.bpos - 6) And -2), -32, 30)
        If down.p1 > 0 And up.p1 = 0 Then Return limit(Most(0, (down.tpos + 7) And -2), -32, 30)
        Return 0
    End Function

End Class
