' Computes horizontal spacing for score slots. SetAccidentalOffsets gives each note of a chord a
' 4-bit column for its accidental and stores the widest column plus 4 in the chord header.
' CalculateSlotWidth walks a slot's codes up to "**", building a front space f and a trailing
' width from codes on the selected staves, then clamps the total w. NextSlotwidth and
' SlotIsEmptyOfCode add up the widths of following slots with nothing relevant in them, so an NC
' or TX may overhang into them. All routines share the packed integer words read with SCD and
' changed with SetBits and ClearBits.
Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Drawing.Printing


Partial Public Class ScoreType

    ''' <summary>
    ''' Word ptr+3 holds the note count in its low 4 bits. Each note word ptr+3+p holds a position
    ''' in bits 0-5, an accidental kind in bits 8-10 with an extra flag in bit 11, and a field in
    ''' bits 18-20; this routine writes an adjacency mark into bit 7 and the offset column into bits
    ''' 12-15.
    ''' </summary>
    Private Sub SetAccidentalOffsets(ByVal ptr) ' From Rhapsody code - Accid_Offset
        Dim c, p, j, lastnote, m, q, v, firstnote, stepdir, q1 As Integer

        ' True is -1 in VB, so negating the comparison makes v equal 1 when bit 0x10000 is set and
        ' 0 otherwise.
        v = -((SCD(ptr + 2) And &H10000) <> 0)
        firstnote = 1
        lastnote = SCD(ptr + 3) And &HF
        ' A chord with no notes returns before any flag or width is touched.
        If lastnote = 0 Then Return

        Dim tb, ul, cl As Integer
        ul = 0
        tb = 0
        q1 = ((SCD(ptr + 3) >> 22) And &HF) << 2

        ' When v is set the notes are walked from index lastnote down to 1, so "adjacent" below
        ' means adjacent in that reversed order.
        If v Then Swap(firstnote, lastnote)
        If lastnote < firstnote Then stepdir = -1 Else stepdir = 1
        ' 99 lies more than 6 beyond any 6-bit position (at most 63), so the first note is never
        ' adjacent to or close to a previous one.
        q = 99
        cl = 99
        ' Bit 0x200000 is cleared here and set again only if the loop marks at least one adjacent
        ' pair.
        ClearBits(ptr + 3, &H200000)

        For p = firstnote To lastnote Step stepdir
            c = SCD(ptr + 3 + p)
            j = c And &H3F
            m = (c >> 8) And &H7

            ' Example: kind 5 with bit 11 set gives 9 + 8 = 17, which the next lines clamp to 15.
            Select Case m
                Case 0
                    tb = 0
                Case 1
                    tb = 5
                Case 2
                    tb = 4
                Case 3
                    tb = 4
                Case 4
                    tb = 5
                Case 5
                    tb = 9
                Case 6
                    tb = 9
                Case 7
                    tb = 8
            End Select

            If (c >> 8) And 8 Then tb += 8
            If tb > 15 Then tb = 15
            ' Positions 10, 11, 12 walked upward: 10 sets q=10; 11 equals q+1, so it is marked and
            ' q resets to 99; 12 is then not marked. Marks therefore alternate along a run of
            ' steps.
            If (j = q + stepdir) And ((c >> 18) And 7) <> 6 Then
                c = c Or 128
                q = 99
                SetBits(ptr + 3, &H200000)
            Else
                c = c And &HFFFFFF7F
                q = j
                ' A note whose bits 18-20 equal 6 can never be the first note of an adjacent pair.
                If ((c >> 18) And 7) = 6 Then q = 99
            End If

            If m <> 0 Then
                ' Two accidentals less than 6 positions apart get 5 more offset, at most 15. cl is
                ' reset so that a third close accidental goes back to the base column instead of
                ' stacking further.
                If Abs(j - cl) < 6 Then
                    tb += 5
                    If tb > 15 Then tb = 15
                    cl = 99
                Else
                    cl = j
                End If
            End If

            ' Bit 7 and the old column are cleared, then c with tb in bits 12-15 is written back.
            ClearBits(ptr + 3 + p, &HF0C0)
            SetBits(ptr + 3 + p, c And &HFFFF0FFF Or (tb << 12))
            ' ul keeps the largest column used by any note of the chord.
            If tb > ul Then ul = tb

        Next

        ' When the walk was reversed and an adjacent pair was found, every column moves 6 further
        ' out, clamped at 15, e.g. 5 becomes 11 and 12 becomes 15.
        If ((SCD(ptr + 2) And &H10000) > 0) And ((SCD(ptr + 3) And &H200000) > 0) Then
            For p = firstnote To lastnote Step stepdir
                c = SCD(ptr + 3 + p)
                tb = ((c >> 12) And &HF) + 6
                If tb > 15 Then tb = 15
                ClearBits(ptr + 3 + p, &HF000)
                SetBits(ptr + 3 + p, tb << 12)
                If tb > ul Then ul = tb
            Next
        End If


        ' Bits 26-29 of the header receive the widest column plus 4, e.g. 13 when the widest
        ' column is 9.
        ClearBits(ptr + 3, &H3C000000)
        SetBits(ptr + 3, (ul + 4) << 26)

    End Sub

    ''' <summary>
    ''' The parameters are untyped, so the values pass through an Integer temporary.
    ''' </summary>
    Private Sub Swap(ByRef a, ByRef b)
        Dim Temp As Integer
        Temp = a
        a = b
        b = Temp
    End Sub

    ''' <summary>
    ''' Recomputes only the two slot flags in word slptr+1: bit 0x20000000 for any code of the first
    ''' list and bit 0x40000000 for any code of the second. Unlike CalculateSlotWidth, the first
    ''' list also includes "TD".
    ''' </summary>
    Private Sub SetInfoAndLongCodeFlags(ByVal slptr) ' From ScorePasting.cp
        Dim slcode As String, ptr As Integer

        If slptr = 0 Then Exit Sub
        If SCD(slptr + 1) = 3 Then Exit Sub

        ptr = slptr + 3
        slcode = SS(ptr)

        ClearBits(slptr + 1, &H60000000)

        While slcode <> "**"
            Select Case slcode
                Case "TS", "CL", "KS", "GD", "OB", "TP", "VO", "EX", "EM", "TD"
                    SetBits(slptr + 1, &H20000000)

                Case "HP", "PM", "OC", "PD", "TX", "VC"
                    SetBits(slptr + 1, &H40000000)
            End Select

            ptr = NextCode(ptr)
            slcode = SS(ptr)

        End While

    End Sub

    ''' <summary>
    ''' Returns the front space in f and the total slot width in w. selection is a bitmask tested
    ''' with bit number st, and bit 0 of k allows NC and TX widths to overhang into following empty
    ''' slots.
    ''' </summary>
    Private Sub CalculateSlotWidth(ByVal slptr, ByVal selection, ByVal k, ByRef f, ByRef w) ' From Rhapsody code - FindSlotwidth
        Dim slcode As String, selected As Boolean
        Dim st, endwidth, l, p, gcseen, eslot, minwidth, m As Integer
        Dim maxwidth, tw, ncseen As Integer
        Dim scoreoptions As Integer
        Dim ptr As Integer
        Dim TextString As String

        selected = False
        ' On these early exits f and w are left as the caller passed them.
        If SSSS(slptr) <> "**SL" Then Exit Sub
        If SCD(slptr + 1) = 3 Then Exit Sub

        scoreoptions = SCD(11)

        f = 0 ' short space field
        maxwidth = 0
        ' 999 marks that no code has yet limited the space after the slot.
        eslot = 999
        ptr = slptr + 3
        ncseen = 0
        gcseen = 0

        slcode = SS(ptr)

        ClearBits(slptr + 1, &H60000000)

        While slcode <> "**"
            Select Case slcode
                Case "TS", "CL", "KS", "GD", "OB", "TP", "VO", "EX", "EM"
                    SetBits(slptr + 1, &H20000000)
                Case "HP", "PM", "OC", "PD", "TX", "VC"
                    SetBits(slptr + 1, &H40000000)
            End Select
            st = Stave(ptr)

            If selection And (1 << st) Then

                selected = True ' found relevent code in selected staves

                Select Case SS(ptr)

                    Case "NC"
                        endwidth = 0
                        minwidth = 999
                        ncseen = -1
                        ' l is the summed width of following slots holding no code on this stave,
                        ' so the overhang is reduced by it: endwidth 60 with 40 of empty slots
                        ' after it needs only 20.
                        CalculateFrontBackWidths(ptr, f, endwidth, minwidth)
                        If k And 1 Then
                            l = NextSlotwidth(slptr, st, "")
                        Else
                            l = 0
                        End If
                        maxwidth = Most(maxwidth, endwidth - l)

                        ' minwidth limits eslot only when no following space was borrowed.
                        If l = 0 Then
                            eslot = Least(eslot, minwidth)
                        End If

                        maxwidth = Most(maxwidth, 16) ' needed to for TX code here

                        ' Sets the second flag when bits 0x60000 of ptr+2 are nonzero or the low 3
                        ' bits of ptr+1 are below 4.
                        If ((SCD(ptr + 2) And &H60000) Or (((SCD(ptr + 1) And 7) < 4))) <> 0 Then
                            SetBits(slptr + 1, &H40000000)
                        End If


                    Case "RS"

                        ' When bit 128 is clear, the low 3 bits of ptr+1 cap eslot (value 5 caps
                        ' it at 64) and bits 3-4 set a minimum trailing width.
                        If (SCD(ptr + 2) And 128) = 0 Then
                            Select Case SCD(ptr + 1) And 7
                                Case 3 : eslot = Least(eslot, 40)
                                Case 4 : eslot = Least(eslot, 48)
                                Case 5 : eslot = Least(eslot, 64)
                                Case 6 : eslot = Least(eslot, 80)
                                Case 7 : eslot = Least(eslot, 96)
                                Case Else : eslot = Least(eslot, 32)
                            End Select
                            Select Case (SCD(ptr + 1) >> 3) And 3
                                Case 0 : maxwidth = Most(maxwidth, 32)
                                Case 1 : maxwidth = Most(maxwidth, 56)
                                Case 2 : maxwidth = Most(maxwidth, 64)
                                Case 3 : maxwidth = Most(maxwidth, 72)
                            End Select
                        End If

                    Case "TX"

                        ' A negative word means the top bit is already set, and SetBits keeps it
                        ' set.
                        If SCD(ptr + 2) < 0 Then ' full precission

                            SetBits(ptr + 2, &H80000000)

                            TextString = GetString(ptr + 3)
                            Dim s As String = ""

                            If TextString.Length > 1 Then s = TextString.Substring(TextString.Length - 2, 2)
                            ' A trailing "__" or "--" is removed before the text is measured.
                            If (s = "__") Or (s = "--") Then TextString = TextString.Remove(TextString.Length - 2)

                            If k And 1 Then
                                l = NextSlotwidth(slptr, st, "TX")
                            Else
                                l = 0
                            End If
                            p = StringWidth(TextString + " ")
                            ' Example: p = 100 gives m = 30, so f is at least 30, -30 goes into
                            ' the upper half of ptr+1 with the lower half kept, and the trailing
                            ' width is at least 100 - 30 - 16 - l.
                            m = limit((p >> 1) - 20, 0, 40)
                            f = Most(f, m)
                            PutInteger(ptr + 1, (SCD(ptr + 1) And &HFFFF) Or (-m << 16))
                            maxwidth = Most(maxwidth, p - m - 16 - l)

                        Else
                            maxwidth = Most(maxwidth, 16)
                        End If

                    Case "KS"
                        maxwidth = Most(maxwidth, KeySigWidth(SCD(ptr + 1)))
                    Case "CL"
                        maxwidth = Most(maxwidth, 48)
                    Case "RB"
                        f = Most(f, 16)
                        maxwidth = Most(maxwidth, 32)
                    ' gcseen only matters when no NC is seen, in which case the slot is widened to
                    ' 128 after the loop.
                    Case "GC"
                        gcseen = -1
                End Select
            End If

            ' This second Select ignores the selection mask, so OB and TS on any stave count and
            ' mark the slot selected.
            Select Case SS(ptr)

                Case "OB"

                    selected = True

                    Dim TermBarAfterThisSlot As Boolean
                    ' For OB types 2, 3 and 5 the trailing width drops to 0 when the next block is
                    ' the "****" terminator.
                    TermBarAfterThisSlot = "****" = SSSS(NextSlot(slptr))

                    Select Case SCD(ptr + 1) And 15

                        Case 2, 3
                            f = Most(f, 24)
                            maxwidth = Most(maxwidth, 24)
                            If TermBarAfterThisSlot Then maxwidth = 0

                        Case 4
                            f = Most(f, 12)
                            maxwidth = Most(maxwidth, 20)

                        Case 5
                            f = Most(f, 32)
                            maxwidth = Most(maxwidth, 24)
                            If TermBarAfterThisSlot Then maxwidth = 0

                        Case 6
                            f = Most(f, 24)
                            maxwidth = Most(maxwidth, 24)

                        Case 8
                            f = Most(f, 16)
                            maxwidth = Most(maxwidth, 24)

                        Case 9
                            f = Most(f, 16)
                            maxwidth = Most(maxwidth, 48)

                        Case Else
                            f = Most(f, 8)
                            maxwidth = Most(maxwidth, 8)

                    End Select

                Case "TS"
                    selected = True
                    ' Bit 1024 of the options word SCD(11), or a barline slot, reduces a TS to 8;
                    ' otherwise either byte of ptr+1 above 9 uses the wider layout.
                    If (scoreoptions And 1024) Or IsBarline(slptr) Then
                        maxwidth = Most(maxwidth, 8) ' barline
                    ElseIf GetByte(ptr + 1, 0) > 9 Or
                        GetByte(ptr + 1, 1) > 9 Then
                        f = Most(f, 16) ' two digit
                        maxwidth = Most(maxwidth, 40)
                    Else
                        f = Most(f, 8)
                        maxwidth = Most(maxwidth, 30)
                    End If

            End Select


            ptr = NextCode(ptr)
            slcode = SS(ptr)

        End While

        If (ncseen = 0) And gcseen Then maxwidth = Most(maxwidth, 128) ' expand space after slot

        If IsBarline(slptr) Then
            f = Most(f, 8)
            maxwidth = Most(maxwidth, 8)
            selected = True
        End If

        ' expand space before if following slot is too small. Should allow for own width!

        If eslot < 999 Then maxwidth = Most(maxwidth, eslot)

        ' An unselected slot gets w = 8, which the clamp below raises to 16.
        If selected Then
            w = f + maxwidth
        Else
            f = 0
            w = 8
        End If
        If w < 16 Then w = 16
        If w > 255 Then w = 255
        ' Keeps at least 8 after the front space, e.g. f = 40 with w = 40 becomes f = 32.
        If f > w - 8 Then f = w - 8
    End Sub

    ''' <summary>
    ''' Walks the following blocks and sums Slotwidth of each slot that is empty for stave st and
    ''' code. It stops at "****" or at the first slot that is not empty, and skips blocks other than
    ''' "**SL".
    ''' </summary>
    Private Function NextSlotwidth(ByVal slptr, ByVal st, ByVal code)
        Dim w As Integer

        w = 0
        Do
            slptr = NextBlock(slptr)
            If SSSS(slptr) = "****" Then Return w
            If SSSS(slptr) = "**SL" Then
                If SlotIsEmptyOfCode(slptr, st, code) = False Then Return w
                w += Slotwidth(slptr)
            End If
        Loop

    End Function

    ''' <summary>
    ''' A slot is not empty if it is a barline, holds code on stave st, or holds a TS or OB on any
    ''' stave (-1).
    ''' </summary>
    Private Function SlotIsEmptyOfCode(ByVal slptr, ByVal st, ByVal code)
        If IsBarline(slptr) Then Return False
        If ScanSlotForCode(slptr, st, code) Then Return False
        If ScanSlotForCode(slptr, -1, "TS") Then Return False
        If ScanSlotForCode(slptr, -1, "OB") Then Return False
        Return True
    End Function


End Class
