' Adds, replaces and deletes clef and key signature codes in the score's slot list, then carries
' the change forward through later slots, and converts between semitone pitch numbers and stave
' positions with accidentals. InsertClef and InsertKeySig follow the same path: they reject a zero
' slot or a barline target for "At", call ScanScoreUpto to fill stave state for cst, choose or
' make a slot, write a "CL" or "KS" doublet code, and hand over to ChangeClef or ChangeKey. Both
' can move the shared cursor cptr and finish with ExtendAndUpdate. CodePitch drives CodePitch2,
' which searches stave positions outward from 32 through CalcPitch and CalcBasicPitch.
Imports System.Math

Partial Public Class ScoreType


  '-----------------------------------------------------------------------

  Public Function InsertClef(ByVal action, ByVal newclef, ByVal slptr, ByVal f) As Object

    Dim clptr, oldclef, prevclef As Integer
    Dim flag As Boolean


    If slptr = 0 Then
      Beep()
      Return 0
    End If

    If IsBarline(slptr) And (action = "At") Then
      Beep()
      Return 0
    End If

    ScanScoreUpto(slptr, cst, 0)

    ' The clef word packs the clef in force in its low byte and the one before it in the next
    ' byte; Delete falls back to the latter.
    oldclef = clef(cst) And &HFF
    prevclef = (clef(cst) >> 8) And &HFF

    ' "Next" checks slots after slptr for the first with room for a clef, then acts as "At" there
    ' and moves cptr to it.
    If action = "Next" Then

      Do Until EndOfScore(slptr)
        slptr = NextSlot(slptr)
        If ScanSlotForSpaceToAddClef(slptr, cst) Then
          action = "At"
          cptr = slptr
          Exit Do
        End If
      Loop
      ' No slot up to the end has room for the clef.
      If action = "Next" Then Beep() : Return 0

    End If


    Select Case action

      Case "At"

        ' An existing clef code only has its low byte rewritten, so the previous clef stored in
        ' byte 1 is kept.
        clptr = ScanSlotForCode(slptr, cst, "CL")

        If clptr Then

          PutByte(clptr + 1, 0, newclef)

        Else

          ' A new code is added only when this scan with an empty code name returns 0; any other
          ' result beeps and stops.
          clptr = ScanSlotForCode(slptr, cst, "")

          If clptr = 0 Then

            ' The doublet value carries the new clef in its low byte and the clef it replaces in
            ' the next byte.
            NewDoubletCode(slptr, cst, "CL", newclef Or (oldclef << 8))

          Else

            Beep()
            Return 0

          End If

        End If

      Case "Before", "After"

        ' Records whether the target is the cursor slot, so cptr can follow the newly inserted
        ' slot.
        flag = slptr = cptr

        ' For "After" the new slot goes in front of the following slot, which places it after the
        ' given one.
        If action = "After" Then slptr = NextSlot(slptr)

        InsertSlot(slptr, 0, -1)

        NewDoubletCode(slptr, cst, "CL", newclef Or (oldclef << 8))

        If flag Then
          cptr = slptr
        End If


      Case "Delete"


        ' on entry, current slot (cptr) is known to contain a clef (ScanSlot...)
        ' so get rid of it and all is well.

        clptr = ScanSlotForCode(slptr, cst, "CL")
        If clptr = 0 Then
          Beep()
          Return False
        Else
          DeleteCode(slptr, clptr)
          newclef = prevclef

        End If

    End Select

    TidySlot(slptr, -1, 0)


    ' oldclef was read before any change, so the offset difference covers the full step; after
    ' Delete the new clef is prevclef.
    ChangeClef(slptr, cst, newclef, oldclef, f)

    ExtendAndUpdate()

    InsertClef = slptr

  End Function

  ''' <summary>
  ''' Walks forward from the slot after slptr until the first slot holding a clef on stave st, or
  ''' the end of the score. When flag is set, the notes met on the way are moved by the difference
  ''' in clef offsets.
  ''' </summary>
  Private Sub ChangeClef(ByVal slptr, ByVal st, ByVal newclef, ByVal oldclef, ByVal flag)
    Dim clef_ptr As Integer
    Dim offsetdiff As Integer

    offsetdiff = ClefOffset(newclef) - ClefOffset(oldclef)

    Do

      slptr = NextSlot(slptr)
      If flag Then
        SND = GetShortNoteData(slptr, st, 0, 0, 0)
        If (SND.p1 <> 0) Then
          ShiftNote(SND.p1, offsetdiff)
        End If
        If (SND.p2 <> 0) Then
          ShiftNote(SND.p2, offsetdiff)
        End If
      End If

      clef_ptr = ScanSlotForCode(slptr, st, "CL")

      If clef_ptr Then

        ' A later clef equal to the new one is now redundant and is removed; otherwise its stored
        ' previous clef becomes the new clef. In both cases the loop ends at that slot.
        If GetByte(clef_ptr + 1, 0) = newclef Then

          DeleteCode(slptr, clef_ptr)

          If (SCD(slptr + 1) And &HFFFF) = 3 Then
            DeleteSlot(slptr)
          End If

          TidySlot(slptr, -1, 0)

        Else
          PutByte(clef_ptr + 1, 1, newclef)
        End If

      End If


    Loop Until (clef_ptr > 0) Or EndOfScore(slptr)

  End Sub

  '-----------------------------------------------------------------
  Private Sub ShiftNote(ByVal cdptr, ByVal d)
    Dim note, p1, p2 As Integer

    ' The low and high nibbles give two counts; the p1 + p2 bytes after this word each get d
    ' added. For example &H21 gives 1 and 2, so the entries at cdptr + 4 to cdptr + 6 change.
    p1 = (SCD(cdptr + 3) And &HF)
    p2 = (SCD(cdptr + 3) >> 4) And &HF

    For note = 1 To p1 + p2

      Increment(cdptr + 3 + note, d)

    Next

  End Sub

  Public Function InsertKeySig(ByVal action, ByVal newkey, ByVal slptr, ByVal f) As Object

    Dim ksptr, oldkey, prevkey As Integer
    Dim flag As Boolean

    If slptr = 0 Then
      Beep()
      Return False
    End If

    If IsBarline(slptr) And (action = "At") Then
      Beep()
      Return False
    End If

    ScanScoreUpto(slptr, cst, 0)

    ' Key words use the same packing as clefs: current key in the low byte, previous key in the
    ' next.
    oldkey = key(0, cst) And &HFF
    prevkey = (key(0, cst) >> 8) And &HFF

    If action = "Next" Then

      Do Until EndOfScore(slptr)
        slptr = NextSlot(slptr)
        If ScanSlotForSpaceToAddKeysig(slptr, cst) Then
          action = "At"
          cptr = slptr
          Exit Do
        End If
      Loop
      ' No slot up to the end has room for the key signature.
      If action = "Next" Then Beep() : Return False

    End If


    Select Case action

      Case "At"

        ksptr = ScanSlotForCode(slptr, cst, "KS")

        If ksptr Then
          PutByte(ksptr + 1, 0, newkey)
        Else
          ksptr = ScanSlotForCode(slptr, cst, "")
          If ksptr = 0 Then
            NewDoubletCode(slptr, cst, "KS", newkey Or (oldkey << 8))
          Else
            Beep()
            Return False
          End If
        End If

      Case "Before", "After"

        flag = slptr = cptr

        If action = "After" Then slptr = NextSlot(slptr)

        InsertSlot(slptr, 0, -1)

        NewDoubletCode(slptr, cst, "KS", newkey Or (oldkey << 8))

        If flag Then
          cptr = slptr
        End If


      Case "Delete"


        ' on entry, current slot (cptr) is known to contain a Key Signature (ScanSlot...)
        ' so get rid of it and all is well.

        ksptr = ScanSlotForCode(slptr, cst, "KS")
        If ksptr = 0 Then
          Beep()
          Return False
        Else
          DeleteCode(slptr, ksptr)
          newkey = prevkey

        End If

    End Select

    action = "At"

    TidySlot(slptr, -1, 0)


    ChangeKey(slptr, cst, newkey, oldkey, f)

    ' The bar holding slptr is reset after the key change has been carried forward.
    ResetBar(slptr)

    ExtendAndUpdate()

    Return True

  End Function

  Public Sub InsertKeysigAtEnd(ByVal ks)
    Dim n, ptr As Integer


    ' The new slot goes in at SCD(12) - 1 and gets one "KS" code for each stave from 1 to SCD(7),
    ' each storing ks as given.
    ptr = SCD(12) - 1
    InsertSlot(ptr, 0, 0)

    For n = 1 To SCD(7)

      NewDoubletCode(ptr, n, "KS", ks)

    Next

    TidySlot(ptr, -1, 0)


  End Sub

  ''' <summary>
  ''' Like ChangeClef, but only "**SL" slots are examined. lastptr ends at the slot of the next key
  ''' signature, or at the last slot reached when there is none, and bounds the TransposeBlock range
  ''' that starts at the slot after slptr.
  ''' </summary>
  Private Sub ChangeKey(ByVal slptr, ByVal st, ByVal newkey, ByVal oldkey, ByVal flag)
    Dim ksptr, lastptr, stptr, k As Integer

    stptr = NextSlot(slptr)


    lastptr = -1


    Do


      slptr = NextSlot(slptr)

      ' Only "**SL" slots are checked, and ksptr stays 0 across the others.
      If SSSS(slptr) = "**SL" Then

        ksptr = ScanSlotForCode(slptr, st, "KS")


        If ksptr Then


          lastptr = slptr
          k = GetByte(ksptr + 1, 0)

          If k = newkey Then

            DeleteCode(slptr, ksptr)

            TidySlot(slptr, -1, 0)

            If (SCD(slptr + 1) And &HFFFF) = 3 Then
              DeleteSlot(slptr)
            End If


          Else
            PutByte(ksptr + 1, 1, newkey)
          End If

        End If

      End If


    Loop Until (ksptr > 0) Or EndOfScore(slptr)

    If lastptr = -1 Then lastptr = slptr

    If flag Then TransposeBlock(stptr, lastptr, st, st, 0, False, oldkey And &HFF)


  End Sub


  '----------------------------------------------------------------------------------
  Public Sub GetGchordKeyType(ByVal data, ByRef key, ByRef type)

    ' Searches the 12 by 12 GuitarChords table key by key and leaves key and type at the first
    ' match; with no match type ends at 12 and key is set to -1.
    key = 0

    Do While key < 12

      type = 0

      Do While type < 12

        If GuitarChords(key, type) = data Then Exit Sub
        type += 1

      Loop

      key += 1

    Loop

    key = -1

  End Sub

  '--------------------------------------------------------

  Public Function CodePitch(st, pitch)
    Dim acc, note, acc_offset As Integer
    Dim flag As Boolean

    CodePitch2(st, pitch, note, acc, flag)

    ' When the shift in force at the position is plus or minus 2 and acc is 1 or 2, acc is raised
    ' by 5, giving 6 or 7.
    acc_offset = AccSh(1, st, note) - 16
    If Abs(acc_offset) = 2 And (acc = 1 Or acc = 2) Then
      acc += 5
    End If

    ' The position sits in the low byte and the accidental from bit 8, matching how CalcPitch
    ' unpacks it.
    Return note + (acc << 8)

  End Function

  Private Sub CodePitch2(st, pitch, ByRef pos, ByRef acc, ByRef flag)
    Dim note, lastp, d, k As Integer

    k = key(1, st) And &HF


    Dim userprefs As Integer
    userprefs = My.Settings.UserPreferences

    ' First pass: plain positions using the shifts in force (f = 1); it tries 32, then 33 and 31,
    ' and so on, so the match nearest 32 wins.
    For note = 0 To 31

      If pitch = CalcPitch(1, st, 32 + note) Then pos = 32 + note : acc = 0 : Exit Sub
      If pitch = CalcPitch(1, st, 32 - note) Then pos = 32 - note : acc = 0 : Exit Sub

    Next

    ' Second pass, with f = -1, uses fixed accidental shifts; d alternates sign and grows,
    ' visiting 32, 33, 31, 34, 30 and onward to 63, and stops before testing position 1.
    note = 32 : d = 1
    Do

      If pitch = CalcPitch(-1, st, note) Then

        ' exact match - no adjustment

        pos = note : acc = 3
        ' For pitch classes 0, 4, 5 and 11 a preference bit can move the match one position with
        ' acc 1 or 2; for example pitch 60 gives class 0, and with bit &H10000 clear it becomes
        ' one position lower with acc 1.
        Select Case pitch Mod 12
          Case 0
            If (userprefs And &H10000) = 0 Then pos = pos - 1 : acc = 1
          Case 4
            If (userprefs And &H80000) Then pos = pos + 1 : acc = 2
          Case 5
            If (userprefs And &H100000) = 0 Then pos = pos - 1 : acc = 1
          Case 11
            If (userprefs And &H1000000) Then pos = pos + 1 : acc = 2
        End Select
        Exit Sub

      End If

      note += d
      d = -d - Sign(d)
    Loop Until note = 1

    note = 32 : d = 1
    Do

      ' Third pass accepts a pitch one semitone above a position; for classes 1, 3, 6, 8 and 10 a
      ' preference bit picks that position with acc 1 or the next one up with acc 2, and other
      ' classes keep searching.
      lastp = CalcPitch(-1, st, note)

      If pitch = lastp + 1 Then

        ' an exact fit - just the right sharp or flat

        Select Case pitch Mod 12
          Case 1
            If (userprefs And &H20000) = 0 Then pos = note : acc = 1 Else pos = note + 1 : acc = 2
            Exit Sub
          Case 3
            If (userprefs And &H40000) = 0 Then pos = note : acc = 1 Else pos = note + 1 : acc = 2
            Exit Sub
          Case 6
            If (userprefs And &H200000) = 0 Then pos = note : acc = 1 Else pos = note + 1 : acc = 2
            Exit Sub
          Case 8
            If (userprefs And &H400000) = 0 Then pos = note : acc = 1 Else pos = note + 1 : acc = 2
            Exit Sub
          Case 10
            If (userprefs And &H800000) = 0 Then pos = note : acc = 1 Else pos = note + 1 : acc = 2
            Exit Sub
        End Select

      End If

      note += d
      d = -d - Sign(d)
    Loop Until note = 1

    ' No pass matched, so position 32 with no accidental is returned and flag marks the miss.
    pos = 32 : acc = 0
    flag = True

  End Sub

  Private Function CalcPitch(ByVal f, ByVal notestave, ByVal note)
    Dim pos, acc, clefx, acc_offset As Integer


    pos = note And &H3F
    acc = (note >> 8) And &H7
    clefx = clef(notestave) And &HFF


    ' A note with no stored accidental, when f is not -1, takes the shift in force at its
    ' position, which AccSh stores offset by 16; otherwise the fixed AccShift value for acc is
    ' used.
    If f > -1 And acc = 0 Then
      acc_offset = AccSh(f, notestave, pos) - 16
    Else
      acc_offset = AccShift(acc)
    End If

    Return CalcBasicPitch(pos, clefx) + acc_offset

  End Function

  Private Function CalcBasicPitch(ByVal pos, ByVal clef)
    Dim note, octave, semitone As Integer

    note = pos - ClefOffset(clef) + 35
    octave = note \ 7
    note = note Mod 7
    ' Steps 0 to 6 map to semitones 0, 2, 4, 5, 7, 9, 11 by doubling and taking one off from step
    ' 3 up. For example, note 45 gives octave 6 and step 3, so semitone is 6 - 1 = 5 and the
    ' result is 77.
    semitone = note << 1

    If semitone > 4 Then
      semitone -= 1
    End If

    semitone = semitone + 12 * octave

    Return semitone

  End Function

End Class
