Partial Public Class ScoreType

    ''' <summary>Aligns bars and kerns bars where required.</summary>
    ''' <param name="align">If this is False, then no aligning is done
  ''' (ie virtual aligning only during screen updates). But if it is
  ''' True, then real aligning is done - ie the slots in every bar are
  ''' fully aligned. (There are very, very rare circumstances in which
  ''' rebarring is unable to align all the bars (ie the parameter is True).
  ''' This is because most bars are aligned by simply writing a block into
  ''' the slot behind the current slot if there is space. But there are
  ''' sometimes move when the slots in a bar have to be shifted along to
  ''' make space for the new block. This is normally done in such a way
  ''' as to ensure that there is no clash/overlap of notes in various lays
  ''' across the various staves in the bar. However, this could cause an
  ''' infinite loop if there were no way to shift the slots. In this 
  ''' event, alignment would fail and the process would be aborted.</param>
    Public Sub AlignScore(ByVal align)

        ReportText = ""
        'This microbeats value ensures that all bars are kerned
        microbeats = 16 * 24
        Dim slptr, retries As Integer
        slptr = 4
        retries = 10
        MDIWindow.Cursor = Cursors.WaitCursor
        MDIWindow.ProgressBar1.Show()
        While retries > 0 And Not EndOfScore(slptr)
            MDIWindow.ProgressBar1.Value = 100 * slptr / SCD(12)
            If ResetBar2(slptr, align) Then
                ' Success resets the count, so aligning gives up only after 10 failures in a row,
                ' not 10 in the whole score.
                retries = 10
            Else
                retries = retries - 1
            End If
        End While
        MDIWindow.Cursor = Cursors.Default
        MDIWindow.ProgressBar1.Hide()
        ' The display is only extended and updated when real aligning was done.
        If align Then ExtendAndUpdate()
        ' The count reaches 0 only when the loop stopped on failures. slptr is then the start of
        ' the failing bar.
        If retries = 0 Then
            MsgBox("Aligning failed at bar" & Str(BarNo(slptr)))
        End If
    End Sub

    '********************************************************************
    '* Realigns all the notes and rests in a bar and calculates the
    '* overshoot beats in all the staves - ie the number of beats that
    '* cross into the next bar if there are too many notes. If there are
    '* no spaces at present in the bar, it extends the bar as necessary.
    '* This subroutine is used for rebarring
    Public Sub ResetBar(ByVal slptr)
        If slptr = 0 Or SSSS(slptr) = "****" Then Exit Sub
        If SS(slptr) <> "**" Then Throw New Exception("Error from ResetBar: ptr not pointing to block")
        If slptr <= 0 Then Exit Sub
        ReportText = ""
        ' Loads the time signature in force at this bar before resetting it. The False argument
        ' means no slots are shifted.
        SetMicrobeats(slptr)
        ResetBar2(slptr, False)
    End Sub

    Private Function ResetBar2(ByRef ptr, ByVal align) As Object
        Dim maxslices As Integer = SCD(7)
        Dim a, i, barstart As Integer
        barstart = StartOfBar(ptr) '*
        'Reset the microbeats queue, etc
        ResetQueues()
        warning = ""
        ptr = barstart
        'Go through the bar looking up the microbeat queues
        'and check for overlapping beats. If move is needed,
        'then shift notes along to newly-created slot

        'Go through the bar looking up the microbeats queue
        'and inserting rests if there are any gaps in a stave
        Do
            SetMicrobeatsForSlot(ptr)
            If IsSlotBlock(ptr) And Not IsBarline(ptr) Then
                If Not UpdateQueues(ptr, align) And align Then
                    ' Rewinds the ByRef pointer to the start of the bar, so that a caller looping
                    ' on a False result retries the same bar.
                    ptr = barstart
                    Return False
                End If
                ' Stores the running beat position in the slot's nibble at offset 2. Forward and
                ' Backup compare this same nibble with XMLbeat, so it must be written before
                ' moving on.
                PutNibble(ptr + 2, 1, queue(0, 0))
                queue(0, 0) = queue(0, 1)
            End If
            ptr = NextSlot(ptr)
        Loop Until (IsSlotBlock(ptr) And IsBarline(ptr)) Or EndOfScore(ptr)
        If Not EndOfScore(ptr) Then
            ' When the bar length is known, the barline gets the full bar length. Otherwise it
            ' gets the beat actually reached.
            If IsBarline(ptr) And microbeats > 0 Then
                PutNibble(ptr + 2, 1, microbeats)
            Else
                PutNibble(ptr + 2, 1, queue(0, 0))
            End If
        End If
        'Work how many beats overflow into the next bar
        If queue(0, 0) > 0 Then
            For i = 1 To maxslices
                ' Uses the larger of the two stave counters plus the third. A stave that comes to
                ' zero is not reported, so empty staves give no warning.
                a = queue(i, 0) + queue(i, 2)
                If queue(i, 1) + queue(i, 2) > a Then a = queue(i, 1) + queue(i, 2)
                If a > microbeats Then warning = warning & "   Too many notes on stave" & Str(i) & vbCrLf
                If a > 0 And a < microbeats Then warning = warning & "   Not enough notes on stave" & Str(i) & vbCrLf
            Next i
        End If
        If warning <> "" Then ReportText = ReportText & "Bar No:" & Str(BarNo(barstart)) & vbCrLf & warning
        Return True
    End Function

    Private Sub ResetQueues()
        'Reset the microbeats queue, etc
        Dim maxslices As Integer = SCD(7)
        ' Row 0 holds the bar's beat position, and rows 1 to SCD(7) hold one row per stave. The
        ' array must already have at least SCD(7)+1 rows and 3 columns.
        For i As Integer = 0 To maxslices
            queue(i, 0) = 0
            queue(i, 1) = 0
            queue(i, 2) = 0
        Next
    End Sub

    Private Sub SetMicrobeatsForSlot(ByVal slptr)
        'This routine is called by ResetBar2 to check each bar for
        'time signature block and to set the microbeats value for the
        'set of slots following it
        Dim tsptr, beats, baseunit As Integer
        tsptr = ScanSlotForCode(slptr, 0, "TS")
        If tsptr <> 0 Then
            ' The low byte holds the beat count and the next byte holds the base unit.
            beats = SCD(tsptr + 1) And 255
            baseunit = (SCD(tsptr + 1) >> 8) And 255
            If baseunit = 0 Then baseunit = 1
            ' A whole note is 384 microbeats, and integer division is used. For example, 3/4 gives
            ' 384*3\4 = 288. A base unit of 0 is forced to 1 to avoid dividing by zero.
            microbeats = 384 * beats \ baseunit
        End If
        'A point to consider is what do we do with blocks (eg clefs)
        'that are between two slots and appear after the time signature
        'block. Should these be grouped with the slice before or the
        'slice after? If they follow the time sig block then they are
        'grouped with the slice after
    End Sub

    Private Sub SetMicrobeats(ByVal ptr)
        Dim tsptr, blptr, count As Integer
        blptr = FirstSystemBlockPtr()
        count = 0
        Dim maxslices As Integer = SCD(7)
        For i As Integer = 0 To maxslices
            ' Defaults to 4/4, 384 microbeats grouped in halves of 192, until a time signature is
            ' found.
            microbeats = 384
            grouplen = 192
        Next
        Do
            tsptr = ScanSlotForCode(blptr, 0, "TS")
            If tsptr <> 0 Then SetMicrobeatsForTimeSig(SCD(tsptr + 1))
            blptr = NextBlock(blptr)
            count = count + 1
        Loop Until (ptr > 0 And blptr >= ptr) Or (ptr = 0 And count > 5) Or EndOfScore(blptr)
    End Sub

    Private Sub SetMicrobeatsForTimeSig(ByVal b)
        'This routine is called by ResetBar to work out the microbeat
        'length and gouplen for a time signature
        Dim baseunit, beats As Integer
        beats = b And 255
        baseunit = (b >> 8) And 255
        If baseunit = 0 Then baseunit = 1
        microbeats = 384 * beats \ baseunit
        ' For example, 6/8 and 9/8 give 1152\8 = 144, a dotted crotchet. 3/4 takes the whole bar,
        ' 288. 5/4 gives 96*3 = 288, and 7/8 gives 48*4 = 192.
        If beats = 6 Or beats = 9 Then
            grouplen = 1152 \ baseunit
        ElseIf beats = 8 And baseunit = 8 Then
            grouplen = 144
        ElseIf beats < 5 Then
            grouplen = 384 * beats \ baseunit
        Else
            grouplen = (384 \ baseunit) * ((beats + 1) \ 2)
        End If
    End Sub

    Private Function FirstSystemBlockPtr()
        Dim i As Integer
        i = 4
        Do Until IsSystemBlock(i)
            i = NextBlock(i)
        Loop
        Return i
    End Function

    Private Sub RealignBar(ByVal slptr)
        'This reorganises the slots in a bar and realigns the bar (eg to get
        'rid of gaps caused by a deleted block
        If slptr = 0 Then Exit Sub
        SetMicrobeats(slptr)

        Dim retries As Integer
        retries = 1
        ' The counter starts at 1 and exits above 100, so up to 100 attempts are made.
        Do
            retries = retries + 1
            If ResetBar2(slptr, True) Then Exit Sub
        Loop Until retries > 100
        warning = "Align bar failed"
        Exit Sub
    End Sub

    Public Sub KernScore(ByVal shiftkey)
        'This routine is called from FileEventHandlers to kern
        'every bar of the score. This routine calls up KernBar
        'for every bar in the score that is not short
        Dim bptr As Integer = 4
        MDIWindow.Cursor = Cursors.WaitCursor
        MDIWindow.ProgressBar1.Show()
        While Not EndOfScore(bptr)
            MDIWindow.ProgressBar1.Value = 100 * bptr / SCD(12)
            ' Lets the window repaint the progress bar during a long kern.
            Application.DoEvents()
            KernBar(bptr, shiftkey)
            Do
                bptr = NextBlock(bptr)
            Loop Until IsBarline(bptr)
        End While
        MDIWindow.Cursor = Cursors.Default
        MDIWindow.ProgressBar1.Hide()
        ExtendAndUpdate()
        '  Always want slots realigned after updates that alter
        '  the number of slots in a bar, that is MOVE a slot,
        '  DELETE notes and blocks, INSERT and DELETE slots.
        '  Also after ADD/DELETE time/key signature changes
    End Sub

    Public Sub KernBar(ByVal slptr, ByVal shiftkey)
        Dim ptr, ln As Integer
        If shiftkey Then ln = 0 Else ln = 1
        'Converts a slot's display so that there are no wobbles caused by extra
        'slots being inserted that contain nothing but non-displaying blocks
        slptr = StartOfBar(slptr)
        ptr = slptr
        Do
            ' DeleteSlot leaves the pointer where it was, which now holds the following slot, so
            ' no advance is made here.
            If SlotIsEmpty(slptr) Then
                'If the slot has no notes or rests and only contains non-
                'displaying blocks, then delete the slot and go directly
                'to the next slot; otherwise, move on to next slot
                DeleteSlot(slptr)
            Else
                slptr = NextSlot(slptr)
            End If
        Loop Until EndOfScore(slptr) Or IsBarline(slptr)
        ' The second pass starts again from the saved bar start, because deletions have changed
        ' the slots.
        slptr = ptr
        Do
            TidySlot(slptr, -1, ln)
            slptr = NextSlot(slptr)
        Loop Until EndOfScore(slptr) Or IsBarline(slptr)
    End Sub

    Private Sub DeleteBar(ByVal slptr)
        'Sub deletes a bar by deleting a slot if should be empty
        slptr = StartOfBar(slptr)
        Do
            If SSSS(slptr) = "**SL" _
              AndAlso ScanSlotForClefKeyTimesig(slptr) = "" Then
                DeleteSlot(slptr)
            Else
                slptr = NextSlot(slptr)
            End If
        Loop Until EndOfScore(slptr) Or IsBarline2(slptr)
    End Sub

    Private Function BarNo(ByVal p)
        'This works out the barno of the bar containing the slot it is given
        Dim a, j As Integer
        j = 4
        a = GetByte(j + 11, 2) 'Update the barno
        ' With HasAnnacrucis, the first barline is not counted as a new bar.
        If HasAnnacrucis() Then a = a - 1
        Do
            j = NextSlot(j)
            If IsBarline(j) Then a = a + 1
        Loop Until j >= p Or EndOfScore(j)
        Return a
    End Function

    Private Function StartOfBar(ByVal ptr)
        ' Returns the pointer unchanged if it already points at a barline.
        Do Until IsBarline(ptr)
            ptr = PreviousBlock(ptr)
        Loop
        Return ptr
    End Function

    Private Function DecodeOtherBarline()
        'This function decodes a <bar-style> xml tag for bar conditions other
        'than START and STOP
        Dim result As Integer = 0
        ' A repeat direction takes precedence over the bar style. Unknown values return 0.
        Select Case XMLrepeatdirection
            Case "forward" : result = 4
            Case "backward" : result = 5
            Case Else
                Select Case XMLbarstyle
                    Case "dotted", "dashed" : result = 7
                    Case "heavy", "light-light", "heavy-light" : result = 2
                    Case "light-heavy" : result = 3
                    Case "tick" : result = 8
                    Case "short" : result = 1
                End Select
        End Select
        Return result
    End Function

    Private Function DecodeDynamic()
        'This function decodes a <dynamic> xml tag and returns a number
        Dim result As Integer = 0
        ' Dynamics map in ascending loudness from 1 to 8. Any other marking returns 0.
        Select Case XMLdynamic
            Case "ppp" : result = 1
            Case "pp" : result = 2
            Case "p" : result = 3
            Case "mp" : result = 4
            Case "mf" : result = 5
            Case "f" : result = 6
            Case "ff" : result = 7
            Case "fff" : result = 8
        End Select
        Return result
    End Function

    Private Function MicrobeatDuration(ByVal x)
        ' MusicXML durations are in divisions per crotchet, and a crotchet is 96 microbeats. For
        ' example, with 4 divisions, a duration of 2 gives 96/4*2 = 48, a quaver.
        Return 96 / XMLdivisions * Val(x)
    End Function

    Private Sub Forward(ByVal microbeat)
        XMLbeat = XMLbeat + microbeat
        ' Moves past every slot whose next beat has already been reached.
        While GetNextBeat2(cptr) <= XMLbeat : cptr = NextSlot(cptr) : End While
        ' "At" only when a slot starts exactly on the beat and has room for the note. Otherwise
        ' the note goes "After".
        If GetNibble(cptr + 2, 1) = XMLbeat _
          AndAlso ScanSlotForSpaceToAddNote(cptr, cst, 2, 0) _
          Then XMLaction = "At" Else XMLaction = "After"
    End Sub

    Private Sub Backup(ByVal microbeat)
        XMLbeat = XMLbeat - microbeat
        ' Stopping at a barline keeps the pointer inside the current bar.
        While GetNibble(cptr + 2, 1) > XMLbeat And Not IsBarline(cptr)
            'This ensures that the ptr is not backed up into the previous bar
            cptr = PreviousSlot(cptr)
        End While
        If GetNibble(cptr + 2, 1) = XMLbeat _
          AndAlso ScanSlotForSpaceToAddNote(cptr, cst, 2, 0) _
          Then XMLaction = "At" Else XMLaction = "Before"
    End Sub

End Class
