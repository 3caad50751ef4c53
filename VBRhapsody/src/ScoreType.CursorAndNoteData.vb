Imports System.Math

Partial Public Class ScoreType

    ' Each code word: bytes 0-1 = code name, byte 2 = stave, byte 3 = length of the code

    Public Sub MoveCursor(ByVal s)
        ' Move the cursor in Rhapsody
        ' cptr MUST BE a slot pointer; cst MUST BE current stave

        Dim y As Integer
        y = cptr
        ' Zero means no slot is chosen yet; 4 is the same starting point LeftCtrl uses.
        If y = 0 Then y = 4
        ' This code might run during load, before any score is initialised
        Select Case s
            Case "Left"
                y = PreviousSlot(y)
                ' ResetBar gets the old cptr, so it must run before cptr is reassigned.
                If IsBarline(y) Then ResetBar(cptr)
                If y > 0 Then
                    cptr = y
                Else
                    Beep()
                End If

            Case "LeftShift"
                ResetBar(cptr)
                Do
                    y = PreviousSlot(y)
                Loop Until IsBarline(y) Or y = 0
                If y > 0 Then
                    cptr = y
                Else
                    ' PreviousSlot returned 0 at the start of the score, so the cursor goes to the
                    ' first slot.
                    cptr = NextSlot(4)
                End If

            Case "LeftCtrl"
                cptr = NextSlot(4)

            Case "Right"
                y = NextSlot(y)
                If IsBarline(y) Then ResetBar(cptr)
                ' Moves only onto a real slot code; anything else leaves cptr unchanged.
                If SSSS(y) = "**SL" Then
                    cptr = y
                Else
                    Beep() ' Can't move cptr right any further
                End If

            Case "NextNoteSlot"
                Do
                    y = NextSlot(y)
                Loop Until Not IsBarline(y) Or EndOfScore(y)
                ResetBar(cptr)
                If SSSS(y) = "**SL" Then
                    cptr = y
                Else
                    Beep() ' Can't move cptr right any further
                End If

            Case "LastSlot"
                Do
                    y = NextSlot(y)
                Loop Until EndOfScore(y)
                y = PreviousSlot(y)
                ' Skips the closing bar so the cursor lands on the last editable slot.
                If IsEndBar(y) Then y = PreviousSlot(y)
                cptr = y

            Case "RightShift"
                Do
                    y = NextSlot(y)
                Loop Until IsBarline(y)
                ResetBar(cptr)
                If SSSS(y) = "**SL" Then
                    cptr = y
                Else
                    Beep() ' Can't move cptr right any further
                End If

            Case "RightCtrl"
                cptr = PreviousSlot(SCD(12) - 1)

            Case "Up"
                cpos += 1

            Case "UpShift"
                If cst > 1 Then cst -= 1

            Case "UpCtrl"
                cst = 1

            Case "Down"
                cpos -= 1

            Case "DownShift"
                ' cst is kept between 1 and SCD(7).
                If cst < SCD(7) Then cst += 1

            Case "DownCtrl"
                cst = SCD(7)
        End Select

        ' cpos is held to -32..32 after every key, including unknown ones.
        If cpos < -32 Then cpos = -32
        If cpos > 32 Then cpos = 32

        ' Runs even when the move was refused, redrawing at the unchanged place.
        RepositionCursor(cptr, cst, cpos)
    End Sub

    Private Function CodeByte(ByVal code, ByVal st, ByVal len) As Integer
        ' Stave and length must each fit in one byte or they spill into the next field: stave 2
        ' and length 4 add &H20000 and &H4000000.
        Return CodeNumber(code) + (st << 16) + (len << 24)
    End Function

    Private Function GetPos(ByVal nptr)
        ' Get the position of the note starting at nptr
        Return (SCD(nptr) And &H3F) - 32
    End Function

    Private Function GetNextBeat(ByVal ptr, ByVal beat)
        ' Get the beat of the next note by adding the value of the following rest
        ptr = NextSlot(ptr) ' Just in case the user asks to insert a code before a barline!
        Return beat + GetNibble(ptr + 2, 1)
    End Function

    Private Function GetNextBeat2(ByVal ptr)
        ' Get the beat of the next zero-length rest or bar, inserting a new bar if need be,
        '  or returning 99999 if a bar is already there
        ptr = NextSlot(ptr) ' Just in case the user asks to insert a code before a barline!
        If EndOfScore(ptr) Then
            InsertBar("Before", 1, ptr)
            ' An inserted bar and an existing bar both return 99999, so callers treat them alike.
            Return 99999
        ElseIf IsBarline(ptr) Then
            Return 99999
        Else
            Return GetNibble(ptr + 2, 1)
        End If
    End Function

    Private Function GetThisBeat(ByVal ptr)
        ' Get the beat of the rest pointed to by ptr
        ' Return barbeat instead if ptr points to a barline
        If IsBarline(ptr) Then
            ' On a barline the beat is barbeat with no offset added.
            Return barbeat
        Else
            Return barbeat + GetNibble(ptr + 2, 1)
        End If
    End Function

    Private Function GetNoteLength(ByVal slptr, ByVal st, ByVal stalk)
        ' Go through a note from slptr for stave st (1-4)
        ' adding up the lengths for just this note, returning that value
        ' Uses from stalk only "&H10000" (1 = ties down; 0 = ties up)
        '   and the tree information in "&HC0000000", which tells this routine
        '   which branch of a note to follow
        Dim dbeats As Integer = 0
        Dim downties As Boolean = False

        Do Until EndOfScore(slptr)
            ' Get note data for this slot
            SND = GetShortNoteData(slptr, st, stalk And 65536, False, 0)
            Select Case True
                ' Tree bits apply only to the first slot and are cleared below, so tied slots that
                ' follow use the plain cases.
                Case (stalk And &HC0000000) <> 0
                    ' Follow the branch given by the tree information
                    Select Case True
                        Case SND.p1 > 0
                            dbeats += NoteDuration(SCD(SND.p1 + 1))
                            downties = (SCD(SND.p1 + 2) And &H20000) > 0
                        Case SND.p2 > 0
                            dbeats += NoteDuration(SCD(SND.p2 + 1))
                            downties = (SCD(SND.p2 + 2) And &H20000) > 0
                            ' Later slots of this note are looked up on the opposite stalk side.
                            stalk = stalk Xor &H10000 ' Branch No.2 is upside down!
                        Case SND.p3 > 0
                            ' It's a necked RS, the longest note here, so return
                            '  just its length
                            Return NoteDuration(SCD(SND.p3 + 1))
                        Case Else
                            Return dbeats
                    End Select
                    stalk = stalk And &H3FFFFFFF ' Remove tree information

                Case SND.p1 > 0
                    dbeats += NoteDuration(SCD(SND.p1 + 1))
                    downties = (SCD(SND.p1 + 2) And &H20000) > 0

                ' A rest ends the count at once, discarding lengths already added.
                Case SND.p3 > 0
                    Return NoteDuration(SCD(SND.p3 + 1))

                Case SND.p2 > 0
                    Return dbeats
            End Select
            ' Continues to the next slot only while the last note counted carries the tie bit
            ' &H20000.
            If Not downties Then Return dbeats
            slptr = NextSlot(slptr)
        Loop
        Return dbeats
    End Function

    Public Function GetFullNoteData(ByVal slptr, ByVal st, ByVal downstalk, ByVal alt, ByVal pos)
        ' Return the full data for the notes in the slot slptr on stave st
        ' downstalk: bit &H10000 selects the stalk side
        ' indices = code pointers; if zero, then no note with matching criteria
        Dim dis As Integer = 99 ' Whatever positive number you like here
        Dim cdptr, nupties As Integer
        Dim tieptr, t, nties, ypos As Integer
        Dim fndat As New SlotNoteData

        With fndat
            .p1 = 0 : .p2 = 0 : .p3 = 0 : .p4 = 0 : .p5 = 0
            .q1 = 0 : .q2 = 0 : .q3 = 0 : .q4 = 0 : .q5 = 0
            .tpos = -32 : .bpos = 32
        End With

        cdptr = slptr + 3
        If SSSS(slptr) <> "**SL" Then Return fndat
        ' Assume slptr points to a SL code in the first slot
        Do Until SS(cdptr) = "**"
            Select Case SS(cdptr)
                Case "NC"
                    If Stave(cdptr) = st Then
                        If ((SCD(cdptr + 3) Xor alt) And &H80000) = 0 Then ' Ignore dots
                            ' Low nibble counts ties and the next nibble counts up-ties, whose
                            ' words follow: &H23 means ties at cdptr+4 to +6 and up-ties at +7 and
                            ' +8.
                            nties = SCD(cdptr + 3) And &HF ' number of ties
                            nupties = SCD(cdptr + 3) >> 4 And &HF

                            If (SCD(cdptr + 2) And 65536) = (downstalk And 65536) Then
                                ' Downties
                                If fndat.p1 = 0 Then
                                    fndat.p1 = cdptr

                                    If nties > 0 Then
                                        For t = 1 To nties
                                            tieptr = cdptr + 3 + t
                                            ypos = GetPos(tieptr) ' downward positions
                                            If ypos = pos Then fndat.q1 = tieptr
                                            If Abs(ypos - pos) < dis Then
                                                dis = Abs(ypos - pos)
                                                fndat.q4 = tieptr
                                                fndat.p4 = cdptr
                                            End If
                                            If ypos >= pos And fndat.q3 = 0 Then fndat.q3 = tieptr
                                        Next
                                    End If

                                    If fndat.q3 = 0 Then
                                        ' With no tie at or above pos, q3 points just past the
                                        ' last tie: three ties give cdptr+7.
                                        fndat.q3 = cdptr + 4 + nties
                                    End If
                                End If

                            ElseIf fndat.p2 = 0 Then
                                ' Down stalk, but up-ties
                                fndat.p2 = cdptr
                                fndat.q2 = 0

                                If nties > 0 Then
                                    For t = 1 To nties
                                        tieptr = cdptr + 3 + t
                                        ypos = GetPos(tieptr) ' downward positions
                                        If ypos = pos Then fndat.q2 = tieptr
                                        If Abs(ypos - pos) < dis Then
                                            dis = Abs(ypos - pos)
                                            fndat.q4 = tieptr
                                            fndat.p4 = cdptr
                                        End If
                                    Next
                                End If
                            End If

                            ' Upties
                            If nupties > 0 Then
                                For t = nties + 1 To nties + nupties
                                    tieptr = cdptr + 3 + t
                                    ypos = GetPos(tieptr) ' downward positions
                                    If ypos = pos Then fndat.q5 = tieptr
                                Next
                            End If

                            ' Do the lines at the end
                            If SCD(cdptr + 2) And 65536 Then
                                ' DownTies
                                fndat.tpos = GetPos(cdptr + 3 + nties)
                                fndat.apos = GetPos(cdptr + 4)
                            Else
                                ' UpTies
                                fndat.bpos = GetPos(cdptr + 4)
                                fndat.apos = GetPos(cdptr + 3 + nties)
                            End If
                        End If
                    End If
            End Select
            ' Byte 3 is the code's length; a zero there is thrown as corrupt data rather than
            ' stepped over.
            If SCD(cdptr) >> 24 = 0 Then Throw New Exception("Corrupt code")
            cdptr = NextCode(cdptr)
        Loop

        ' Now let's add to that a nearby rest into p3/5
        cdptr = slptr + 3
        Do Until SS(cdptr) = "**"
            If SS(cdptr) = "RS" And Stave(cdptr) = st Then
                fndat.p3 = cdptr
                ypos = GetPos(cdptr + 2) ' downward positions
                ' Compared against the nearest tie distance from the first pass, which is not
                ' updated here; p3 ends as the last rest on this stave.
                If Abs(ypos - pos) < dis Then fndat.p5 = fndat.p3
            End If
            cdptr = NextCode(cdptr)
        Loop

        Return fndat
    End Function

    Public Function GetShortNoteData(ByVal slptr, ByVal st, ByVal downstalk, ByVal alt, ByVal pos)
        ' As GetFullNoteData but filling up only the following elements
        '  this makes the call shorter and faster for drawing and deleting functions:
        ' Start codes:
        '    .p1 = note on the stalk side given in downstalk
        '    .p2 = note on the other stalk side
        '    .p3 = rest
        ' Details:
        '    .cloffset = code left offset value
        '    .tpos = position of upper line
        '    .bpos = position of lower line
        '    .stalklen = stalk length for this neck or branch
        ' Code word pointers:
        '    .q1 = code word in .p1 if pos matches this code
        '    .q2 = code word in .p2 if pos matches this code
        Dim cdptr, tieptr, nties, t, ypos As Integer
        Dim fndat As New SlotNoteData

        With fndat
            .p1 = 0 : .p2 = 0 : .p3 = 0 : .p4 = 0 : .p5 = 0
            .q1 = 0 : .q2 = 0
            .tpos = -32 : .bpos = 32
        End With

        ' Assume slptr points to a SL code in the first slot
        If SSSS(slptr) <> "**SL" Then Return fndat
        cdptr = slptr + 3
        Do Until SS(cdptr) = "**"
            If SS(cdptr) = "RS" And Stave(cdptr) = st Then
                fndat.p3 = cdptr
                fndat.stalklen = 3 << 4 ' It's a short RS
            End If
            ' Tested separately from the RS check, so an NC after a rest overwrites the rest's
            ' stalklen; slot order matters.
            If SS(cdptr) = "NC" And Stave(cdptr) = st Then
                If ((SCD(cdptr + 3) Xor alt) And &H80000) = 0 Then ' Ignore dots
                    nties = SCD(cdptr + 3) And &HF ' number of ties
                    If (SCD(cdptr + 2) And 65536) = (downstalk And 65536) Then
                        ' Downties
                        fndat.notevalue = SCD(cdptr + 1)
                        fndat.noteflags = SCD(cdptr + 2)
                        ' The byte is scaled by 4, so 12 gives 48, the same as the short-rest
                        ' value 3 << 4.
                        fndat.stalklen = GetByte(cdptr + 2, 3) << 2
                        fndat.cloffset = SCD(cdptr + 3) >> 22 And &HF
                        fndat.tpos = GetPos(cdptr + 3 + nties) ' upward position
                        fndat.bpos = GetPos(cdptr + 4) ' downward position
                        ' Start outside the -32 to 31 range so the first counted tie replaces
                        ' both; they stay -99 and 99 if no tie has the field below 6.
                        fndat.tpos2 = -99
                        fndat.bpos2 = 99
                        fndat.p1 = cdptr
                        For t = 1 To nties
                            tieptr = cdptr + 3 + t
                            ypos = GetPos(tieptr) ' downward positions
                            If (GetInt(tieptr) >> 18 And &H7) < 6 Then
                                If ypos > fndat.tpos2 Then fndat.tpos2 = ypos
                                If ypos < fndat.bpos2 Then fndat.bpos2 = ypos
                            End If
                            If ypos = pos Then fndat.q1 = tieptr
                        Next
                    Else
                        ' Other stalk side
                        fndat.p2 = cdptr

                        For t = 1 To nties
                            tieptr = cdptr + 3 + t
                            ypos = GetPos(tieptr) ' downward positions
                            If ypos = pos Then fndat.q2 = tieptr
                        Next
                    End If
                End If
            End If
            cdptr = NextCode(cdptr)
        Loop
        Return fndat
    End Function

    Private Sub FindNearestNote( _
      ByVal slptr, ByVal st, ByVal alt, ByVal pos)
        ' Store the details of the nearest note on the stalk side requested in StalkMode
        ' in SND. This will be the closest note if in "Auto" mode, and p4/q4 will be unused
        ' Else it will be the note reported in p4/q4, nearest vertically.
        SND = GetFullNoteData(slptr, st, _
          (StalkMode = "Down" Or
          StalkMode = "Auto" And pos < 0), alt, pos)

        Select Case True
            ' With one side missing, everything folds into p1 and p2/q2 are cleared so one note is
            ' not flagged twice.
            Case SND.p2 = 0 Or SND.p1 = 0

                If SND.p1 = 0 Then SND.p1 = SND.p2 ' Go for down-ties
                If SND.p4 > 0 Then SND.p1 = SND.p4
                ' and, to prevent two flags of the same type for the same note:
                SND.q1 = SND.q4 : SND.p2 = 0 : SND.q2 = 0

            Case SND.q1 > 0
                ' Stalk and position are okay; do nothing

            Case SND.q2 > 0
                ' Exchange up-ties with down-ties
                Swap(SND.p1, SND.p2)
                Swap(SND.q1, SND.q2)

            Case StalkMode = "Auto"
                ' Choose the closest note in the right direction,
                ' moving the other neck and stem (p2/q2) out of the way if needed.
                If SND.p4 <> SND.p1 Then
                    SND.p2 = SND.p1 : SND.q2 = SND.q1
                End If
                SND.p1 = SND.p4 : SND.q1 = SND.q4
        End Select
    End Sub

    Public Function ScanSlotForCode(ByVal slptr As Integer, _
      ByVal st As Integer, ByVal code As String)
        ' Return the pointer to the first appearance of code
        ' in the slot slptr in .SCD[] with stave data st
        ' if st = -1 or code is empty, then don't look for them.
        Dim x, mask, cc As Integer

        ' Unlike the other scans this also accepts SY slots.
        If SSSS(slptr) <> "**SL" And SSSS(slptr) <> "**SY" Then Return 0
        ' Only the first two characters count, low byte first: "NC" gives 78 + (67 << 8) = 17230;
        ' code must be empty or at least two characters long.
        If code = "" Then cc = 0 _
          Else cc = Asc(code) + (Asc(code.Substring(1)) << 8)
        x = slptr + 3
        ' Each comparison yields -1 or 0, so each mask half is kept or dropped; with st = -1 and
        ' code empty the mask is 0 and the first code in the slot matches.
        mask = &HFF0000 And (st <> -1) Or &HFFFF And (cc <> 0)
        If st <> -1 Then cc += st << 16
        Do Until SS(x) = "**"
            If (SCD(x) And mask) = cc Then Return x
            x = NextCode(x)
        Loop
        Return 0
    End Function

    Public Function GetTextAtCursor()
        ' Return the text associated with the code at the cursor
        Dim tptr As Integer
        tptr = ScanSlotForText(cptr, cst, cpos)
        If tptr > 0 Then
            Return GetString(tptr + 3)
        Else
            Return ""
        End If
    End Function

    Private Function ScanSlotForText(ByVal slptr, ByVal st, ByVal pos)
        ' Return the pointer to a text line in slptr at st, pos
        Dim tptr As Integer

        ' A zero slot pointer means no slot, so nothing is scanned.
        If slptr = 0 Then Return 0
        tptr = slptr + 3
        Do Until SS(tptr) = "**"
            If SS(tptr) = "TX" AndAlso GetByte(tptr, 2) = st AndAlso _
                SCD(tptr + 1) << 16 >> 19 = pos Then _
              Return tptr
            tptr = NextCode(tptr)
        Loop
        Return 0
    End Function

    Private Function ScanSlotForNearestCode _
      (ByVal slptr, ByVal st, ByVal pos, ByVal code)
        ' Return the pointer to the given code nearest to pos
        ' in slptr at st.  If slptr = EndOfScore, return 0
        Dim nearest, dis, dist, i As Integer

        If EndOfScore(slptr) Then Return 0
        i = slptr + 3
        nearest = 0 : dis = &H1000
        Do Until SS(i) = "**"
            If SS(i) = code And GetByte(i, 2) = st Then
                ' pos is scaled by 8 before comparing, so pos 2 is measured against 16; strict
                ' less-than keeps the first of equally near codes.
                dist = Abs(GetNibble(i + 1, 0) -
                    (pos << 3))
                If dist < dis Then dis = dist : nearest = i
            End If
            i = NextCode(i)
        Loop
        Return nearest
    End Function

End Class
