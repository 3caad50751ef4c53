' Carries out the structural edits on the score, which is held as one flat array of words:
' re-barring a block, clearing the whole score or part of it, and deleting, adding or exchanging
' staves. The data is walked slot by slot or block by block from word 4 with NextSlot and
' NextBlock. Each insertion or removal shifts all later data with MoveData, so the length words of
' the enclosing slot and code have to be adjusted in step. Staves are identified by byte 2 of each
' code word in **SL slots, and by bit masks plus per-stave data words in the SD and FD codes of
' **SY blocks, so deleting, adding or exchanging a stave rewrites both kinds. Word 7 holds the
' stave count, and the cursor (cptr, cst) and the block selection (sbptr, ebptr, sbst, ebst) are
' renumbered to match.
Partial Public Class ScoreType

    ''' <summary>
    ''' Rebuilds the barlines from sbptr to ebptr in two passes: the first turns each slot's stored
    ''' bar position into its length, and the second adds the lengths up again and inserts a barline
    ''' whenever a bar fills.
    ''' </summary>
    Public Sub ReBarBlock()

        Dim barstrat As Boolean = True
        Dim sptr, slotlen, barpos As Integer

        If sbptr = 0 Then Exit Sub
        sptr = sbptr
        ' The block must start on a barline or on a slot whose bar position is zero, otherwise the
        ' positions in the first pass would be measured from the middle of a bar.
        If Not (IsBarline3(sptr) Or GetNibble(sptr + 2, 1) = 0) Then
            MsgBox("Please put the start of the block at the beginning of a bar and try again.")
            Exit Sub
        End If

        ScanScoreUpto(sbptr, 0, False)

        slotlen = 0
        barpos = 0
        If IsBarline3(sptr) Then sptr = NextSlot(sptr)
        Do While Not EndOfScore(sptr) And sptr <= ebptr
            ' The position minus the previous one gives the slot length, for example stored
            ' positions 24, 48, 72 become lengths 24, 24, 24; barpos keeps the old position so the
            ' next difference uses it.
            slotlen = GetNibble(sptr + 2, 1) - barpos
            ' Slots whose second word reads negative are removed here, before their position is
            ' turned into a length.
            If SCD(sptr + 1) < 0 Then DeleteSlot(sptr)
            barpos = GetNibble(sptr + 2, 1)
            PutNibble(sptr + 2, 1, slotlen)
            sptr = NextSlot(sptr)
        Loop

        ' Second pass: SetMicrobeatsForSlot updates microbeats for each slot, so a time change
        ' inside the block alters the bar length from that point on.
        sptr = sbptr
        barpos = 0
        If IsBarline3(sptr) Then sptr = NextSlot(sptr)

        Do While Not EndOfScore(sptr) And sptr <= ebptr
            SetMicrobeatsForSlot(sptr)
            barpos = barpos + GetNibble(sptr + 2, 1)
            Select Case True
                ' A running total past the bar length means a note crosses the barline; the pass
                ' stops there, leaving the rest of the block holding lengths.
                Case barpos > microbeats
                    MsgBox("This routine cannot split notes. Please do this by hand first before trying again.")
                    Exit Do
                Case barpos = microbeats
                    ' When the total exactly fills the bar (for example four lengths of 24 with
                    ' microbeats 96), a barline slot is inserted, the total restarts at zero, and
                    ' the slot after it is given position 0.
                    InsertSlot(sptr, &H8001, microbeats)
                    sptr = NextSlot(sptr)
                    barpos = 0
                    PutNibble(sptr + 2, 1, 0)
                Case Else
                    PutNibble(sptr + 2, 1, barpos)
            End Select
            sptr = NextSlot(sptr)
        Loop
        ExtendAndUpdate()
    End Sub

    ''' <summary>
    ''' Empties the score but keeps every slot up to and including the first slot that has a clef
    ''' code for stave 1, then stores the total width of the kept slots in word 13.
    ''' </summary>
    Public Sub ClearScore()

        Dim sp1, cbptr, y, bwpos As Integer

        cbptr = 4
        y = 0
        sp1 = 0
        ' Width starts at 16, and the widths of the **SL slots up to and including the clef slot
        ' are added to it.
        bwpos = 16
        Do
            cbptr = NextSlot(cbptr)
            If y = 0 Then
                If SSSS(cbptr) = "**SL" Then bwpos = bwpos + Slotwidth(cbptr)
                sp1 = ScanSlotForCode(cbptr, 1, "CL")
                If sp1 > 0 Then
                    y = cbptr
                End If
            End If
        Loop Until EndOfScore(cbptr)

        ' After the loop cbptr is at the end of the score, so moving the data back by cbptr - y
        ' removes everything after the clef slot, and the cursor is left on the clef slot.
        If y > 0 And y < cbptr Then
            cptr = y
            y = NextSlot(y)
            If y < cbptr Then
                MoveData(y, y - cbptr)
                PutInteger(13, bwpos)
                ExtendAndUpdate()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Clears codes on staves sst to est between sptr and eptr, choosing which codes by the clear
    ''' option; -1 for either end stands for the start or end of the score.
    ''' </summary>
    Public Sub ClearBlock(ByVal sptr As Object, ByVal eptr As Object, ByVal sst As Object, ByVal est As Object, ByVal clear As Object)

        Dim z, y, zptr As Integer

        If sptr = 0 Then Exit Sub
        sxptr = sptr
        exptr = eptr
        If sxptr = -1 Then sxptr = 4
        If exptr = -1 Then exptr = SCD(12) - 1
        zptr = sxptr
        ' Stave bounds may be given in either order.
        If sst > est Then Swap(sst, est)

        ' Clearing everything on every stave removes the range in a single MoveData instead of
        ' going code by code.
        If clear = "Everything" And sst = 1 And est = SCD(7) Then
            If cptr > sxptr And cptr <= exptr Then cptr = 0
            ' When the range starts at the top, the first two slots are kept; AddStaves places the
            ' clefs in the first and the key signatures in the second.
            If zptr = 4 Then zptr = NextSlot(zptr) : zptr = NextSlot(zptr)
            ' Stepping exptr past the final slot makes the removed span include that slot.
            If IsSlotBlock(exptr) Then exptr = NextSlot(exptr)
            MoveData(zptr, zptr - exptr)
            cptr = zptr
            sbptr = 0
            ebptr = 0
            RecalculateScoreWidth()
        Else

            ' The loop stays on the same slot while codes keep matching; z being nonzero stops the
            ' pointer from moving on.
            Do While Not EndOfScore(zptr) And zptr <= exptr

                z = ScanSlotForCodeToClear(zptr, sst, est, clear)
                If z <> 0 Then
                    y = GetByte(z, 3)
                    MoveData(z, -y)
                    ' Word 1 of the slot holds its length, which shrinks by the removed code's
                    ' length taken from byte 3.
                    Increment(zptr + 1, -y)
                End If

                If SlotIsEmpty(zptr) Then
                    ' Deleting the slot pulls the next one into zptr, so exptr is lowered to make
                    ' the loop end when the last slot in range is gone.
                    If zptr = exptr Then exptr -= 1
                    DeleteSlot(zptr)
                    z = 1
                End If
                If z = 0 Then zptr = NextSlot(zptr)
            Loop

        End If

        cptr = zptr
        ResetBar(zptr)
        ExtendAndUpdate()

    End Sub

    ''' <summary>
    ''' Returns the pointer to the first code in the slot that the clear option selects, or 0 if
    ''' none is selected or the block is not a slot.
    ''' </summary>
    Private Function ScanSlotForCodeToClear(ByVal slptr As Object, ByVal sst As Object, ByVal est As Object, ByVal clear As Object) As Object

        Dim sp1, csst As Integer
        Dim sp1ss As String

        If Not IsSlotBlock(slptr) Then Return 0

        sp1 = slptr + 3
        Do Until EndOfCodes(sp1)

            ' Byte 2 of a code's first word is its stave number.
            csst = GetByte(sp1, 2)
            sp1ss = SS(sp1)
            If csst >= sst And csst <= est Then

                Select Case clear

                    Case "Everything"

                        Return sp1

                    Case "Up tails only"

                        ' Bit 16 of the code's third word tells the two tail directions apart:
                        ' clear for up tails, set for down tails.
                        If sp1ss = "NC" And Not GetBit(sp1 + 2, 16) Then Return sp1

                    Case "Down tails only"

                        If sp1ss = "NC" And GetBit(sp1 + 2, 16) Then Return sp1

                    Case "Notes and rests"

                        If sp1ss = "NC" Or sp1ss = "RS" Then Return sp1

                    Case "Text"

                        If sp1ss = "TX" Then Return sp1

                End Select

            End If

            ' Tempo, volume, rubato and emphasis marks are tested outside the stave range check,
            ' so they are cleared whatever stave they are on.
            If clear = "Tempo marks" And sp1ss = "TP" Then Return sp1
            If clear = "Volume marks" And sp1ss = "VO" Then Return sp1
            If clear = "Rubato marks" And sp1ss = "EX" Then Return sp1
            If clear = "Emphasis marks" And sp1ss = "EM" Then Return sp1
            sp1 = NextCode(sp1)
        Loop

        Return 0

    End Function

    ''' <summary>
    ''' Removes stave st: its header block, its codes in every slot, and its bit and data word in
    ''' every SD and FD code, renumbering higher staves down by one.
    ''' </summary>
    Public Sub DeleteStave(ByVal st)

        Dim z, stsl, stin, stsy As Integer
        Dim mask, stmask As Long

        If SCD(7) = 1 Then
            MsgBox("You cannot delete the last stave.")
            Exit Sub
        End If

        ' The stave count is lowered first.
        Increment(7, -1)

        stin = FindStave(st)
        DeleteBlock(stin)
        MDIWindow.ProgressBar1.Show()
        MDIWindow.ProgressBar1.Value = 0

        Do While Not EndOfScore(stin)

            MDIWindow.ProgressBar1.Value = 100 * stin / SCD(12)
            Select Case SSSS(stin)

                Case "**SL"

                    stsl = stin + 3
                    Do Until EndOfCodes(stsl)
                        ' A removed code pulls the next one to stsl, so the pointer only advances
                        ' when nothing was removed.
                        If GetByte(stsl, 2) = st Then
                            z = GetByte(stsl, 3)
                            MoveData(stsl, -z)
                            Increment(stin + 1, -z)
                        ElseIf GetByte(stsl, 2) > st Then
                            ' Subtracting 65536 lowers byte 2, the stave number, by one.
                            Increment(stsl, -65536)
                            stsl = NextCode(stsl)
                        Else
                            stsl = NextCode(stsl)
                        End If
                    Loop

                Case "**SY"

                    stsy = stin + 3
                    Do Until EndOfCodes(stsy)

                        Select Case SS(stsy)

                            Case "SD"
                                mask = GetLong(stsy + 5)
                                stmask = (1L << st) - 1
                                ' Bits below st are kept and higher bits shift down over bit st;
                                ' for example, st 2 turns mask 11011 into 1111.
                                mask = (mask >> 1 And Not stmask) Or (mask And stmask)
                                PutLong(stsy + 5, mask)
                                ' Removes the deleted stave's data word and shortens both the slot
                                ' and the SD code, whose length is byte 3 (&H1000000 per word).
                                MoveData(stsy + 6 + st, -1)
                                Increment(stin + 1, -1)
                                Increment(stsy, -&H1000000)

                            Case "FD"
                                mask = GetLong(stsy + 3)
                                stmask = (1L << st) - 1
                                mask = (mask >> 1 And Not stmask) Or (mask And stmask)
                                PutLong(stsy + 3, mask)

                        End Select

                        stsy = NextCode(stsy)

                    Loop

            End Select

            ' A slot left empty is deleted, which brings the next block to stin, so there is no
            ' advance in that case.
            If SlotIsEmpty(stin) Then
                DeleteSlot(stin)
            Else
                stin = NextBlock(stin)
            End If

        Loop

        If cst = st Then cptr = 0
        If cst > st Then cst -= 1
        If sbst > st Then sbst -= 1
        ' The block end moves down if it was on the deleted stave or below it; if the block then
        ' ends above its start, the selection is cleared.
        If ebst >= st Then ebst -= 1
        If ebst < sbst Then sbptr = 0 : ebptr = 0

        MDIWindow.ProgressBar1.Hide()
        ExtendAndUpdate()

    End Sub

    ''' <summary>
    ''' Inserts the staves described in NewStaves(1) to NewStaves(n), where n is
    ''' NewStaves(0).stdata1, above or below the current stave; each header goes before the stave
    ''' now at that number, and existing staves are renumbered up.
    ''' </summary>
    Public Sub AddStaves(ByVal below As Object, ByVal CopyKeysigs As Object)

        Dim newblocklength, y, z, cdptr, lowmask, stptr, codest, extrastaves, newst As Integer

        newst = cst
        extrastaves = NewStaves(0).stdata1
        MDIWindow.ProgressBar1.Show()
        MDIWindow.ProgressBar1.Value = 0
        If below Then newst += 1

        For y = 1 To extrastaves

            If SCD(7) = Maxstaves Then
                MsgBox("The maximum number of staves permitted is" & Str(Maxstaves))
                Exit For
            End If
            ' Header size is six words for the code, length, the value 4 and three data words,
            ' plus the three offset strings.
            newblocklength = 6 + textlen(NewStaves(y).stname) + textlen(NewStaves(y).stabbreviation) + textlen(NewStaves(y).stvoice)
            stptr = FindStave(newst)
            MoveData(stptr, newblocklength)
            PutInteger(stptr, CodeNumber("**ST"))
            PutInteger(stptr + 1, newblocklength) : PutInteger(stptr + 2, 4)
            PutInteger(stptr + 3, NewStaves(y).stdata1)
            PutInteger(stptr + 4, NewStaves(y).stdata2)
            PutInteger(stptr + 5, NewStaves(y).stdata3)
            z = stptr + 6
            ' Each offset string's first word is its own length, which moves z to the next string.
            PutOffsetString(z, NewStaves(y).stname) : z = z + SCD(z)
            PutOffsetString(z, NewStaves(y).stabbreviation) : z = z + SCD(z)
            PutOffsetString(z, NewStaves(y).stvoice) : z = z + SCD(z)
            Increment(7, 1)
            stptr = 4

            Do

                stptr = NextBlock(stptr)
                ' Progress is split equally among the new staves, each share filled as the walk
                ' moves through the score.
                MDIWindow.ProgressBar1.Value = 100 / extrastaves * (y - 1 + stptr / SCD(12))
                Select Case SSSS(stptr)

                    Case "**SY"
                        cdptr = ScanSlotForCode(stptr, -1, "SD")
                        If cdptr > 0 Then
                            If newst < 32 Then
                                lowmask = (1L << newst) - 1
                                ' The high mask word shifts left one bit and takes the top bit of
                                ' the low word as its carry: a negative low word is True, which is
                                ' -1, so subtracting it adds 1.
                                PutInteger(cdptr + 6, (SCD(cdptr + 6) << 1) - (SCD(cdptr + 5) < 0))
                                ' Bits from newst up move up by one, lower bits stay where they
                                ' are, and bit newst is set for the new stave.
                                PutInteger(cdptr + 5, (SCD(cdptr + 5) And Not lowmask) << 1 Or (SCD(cdptr + 5) And lowmask) Or 1 << newst)
                            Else
                                lowmask = (1 << newst - 32) - 1
                                PutInteger(cdptr + 6, (SCD(cdptr + 6) And Not lowmask) << 1 Or (SCD(cdptr + 6) And lowmask) Or (1 << newst - 32))
                            End If
                            ' A data word for the new stave is opened at its index and filled from
                            ' the StaveData3 setting, and the slot and SD code lengths grow by
                            ' one.
                            MoveData(cdptr + 6 + newst, 1)
                            Increment(stptr + 1, 1)
                            Increment(cdptr, &H1000000)
                            PutInteger(cdptr + 6 + newst, My.Settings.StaveData3)
                        End If

                    Case "**SL"

                        z = stptr + 3
                        Do Until EndOfCodes(z)
                            codest = GetByte(z, 2)
                            ' Codes on newst or higher are renumbered up by one, making room for
                            ' the new stave at newst.
                            If codest >= newst Then PutInteger(z, SCD(z) And &HFF00FFFF Or ((codest + 1) << 16))
                            ' codest is the stave number before renumbering, so this matches the key
                            ' signature of the stave just displaced and copies it for the new
                            ' stave.
                            If SS(z) = "KS" And codest = newst And CopyKeysigs Then
                                MoveData(z, 2)
                                Increment(stptr + 1, 2)
                                PutInteger(z, &H2000000 + (newst << 16) + CodeNumber("KS"))
                                ' After the two-word insertion, the displaced stave's key value
                                ' sits at z + 3, and it is copied into the new code.
                                PutInteger(z + 1, SCD(z + 3))
                                z += 2
                            End If
                            z = NextCode(z)
                        Loop

                End Select

            Loop Until EndOfScore(stptr)

            If NewStaves(y).stclef > 0 Then
                stptr = NextSlot(4)
                cdptr = ScanSlotForCode(stptr, -1, "CL")
                ' The clef goes in the first slot after word 4; if that slot has no clef code, an
                ' empty slot is inserted there first.
                If cdptr = 0 Then InsertSlot(stptr, 0, 0)
                If NewStaves(y).stclef < 0 Then NewStaves(y).stclef = 0
                NewDoubletCode(stptr, newst, "CL", NewStaves(y).stclef)
                TidySlot(stptr, -1, 0)
            End If

            If NewStaves(y).stkey > 0 Then
                stptr = NextSlot(NextSlot(4))
                cdptr = ScanSlotForCode(stptr, -1, "KS")
                If cdptr = 0 Then InsertSlot(stptr, 0, 0)
                If NewStaves(y).stkey < 0 Then NewStaves(y).stkey = 8
                NewDoubletCode(stptr, newst, "KS", NewStaves(y).stkey)
                TidySlot(stptr, -1, 0)
            End If

            ' The next new stave goes after this one.
            newst += 1

        Next y

        MDIWindow.ProgressBar1.Hide()
        ExtendAndUpdate()

    End Sub

    ''' <summary>
    ''' Exchanges stave st with stave st + 1: their header blocks change order, and every stave
    ''' number, mask bit pair and data word is swapped.
    ''' </summary>
    Public Sub MoveStave(ByVal st)

        Dim csz, sp1, z As Integer
        Dim stsy As Long

        Dim FullSTdata() As Integer

        Dim pair As Integer
        Dim fdmask As Long

        sp1 = 4
        csz = 0
        MDIWindow.ProgressBar1.Show()
        MDIWindow.ProgressBar1.Value = 0

        Do Until EndOfScore(sp1)

            MDIWindow.ProgressBar1.Value = 100 * sp1 / SCD(12)
            Select Case SSSS(sp1)

                Case "**ST"

                    csz += 1
                    If csz = st Then

                        ' Word 1 of the header is its length; the header is copied, removed and
                        ' then written back after the following header, which is that of stave st
                        ' + 1.
                        z = GetInt(sp1 + 1)
                        ReDim FullSTdata(z)
                        For y = 0 To z - 1
                            FullSTdata(y) = GetInt(sp1 + y)
                        Next
                        DeleteBlock(sp1)
                        sp1 = NextBlock(sp1)
                        MoveData(sp1, z)
                        For y = 0 To z - 1
                            PutInteger(sp1 + y, FullSTdata(y))
                        Next
                    End If

                Case "**SL"

                    z = sp1 + 3
                    Do Until EndOfCodes(z)
                        PutByte(z, 2, SwapSt(GetByte(z, 2), st))
                        z = NextCode(z)
                    Loop

                Case "**SY"

                    z = sp1 + 3

                    Do Until EndOfCodes(z)

                        Select Case SS(z)

                            Case "SD"
                                ' The two staves' data words change places with them.
                                PutIntegers(z + 6 + st, 2, SCD(z + 7 + st), SCD(z + 6 + st), 0)
                                stsy = GetLong(z + 5)
                                ' The two stave bits are only swapped when they differ; for
                                ' example, with st 2, mask 0100 becomes 1000.
                                pair = stsy >> st And 3
                                If pair = 1 Or pair = 2 Then
                                    pair = pair Xor 3
                                    stsy = (stsy And Not (3L << st)) Or (CLng(pair) << st)
                                    PutLong(z + 5, stsy)
                                End If

                            Case "FD"
                                fdmask = GetLong(z + 3)
                                pair = fdmask >> st And 3
                                If pair = 1 Or pair = 2 Then
                                    pair = pair Xor 3
                                    fdmask = (fdmask And Not (3L << st)) Or (CLng(pair) << st)
                                    PutLong(z + 3, fdmask)
                                End If

                        End Select

                        z = NextCode(z)

                    Loop

            End Select

            sp1 = NextBlock(sp1)

        Loop

        ' The cursor and block staves follow the staves they were on.
        cst = SwapSt(cst, st)
        sbst = SwapSt(sbst, st)
        ebst = SwapSt(ebst, st)

        MDIWindow.ProgressBar1.Hide()
        ExtendAndUpdate()

    End Sub

    ''' <summary>
    ''' Maps st to st + 1 and st + 1 to st, leaving other stave numbers as they are.
    ''' </summary>
    Private Function SwapSt(ByVal ast As Object, ByVal st As Object) As Object
        If ast = st Then Return st + 1
        If ast = st + 1 Then Return st
        Return ast
    End Function

End Class
