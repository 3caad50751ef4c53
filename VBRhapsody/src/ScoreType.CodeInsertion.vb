' Adds, replaces and deletes coded entries inside the slots of the score data: time signatures,
' end barlines, tempo, volume and expression changes, voice changes, MIDI messages, trill
' definitions, text, guitar chords, hairpins, phrase marks and grace notes. Most public routines
' follow one order: check the slot or cursor pointer (beep and return False on zero), delete any
' existing code of the same kind, then for "At" open words at slot+3 with MoveData, raise the word
' at slot+1 by the same count, write a CodeByte header and payload, and finish with flag refresh
' and ExtendAndUpdate. The MIDI, trill, text and guitar chord routines work at the shared cursor
' state cptr, cst and cpos.
Partial Public Class ScoreType

    '****************************************************************************************
    '                               Time signatures

    Public Function InsertTimesig(ByVal action, ByVal timesig, ByVal slptr)
        Dim ts As Integer, n As String, tsptr As Integer, flag1 As Boolean

        If slptr = 0 Then Beep() : Return False
        ' Packs the two parts into one value, the first in the low byte and the second above it;
        ' for example 3 and 4 give 3 + (4 << 8) = 1027.
        ts = timesig(0) + (timesig(1) << 8)

        tsptr = ScanSlotForCode(slptr, -1, "TS")

        Select Case action
            Case "At"
                ' An existing TS code in the slot is overwritten in place (its data word at
                ' tsptr+1), so "At" never leaves two time signatures in one slot.
                If tsptr <> 0 Then
                    PutInteger(tsptr + 1, ts)
                    SetMicrobeatsForTimeSig(ts)

                Else
                    ' With no existing TS, a new one is only added when the scan over staves 1 to
                    ' Maxstaves finds no note, rest, clef or key in the slot; otherwise it beeps
                    ' and fails.
                    n = ScanSlotForNoteRestClefKey(slptr, 1, Maxstaves)

                    If n = "" Then
                        NewDoubletCode(slptr, 0, "TS", ts)
                        SetMicrobeatsForTimeSig(ts)

                    Else : Beep() : Return False
                    End If
                End If

            Case "Before", "After"
                ' Remembers whether the target is the cursor slot, so the cursor can be moved onto
                ' the newly inserted slot afterwards.
                flag1 = (slptr = cptr)

                ' For "After" the new slot is inserted in front of the following slot.
                If action = "After" Then slptr = NextSlot(slptr)

                ' Insertion is refused unless the score has ended, the nibble read at slptr+2 is
                ' zero, or, for "After", the slot is a barline.
                If Not EndOfScore(slptr) AndAlso GetNibble(slptr + 2, 1) <> 0 AndAlso
                 Not (IsBarline(slptr) And (action = "After")) Then
                    MsgBox("Time signatures must always be placed at the start of a bar.")
                    Return False
                End If

                ' An empty slot is created first so the TS code has a slot of its own to live in.
                InsertSlot(slptr, 0, 0)
                NewDoubletCode(slptr, 0, "TS", ts)
                SetMicrobeatsForTimeSig(ts)

                If flag1 Then cptr = slptr

            Case "Delete"
                If tsptr <> 0 Then
                    DeleteCode(slptr, tsptr)
                    ' Microbeats are recomputed from the slot's context, since no time signature
                    ' value remains to apply.
                    SetMicrobeats(slptr)

                Else : Beep() : Return False
                End If
        End Select

        ' Reached only by the successful branches; every failure returns before tidying.
        TidySlot(slptr, -1, 0)
        ExtendAndUpdate()
        Return True
    End Function

    ' ********************************************************************************************
    '                              Pageset end time sig insert ********************************************************************************************

    Public Sub InsertTimesigAtEnd(ByVal ts As Object)

        Dim sl As Integer

        ' Uses the same slot position as InsertEndBarline; no microbeat update or ExtendAndUpdate
        ' follows, unlike InsertTimesig.
        sl = SCD(12) - 1
        InsertSlot(sl, 0, 0)
        NewDoubletCode(sl, 0, "TS", ts)
        TidySlot(sl, -1, 0)

    End Sub

    ' ********************************************************************************************
    '                                   Barlines ********************************************************************************************

    Public Sub InsertEndBarline()
        Dim sl As Integer

        sl = SCD(12) - 1

        ' Unlike the time signature slot, this slot is created with &H10 in place of 0, then
        ' receives an OB code with value 3.
        InsertSlot(sl, &H10, 0)
        NewDoubletCode(sl, 0, "OB", 3)
    End Sub

    ' ********************************************************************************************
    '                                 Tempo, volume and exp changes ********************************************************************************************

    Public Function InsertTempVolExp(ByVal action, ByVal code, ByVal slptr, ByVal data, ByVal beats, ByVal flag, ByVal shiftkey)

        Dim n As Integer, ptr As Integer, st As Integer

        If slptr = 0 Then Beep() : Return False
        ' With shiftkey held, the change is stored with zero beats.
        If shiftkey Then beats = 0
        ptr = slptr
        st = 0
        ' Only a VO code is tied to the current staff, and only when flag is False; every other
        ' code is scanned and written with staff 0.
        If code = "VO" And Not flag Then st = cst
        If ptr = 0 Then Beep() : Return False

        ' Only "At" inserts; any other action apart from these two just deletes the existing code.
        If action = "Before" Or action = "After" Then
            Beep()
            Return False
        End If

        ' The existing code of this kind and staff is removed first, so "At" replaces rather than
        ' adds.
        n = ScanSlotForCode(ptr, st, code)
        DeleteCode(ptr, n)

        If action = "At" Then
            ' The new three-word code goes at the first code position: header from CodeByte with
            ' length 3, then data, then beats.
            n = ptr + 3

            MoveData(n, 3)
            Increment(ptr + 1, 3)
            PutIntegers(n, 3, CodeByte(code, st, 3), data, beats)
        End If

        SetInfoAndLongCodeFlags(ptr)
        ExtendAndUpdate()
        Return True
    End Function

    ' ********************************************************************************************
    '                                 Voice changes ********************************************************************************************

    Public Function InsertVoiceChange(ByVal action, ByVal slptr, ByVal stdata2, ByVal instrumentname) As Object

        Dim st As Integer, n As Integer, ptr As Integer, nw As Integer

        If slptr = 0 Then Beep() : Return False
        ptr = slptr
        st = cst
        n = ScanSlotForCode(ptr, st, "VC")
        DeleteCode(ptr, n)

        If action = "At" Then
            ' Shift binds looser than addition, so this is 3 + ((len + 4) >> 2); a five-character
            ' name gives 2 string words and 5 in total, an empty name 1 string word and 4 in
            ' total.
            nw = 3 + (Len(instrumentname) + 4 >> 2)
            n = ptr + 3

            MoveData(n, nw)
            Increment(ptr + 1, nw)
            PutInteger(n, CodeByte("VC", st, nw))
            '4th byte: reserved for a velocity map.
            PutInteger(n + 1, 0)
            '5th byte: initial volume.
            PutInteger(n + 2, stdata2)
            ' Zeroes byte 3 of the volume word just written, so only the lower bytes of stdata2
            ' are kept.
            PutByte(n + 2, 3, 0) '(parked volume)
            '6th byte: intrument name.
            PutString(n + 3, instrumentname)
        End If

        SetInfoAndLongCodeFlags(ptr)
        ExtendAndUpdate()
        Return True
    End Function

    ' ********************************************************************************************
    '                                 Midi messages ********************************************************************************************

    Public Function InsertMidiMessage(ByVal action As String, ByVal text As String, ByVal data As String)

        Dim str As String, b1 As Integer, b2 As Integer, b3 As Integer
        Dim n As Integer, nb As Integer

        ' Works at the cursor slot and staff rather than a passed slot pointer.
        If cptr = 0 Then Beep() : Return False
        n = ScanSlotForCode(cptr, cst, "MD")

        ' InStr is 1-based, so this keeps only the text before the first "("; "64 (mid)" becomes
        ' "64 ".
        If InStr(data, "(") > 0 Then
            data = data.Substring(0, InStr(data, "(") - 1)
        End If

        ' The first true test decides how data is turned into b1, b2 and b3; every case except
        ' comma lists clears data.
        Select Case True

            Case data = "ON"
                b1 = 127
                b2 = 0
                b3 = 0
                data = ""

            Case data = "OFF"
                b1 = 0
                b2 = 0
                b3 = 0
                data = ""

            ' Range form: b1 is the leading number, b2 the number after "-", b3 the number after
            ' "in"; "0-127 in 8" gives 0, 127 and 8.
            Case InStr(data, "-") > 0
                b1 = Val(data)
                b2 = Val(data.Substring(InStr(data, "-")))
                b3 = Val(data.Substring(InStr(data, "in") + 1))
                data = ""

            ' A single number, e.g. "64", sets only b1.
            Case InStr(data, ",") = 0
                b1 = Val(data)
                b2 = 0
                b3 = 0
                data = ""

            ' A comma list keeps data unchanged, as it is the raw byte list used for "System
            ' exclusive".
            Case Else
                b1 = 0
                b2 = 0
                b3 = 0
        End Select

        ' The old MD code is removed whatever the action, even if no new one is written below.
        DeleteCode(cptr, n)
        str = ""

        ' An unlisted text, or "System exclusive" with non-list data, leaves str empty, so the
        ' call ends up only deleting.
        Select Case text
            Case "System exclusive" : str = data

            Case "Reset system" : str = "F0,43,10,4C,00,00,7E,00,F7"

            Case "Set pitchbend parameter" : str = "F0,43,10,4C,08,0c,23,xx,F7"

            Case "Main volume" : str = "Bc,07,xx"

            Case "Stereo position" : str = "Bc,0A,xx"

            Case "Pitch bend value (7 bit)" : str = "Ec,00,xx"

            Case "Pitch bend value (14 bit)" : str = "Ec,ll,hh"

            Case "Portamento on/off" : str = "Bc,41,xx"

            Case "Portamento time" : str = "Bc,05,xx"

            Case "Legato on/off" : str = "Bc,44,xx"

            Case "Modulation value" : str = "Bc,01,xx"

            Case "Breath controller value" : str = "Bc,02,xx"

            Case "Foot pedal on/off" : str = "Bc,04,xx"

            Case "Sustain pedal on/off" : str = "Bc,40,xx"

            Case "Sostenuto pedal on/pff" : str = "Bc,42,xx"

            Case "Soft pedal on/off" : str = "Bc,43,xx"

            Case "All notes off" : str = "Bc,7B,00"

            Case "Omni mode off" : str = "Bc,7C,00"

            Case "Omni mode on" : str = "Bc,7D,00"

            Case "Poly mode off" : str = "Bc,7E,00"

            Case "Poly mode on" : str = "Bc,7F,00"


        End Select

        If action = "At" And str <> "" Then
            ' "Bc,07,xx" has 8 characters, giving (8 + 4) >> 2 = 3 string words and nb = 7.
            nb = 4 + (Len(str) + 4 >> 2)
            n = cptr + 3

            MoveData(n, nb)
            Increment(cptr + 1, nb)
            ' Layout is header, b1, b2, b3, then the byte string from n + 4.
            PutIntegers(n, 4, CodeByte("MD", cst, nb), b1, b2, b3)
            PutString(n + 4, str)
        End If

        SetInfoAndLongCodeFlags(cptr)
        ExtendAndUpdate()

        Return True

    End Function

    ' ********************************************************************************************
    '                                 Trill defintions ********************************************************************************************
    '**** contains trilldefinitions asa value 0-15, ignores st

    Public Function InsertTrillDefinitions(ByVal action, ByVal trilldefinitions)

        Dim n As Integer, ptr As Integer, m As Integer

        If cptr = 0 Then Beep() : Return False
        ptr = cptr
        ' Scanned with staff -1, so the definitions are not tied to a staff.
        n = ScanSlotForCode(ptr, -1, "TD")
        DeleteCode(ptr, n)

        If action = "At" Then
            n = ptr + 3

            ' Sixteen words are opened and filled from trilldefinitions(0) to (15), so the array
            ' needs at least 16 entries.
            MoveData(n, 16)
            Increment(ptr + 1, 16)
            For m = 0 To 15
                PutInteger(n + m, trilldefinitions(m))
            Next
        End If

        SetInfoAndLongCodeFlags(ptr)
        ExtendAndUpdate()
        Return True
    End Function

    ' ********************************************************************************************
    ' TEMPO, EXPRESSION AND VOLUME TEXT ********************************************************************************************
    'EXPRESSION, IDENTIFIER: 7 BITS, TXCODE: 8 BITS, LENGTH: 8 BITS

    Public Function InsertText(ByVal action, ByVal text, ByVal f, ByVal g)

        Dim n As Integer, nc As Integer, nb As Integer, ptr As Integer

        If cptr = 0 Then Beep() : Return False
        ' g and f are exclusive: a set g forces f off.
        If g Then f = False
        ptr = cptr
        ' Only text at the current staff and cpos is replaced; texts at other positions stay.
        n = ScanSlotForText(ptr, cst, cpos)
        nc = Len(text)
        DeleteCode(ptr, n)

        ' An empty text only deletes.
        If action = "At" And nc > 0 Then
            nb = 3 + (nc + 4 >> 2)
            n = ptr + 3
            MoveData(n, nb)
            Increment(ptr + 1, nb)
            PutInteger(n, CodeByte("TX", cst, nb))
            PutInteger(n + 1, cpos << 3)
            PutInteger(n + 2, 0)
            ' Bit 31 of the third word holds f and bit 30 holds g.
            PutBits(n + 2, &H80000000, f)
            PutBits(n + 2, 1073741824, g)
            PutString(n + 3, text)
        End If

        ' The slot is tidied only for f texts.
        If f Then TidySlot(ptr, -1, 0)
        ExtendAndUpdate()
        Return True
    End Function

    '&&********************************************************************************************
    ' GUITAR CHORDS ********************************************************************************************

    Public Function InsertGuitarChord(ByVal action, ByVal chord, ByVal chordname)

        Dim n As Integer, nb As Integer

        If cptr = 0 Then Beep() : Return False

        ' "Before" and "After" add a new slot and move the cursor onto it before the chord is
        ' written there.
        If action = "Before" Or action = "After" Then
            If action = "After" Then cptr = NextSlot(cptr)
            n = cptr : InsertSlot(n, 0, -1) : cptr = n

        Else
            n = ScanSlotForCode(cptr, cst, "GC")
            DeleteCode(cptr, n)
        End If

        ' Every action except "Delete" writes a chord, including ones not listed above.
        If action <> "Delete" Then
            nb = 3 + (Len(chordname) + 4 >> 2)
            n = cptr + 3

            MoveData(n, nb)
            Increment(cptr + 1, nb)
            ' Words are header, cpos << 3, chord value, then the name from n + 3.
            PutIntegers(n, 3, CodeByte("GC", cst, nb), cpos << 3, chord)
            PutString(n + 3, chordname)
        End If

        ExtendAndUpdate()
        Return True
    End Function

    ' ********************************************************************************************
    ' ********************************************************************************************

    Private Function FindSlot(ByVal slptr, ByVal n)
        '*** looks through n slots ingoring barlines ***

        Dim m As Integer

        ' Steps n slots forward, hopping one barline after each step; returns 0 at the score end,
        ' and the start slot unchanged when n is zero or less.
        For m = 1 To n
            slptr = NextSlot(slptr)
            If IsBarline3(slptr) Then slptr = NextSlot(slptr)

            If EndOfScore(slptr) Then Return 0
        Next m

        Return slptr
    End Function

    '********************************************************************************************
    '                          Add Hairpin cresc or dimin. end
    '********************************************************************************************

    Private Sub NewHairpin(ByVal slptr, ByVal st, ByVal code, ByVal id, ByVal pos, ByVal d)
        Dim n As Integer, nx As Integer
        Dim cdx() As Integer

        If slptr = 0 Then Exit Sub
        nx = 16

        ' The third word's upper half is 32 for "HP" and 16 otherwise.
        If code = "HP" Then nx = 32
        n = slptr + 3
        MoveData(n, 4)
        Increment(slptr + 1, 4)
        ReDim cdx(3)
        cdx(0) = CodeByte(code, st, 4)
        cdx(1) = id
        ' Position shifted by 3 fills the low 16 bits; pos 5 with "HP" gives 40 Or (32 << 16) =
        ' 2097192.
        cdx(2) = (pos << 3 And &HFFFF) Or (nx << 16)
        cdx(3) = d
        PutIntegers(n, 4, cdx)
    End Sub

    '********************************************************************************************
    '                          Add new phrase or basic unit ******************************************************************************************** 

    Private Sub NewPhraseMark(ByVal slptr, ByVal st, ByVal code, ByVal id, ByVal x1, ByVal y1, ByVal x2, ByVal y2)
        Dim n As Integer, d As Integer, cdx() As Integer, nb As Integer

        If slptr = 0 Then Exit Sub
        d = 0

        ' "PM" marks shift both x values by 32.
        If code = "PM" Then d = 32
        nb = GetByte(slptr + 2, 1)
        n = slptr + 3
        MoveData(n, 4)
        Increment(slptr + 1, 4)
        ReDim cdx(3)
        cdx(0) = CodeByte(code, st, 4)
        cdx(1) = id
        ' x goes in the upper half, y in the low 16 bits; x1 = 10, y1 = -2 on "PM" gives (42 <<
        ' 16) + 65534 = 2818046.
        cdx(2) = ((x1 + d) << 16) + (y1 And &HFFFF)
        cdx(3) = ((x2 + d) << 16) + (y2 And &HFFFF)

        PutIntegers(n, 4, cdx)

    End Sub

    ''' <summary>
    ''' Walks slots from slptr, counting slots and their widths up to and including the match, and
    ''' returns with slptr and cdptr at the first code equal to code whose next word equals id;
    ''' slptr becomes 0 when none is found.
    ''' </summary>
    Private Sub scan_for_id(ByVal code, ByVal id, ByRef slptr, ByRef cdptr, ByRef nslots, ByRef width)
        '*** returns slot ptr if id found ***

        nslots = 0
        width = 0

        Do
            cdptr = slptr + 3

            ' Only slots for which SSSS returns "**SL" are counted and searched; the start slot is
            ' always checked before the end test.
            If SSSS(slptr) = "**SL" Then
                nslots = nslots + 1
                width = width + Slotwidth(slptr)

                While SS(cdptr) <> "**"
                    If SS(cdptr) = code And SCD(cdptr + 1) = id Then Exit Sub
                    cdptr = NextCode(cdptr)
                End While
            End If

            slptr = NextSlot(slptr)
        Loop Until EndOfScore(slptr)

        slptr = 0
    End Sub

    '********************************************************************************************
    ' Grace notes ********************************************************************************************

    Private Function InsertGraceNote(ByVal action, ByVal GraceNoteFlags, ByVal slptr, ByVal st, ByVal altkey, ByVal pos)

        Dim n As Integer, m As Integer, pp As Integer, qq As Integer

        Select Case action
            Case "At"
                cluster(0) = 0
                cluster(1) = &H80000000

                'This is so the Pitch does not have any weird flag bits in it. Making it non-zero
                'will probably ensure that a semi random pitch will be chosen for the note.
                'This is copied from the program function: InsertNoteRest.

                cluster(2) = GraceNoteFlags << 8 Or 1 << 4
                ' The position is stored 32 higher, and the third word carries the grace flags
                ' from bit 8 up with bit 4 set.
                cluster(3) = pos + 32
                Insert_cluster("At", slptr, st, cluster, True)

                '*** Grace note delete section.

            Case "Delete" : FindNearestNote(slptr, st, altkey, pos)
                'NB. FindNearestNote will only accept starting points at the beginning
                'of a slot (the pointer is set to .p1 if p1<>0 else .p2 is displayed.

                'So to cover for this possibility we need to do the following ....

                If SND.p1 = 0 Then SND.p1 = SND.p2

                If SND.p1 = 0 Then Beep() : Return False
                ' At SND.p1 + 3 the low nibble qq and the next nibble pp (the grace count) are
                ' read; no graces means nothing to delete.
                qq = SCD(SND.p1 + 3) And &HF : pp = SCD(SND.p1 + 3) >> 4 And &HF

                If pp = 0 Then Beep() : Return False

                ' A code holding a single grace and nothing else is removed whole.
                If qq = 0 And pp = 1 Then
                    DeleteCode(slptr, SND.p1)

                Else
                    n = SND.p1 + 4 + qq
                    m = 0

                    ' Searches at most pp grace words after the qq words for one at pos.
                    While GetPos(n) <> pos And m < pp
                        n = n + 1
                        m = m + 1
                    End While

                    If m = pp Then Beep() : Return False
                    'return false if no grace note to delete (shouldn't occur)

                    MoveData(n, -1)
                    Increment(slptr + 1, -1)
                    ' Adding &HFF000000 wraps around to subtract 1 << 24, lowering the top byte of
                    ' the code's first word by one.
                    Increment(SND.p1, &HFF000000)
                    pp = pp - 1
                    ' Writes the new count into bits 4 to 7; pp 3 becomes 2 and stores 32.
                    PutBits(SND.p1 + 3, 240, pp << 4)

                End If

        End Select

        ' Both grace note branches tidy the slot before returning True.
        TidySlot(slptr, -1, 0)
        Return True
    End Function
End Class
