Partial Public Class ScoreType

  Public Function NoteDuration(ByVal nv)
    Dim wl As Integer, dur As Double
    If nv = -1 Then Return 0
    wl = 6 << (nv And 7)
    ' Each dot adds half the previous increment: nv=2 gives wl=24, so 24 undotted, 36 with one dot
    ' and 42 with two.
    dur = wl * 2 - (wl >> ((nv >> 3) And 3))
    If (nv And 32) = 32 And ((nv >> 8) And 15) > 0 Then _
        dur = dur * ((nv >> 12) And 15) / ((nv >> 8) And 15)
    Return CInt(dur)
  End Function

  Private Function NewCluster(ByVal slptr, ByVal st, ByVal beat, ByVal cluster)
    Dim codelength As Integer, ncode(), padcount As Integer
    Dim notecount As Integer, newptr As Integer, i As Integer
    Dim highest As Integer, lowest As Integer, j As Integer
    'highest note and naturality come from cluster, but new value is from this cluster
    notecount = cluster(2) And 15 'number of notes
    padcount = (cluster(2) >> 4) And 15 'number of padding notes
    codelength = padcount + notecount + 4      'total length
    ReDim ncode(codelength - 1)
    ncode(0) = CodeByte("NC", st, codelength)
    ncode(2) = cluster(1) And 1048575
    ncode(3) = cluster(2)
    'work out note value, and copy note values
    If cluster(0) < 1 Then
      ' Clearing the sign bit stores a non-positive value directly as the note code.
      ncode(1) = cluster(0) And &H7FFFFFFF 'longest note tied before cluster; just put rest value in (this should be in the first slot of a bar)
      cluster(0) = 0 'so the pointer can be used again
    Else
      If notecount > 0 Then
        ncode(1) = GetBestNoteValue(cluster(0), beat, st)
        If ncode(1) = -1 Then
          MsgBox("Unable to code note length")
          cluster(0) = 0
          ' Returning 0 means no cluster was inserted, and zeroing cluster(0) stops the remainder
          ' from being retried.
          Return 0
        End If
        ' The array is shared even though it is passed ByVal, so the caller sees cluster(0)
        ' change. A positive remainder marks this note as tied.
        cluster(0) = cluster(0) - NoteDuration(ncode(1))  'put remainder into first note
      Else
        ncode(1) = 0
        cluster(0) = 0 'get rid of the tied note
      End If

      ' if the longest note (first note) is tied, set the tied flag in the first byte
      If cluster(0) > 0 Then ncode(2) = ncode(2) Or (1 << 17)
    End If
    'get lowest note, and find absolute range, and set padding notes
    highest = -100: lowest = 100
    For i = 1 To notecount + padcount
      ncode(3 + i) = cluster(i + 2) And 16777215
      If i <= notecount Then
        j = cluster(i + 2) And 255
        ' Padding notes are copied but not counted here.
        If j > highest Then highest = j
        If j < lowest Then lowest = j
      End If
    Next i
    If cluster(1) < 0 Then
      ncode(2) = ncode(2) And (Not (1 << 16))
      ' In VB, True And 1 is 1, so bit 16 is set only when the highest plus lowest note byte
      ' exceeds 64. With no notes, -100 and 100 sum to 0 and the bit stays clear.
      ncode(2) = ncode(2) Or ((((highest + lowest) > 64) And 1) << 16) ' bit value depends on position of highest pad note
    End If
    newptr = slptr + 3
    MoveData(newptr, codelength)
    Increment(slptr + 1, codelength)
    PutIntegers(newptr, codelength, ncode)
    Return newptr
  End Function

  Private Sub NewRest(ByVal slptr, ByVal st, ByVal beat, ByRef rest, ByVal pos, ByVal annacrucis, ByVal dontprint)
    Dim r As Integer, rs(2) As Integer
    r = slptr + 3
    MoveData(r, 3)
    Increment(slptr + 1, 3)
    rs(0) = CodeByte("RS", st, 3)
    rs(1) = rest : rs(2) = pos Or (annacrucis And 64) Or (dontprint And 128)
    If rest < 1 Then
      rs(1) = rest And &H7FFFFFFF : rest = 0
    Else
      If annacrucis Then rs(1) = GetAnnacrucisValue(rest) Else rs(1) = GetBestNoteValue(rest, beat, st)
      ' rest is ByRef, so the caller gets back what remains after this rest.
      rest = rest - NoteDuration(rs(1))
    End If
    PutIntegers(r, 3, rs)
  End Sub

  Private Sub NewOtherBar(ByVal slptr, ByVal ob)
    Dim b(4) As Integer
    MoveData(slptr + 3, 2)
    Increment(slptr + 1, 2)
    b(0) = GetInt(slptr)
    ' Bit 20 is set only when ob = 3. The header is read after Increment, so it already includes
    ' the added length.
    b(1) = (GetInt(slptr + 1) And -1048577) Or ((ob = 3) And 1048576)   'colflag bit
    b(2) = GetInt(slptr + 2)
    b(3) = CodeByte("OB", 0, 2) : b(4) = ob
    PutIntegers(slptr, 5, b)
  End Sub

  Private Sub NewDoubletCode(ByVal slptr, ByVal st, ByVal code, ByVal data)
    Dim p As Integer, dos(1) As Integer
    p = slptr + 3
    MoveData(p, 2)
    Increment(slptr + 1, 2)
    dos(0) = CodeByte(code, st, 2)
    dos(1) = data
    PutIntegers(p, 2, dos)
  End Sub

  Private Sub NewTripletCode(ByVal slptr, ByVal st, ByVal code, ByVal x, ByVal y, ByVal data, ByVal atend)
    Dim p As Integer, dos(3) As Integer
    p = slptr + 3
    ' With atend set, the entry goes just before the slot terminator instead of first in the slot.
    If atend <> 0 Then Do While SS(p) <> "**" : p = NextCode(p) : Loop
    MoveData(p, 3)
    Increment(slptr + 1, 3)
    dos(0) = CodeByte(code, st, 3)
    dos(1) = (x << 16) Or (y And 65535)
    dos(2) = data
    PutIntegers(p, 3, dos)
  End Sub

  Private Sub DeleteNote(ByVal slptr, ByVal st, ByVal p, ByVal q)
    Dim l As Integer
    l = SCD(p + 3) And 15  'length of code entry
    MoveData(q, -1)
    Increment(slptr + 1, -1)
    ' Byte 3 of the header word is the entry length, the same byte PROCdelete_entry reads.
    PutByte(p, 3, GetByte(p, 3) - 1)  'decrease number of notes in code
    Increment(p + 3, -1) 'adjust code length
    ' The low nibble of the fourth word holds the note count.
    If (GetByte(p + 3, 0) And 15) = 0 Then  'last note has been deleted - kill cluster
      'set tied flag if necessary
      set_tiedflag(slptr, st, (SCD(p + 2) And &H10000) <> 0, 0)
      DeleteCode(slptr, p)
    End If
  End Sub

  Private Sub set_tiedflag(ByVal slptr, ByVal st, ByVal d, ByVal f)
    ' The search starts at the slot after slptr, and nothing changes if no note is found before
    ' the end.
    Do : slptr = NextSlot(slptr) : SND = GetShortNoteData(slptr, st, d, 0, 0) : Loop Until (SND.p1 > 0) Or EndOfScore(slptr)
    If SND.p1 > 0 Then
      If f Then
        SetBits(SND.p1 + 2, &H100000)   'set tied flag
      Else
        ClearBits(SND.p1 + 2, &H100000) 'clear tiedflag
      End If
    End If

  End Sub
  Public Sub clear_alreadybeamed_flags()
    Dim slptr As Integer, p As Integer
    slptr = 4
    Do While Not EndOfScore(slptr)
      If SSSS(slptr) = "**SL" Then
        p = slptr + 3
        Do While SS(p) <> "**"
          If SS(p) = "NC" Then ClearBitsX(p + 2, &HE00000)
          p = NextCode(p)
        Loop
      End If
      slptr = NextSlot(slptr)
    Loop
  End Sub
  Private Function FNdelete_pos(ByVal slptr, ByVal st, ByVal pos)
    'delete rest, fing, anac, metnum, clef and rep from this st in the slot
    ' also ensure that STOP symbol not copied back
    ' careful; this may leave a slot empty
    Dim cdptr As Integer, a As String, p As Integer
    Dim repid As Integer, width As Integer, nslots As Integer
    If EndOfScore(slptr) Then Return 0
    cdptr = slptr + 3
    Do While SS(cdptr) <> "**"
      If GetByte(cdptr, 2) = st Then
        a = SS(cdptr)

        Select Case a
          Case "GD", "TX", "DN", "DR", "PD", "OC", "BM", "GP", "SB", "GC"
            p = GetNibble(cdptr + 1, 0)
            ' Return at once, since cdptr now points at whatever moved into the deleted entry's
            ' place.
            If p = pos << 3 Then PROCdelete_entry(slptr, cdptr) : Return True

          Case "PM", "HP"
            p = GetNibble(cdptr + 2, 0)
            If p = pos << 3 Then
              ' The id must be read before deleting, because the deletion shifts later words down.
              repid = SCD(cdptr + 1)
              PROCdelete_entry(slptr, cdptr)
              'delete associated repeat and strings
              PROCscan_for_id(CodeNumber(a) + 256, repid, slptr, cdptr, nslots, width)
              PROCdelete_entry(slptr, cdptr)
              Return True
            End If

        End Select
      End If
      cdptr = NextCode(cdptr)
    Loop
    Return 0
    'Return false if none found
  End Function

  Private Function FNdelete_clky(ByVal slptr, ByVal st)
    Dim p As Integer, a As String
    If EndOfScore(slptr) Then Return 0
    p = slptr + 3
    Do While SS(p) <> "**"
      If GetByte(p, 2) = st Then
        ' we've found a code for this staff
        a = SS(p)
        Select Case a
          Case "CL", "KS", "VO", "VC"
            PROCdelete_entry(slptr, p)
            Return True
        End Select
      End If
      p = NextCode(p)
    Loop
    'return false if none found
    Return 0
  End Function

  Private Sub PROCdelete_entry(ByVal slptr, ByVal cdptr)
    Dim l As Integer
    ' PROCscan_for_id leaves slptr at 0 when nothing matches, which makes the second delete do
    ' nothing.
    If slptr = 0 Or cdptr = 0 Then Exit Sub
    l = GetByte(cdptr, 3)
    ' A negative count closes the gap, and the slot length shrinks by the same amount.
    MoveData(cdptr, -l)
    Increment(slptr + 1, -l)
  End Sub

  Private Sub PROCscan_for_id(ByVal q, ByVal id, ByRef slptr, ByRef cdptr, ByRef n, ByRef x)
    n = 0 : x = 0
    Do
      cdptr = slptr + 3
      If Not EndOfScore(slptr) Then
        n = n + 1 : x = x + Slotwidth(slptr)
        Do While SS(cdptr) <> "**"
          If (GetNibble(cdptr, 0) = q) And (SCD(cdptr + 1) = id) Then Exit Sub
          cdptr = NextCode(cdptr)
        Loop
      End If
      slptr = NextSlot(slptr)
    Loop Until EndOfScore(slptr)
    slptr = 0 'not found
  End Sub
End Class
