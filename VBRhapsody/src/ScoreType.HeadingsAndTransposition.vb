' Edits score data that is read and written by integer position: it rebuilds the **HD heading
' block from the header fields or from saved settings, resizes a stored font name, and transposes
' notes, key signatures and guitar chords. Both heading writers find the first **HD or **SL block,
' remove an existing **HD, insert a new three-word header and then insert each entry right after
' it, adding the entry's size to the header's length word. Transposing a score or stave first
' makes sure a key signature follows each clef; TransposeBlock then walks the slots in order,
' tracking clef, key and accidental state per stave so each note is transposed in the context in
' force at that point. Smaller helpers turn note lengths into value codes, find where a note fits
' among a chord's positions and respell a note enharmonically.
Partial Public Class ScoreType

    Private Function GetExactNoteValue(ByVal Length)
        Dim n As Integer, spacing As Integer
        Select Case Length
            ' Lengths 256 down to 16 are matched first and get fixed codes; none of them fits the
            ' 768-based pattern below.
            Case 256 : Return (8998)
            Case 128 : Return (8997)
            Case 64 : Return (8996)
            Case 32 : Return (8995)
            Case 16 : Return (8994)
        End Select
        n = 7
        spacing = 768
        ' Halves spacing from 768 until it is no larger than Length, lowering n each time. For
        ' example, Length 288 stops at spacing 192 with n = 5.
        Do While spacing > Length
            n = n - 1
            spacing = spacing >> 1
        Loop
        If Length = spacing Then Return (n)
        ' Dotted values add 8, double-dotted add 16 and triple-dotted add 24. Length 288 is 192 +
        ' 96, so it returns 13; any other length returns -1.
        If Length = (spacing + (spacing >> 1)) Then Return (n + 8)
        If Length = (spacing + (spacing >> 1) + (spacing >> 2)) Then Return (n + 16)
        If Length = (spacing + (spacing >> 1) + (spacing >> 2) + (spacing >> 3)) Then Return (n + 24)
        Return (-1)
    End Function


    Private Function findq(ByVal cdptr, ByVal pos)
        Dim maxq As Integer, q As Integer, m As Integer
        ' The low nibble of the word at cdptr+3 is the number of entries to scan; entries start at
        ' cdptr+4 and are assumed to be in ascending position order.
        maxq = SCD(cdptr + 3) And 15
        m = 1
        q = cdptr + 4
        pos = pos And 63
        Do
            ' Returns 0 when a note already sits at this position, otherwise the first entry with
            ' a higher position, or the word after the last entry scanned.
            If GetPos(q) = pos Then Return (0)
            If GetPos(q) > pos Then Return (q)
            m = m + 1
            q = q + 1
        Loop Until m > maxq
        Return (q)
    End Function

    Private Function enharmonic(ByVal n)
        Dim newkey As Integer, newacc As Integer, st As Integer
        Dim p As Integer, k As Integer
        ' Takes the clef and key for the current stave at the cursor; 255 means none set, so key
        ' falls back to 8 and clef to 0.
        ScanScoreUpto(cptr, cst, 0) : st = clef(cst) : k = key(0, cst)
        k = k And 255 : If k = 255 Then k = 8
        st = st And 255 : If st = 255 Then st = 0
        newkey = n And 63 : newacc = (n >> 8) And 7
        ' Accidental codes 6 and 7 are treated as 1 and 2.
        If newacc > 5 Then newacc = newacc - 5
        ' p is the note's step within the seven-step cycle, relative to the clef; adding 70 keeps
        ' Mod from going negative for low positions.
        p = (((newkey - ClefOffset(st)) + 70) Mod 7)
        ' With no written accidental, the key's shift for that step is used, and -1 from
        ' Mastershift counts as 2.
        If newacc = 0 Then newacc = Mastershift(k, p) : If newacc = -1 Then newacc = 2
        If newacc = 3 Then newacc = 0
        ' Moves the note one position up or down and picks the accidental that keeps the pitch.
        ' Steps 0 and 3 with code 0 go down with code 1, and steps 2 and 6 with code 0 go up with
        ' code 2.
        Select Case newacc
            Case 0
                Select Case p
                    Case 0, 3 : newkey = newkey - 1 : newacc = 1
                    Case 2, 6 : newkey = newkey + 1 : newacc = 2
                End Select
            Case 1
                Select Case p
                    Case 2, 6 : newkey = newkey + 1 : newacc = 0
                    Case Else : newkey = newkey + 1 : newacc = 2
                End Select
            Case 2
                Select Case p
                    Case 0, 3 : newkey = newkey - 1 : newacc = 0
                    Case Else : newkey = newkey - 1 : newacc = 1
                End Select
        End Select
        ' Looks up what the key gives at the new position, so that only an accidental the key does
        ' not already supply is stored.
        p = Mastershift(k, ((newkey - ClefOffset(st)) + 70) Mod 7) : If p = -1 Then p = 2
        ' A code of 0 where the key shifts the step must be stored as 3, or the key's shift would
        ' apply; a code equal to the key's shift is dropped to 0.
        If newacc = 0 And p > 0 Then newacc = 3
        If newacc = p Then newacc = 0
        ' The mask clears bits 0–5 and 8–10 of n, so all other fields pass through unchanged.
        Return ((n And -1856) Or (newacc << 8) Or newkey)
    End Function

    Public Sub SetHeadings()
        ' Look for first occurance of **SL or **HD.
        '   If **HD then remove it.
        ' Insert a new **HD in its place.
        ' For each text header which is not "" code it in the form TL, HD, FT, PN or SG.
        '   Its value becomes 6 + (FontNameLength + 4)>>2 + (TextLen + 4)>>2
        ' Adjust the **HD counter.
        Dim hp As Integer, slen As Integer, st As Integer = 0, ptr As Integer, c As String = "", n As String, i As Integer, j As Integer
        hp = 4
        Do
            hp = NextBlock(hp)
        Loop Until SSSS(hp) = "**HD" Or SSSS(hp) = "**SL"
        ' An existing **HD is removed by its own length, taken from the low nibble of its second
        ' word.
        If SSSS(hp) = "**HD" Then MoveData(hp, (-GetNibble(hp + 1, 0)))
        ' The new **HD starts as a three-word header (code, length 3, zero); each entry added
        ' below raises the length word.
        MoveData(hp, 3) : PutInteger(hp, CodeNumber("**HD")) : PutInteger(hp + 1, 3) : PutInteger(hp + 2, 0)
        For j = 1 To 8
            Select Case j
                Case 1, 2, 3, 4 : c = "TL" : st = j - 1
                Case 5 : c = "HD" : st = 0
                Case 6 : c = "FT" : st = 0
                Case 7 : c = "PN" : st = 0
                Case 8 : c = "SG" : st = 0
            End Select
            If HeaderText(j) <> "" Then
                n = HeaderFont(j).Name & "." & HeaderFont(j).Style.ToString : i = HeaderFont(j).Size
                ' Size in words: 4 integers, then each string packed four characters per word plus
                ' one. For example, font "Arial.Bold" (10 chars) gives 3 and text "Sonata" (6
                ' chars) gives 2, so slen = 11.
                slen = 6 + (Len(n) + 4 >> 2) + (Len(HeaderText(j)) + 4 >> 2)
                ' Each entry goes directly after the header, so entries end up in reverse order of
                ' j.
                ptr = hp + 3
                MoveData(ptr, slen) : Increment(hp + 1, slen)
                ' The code word holds the type (TL for the four titles with subtype 0–3), the
                ' subtype and the size. It is followed by the position, the point size and 0, then
                ' the font name; SCD(ptr) is used to step past that string to where the text goes.
                PutIntegers(ptr, 4, CodeByte(c, st, slen), HeaderPos(j), i, 0) : ptr += 4 : PutOffsetString(ptr, n) : ptr += SCD(ptr)
                PutOffsetString(ptr, HeaderText(j))
            End If
        Next j
        ExtendAndUpdate()
    End Sub

    Public Sub SetDefaultHeadings()
        Dim slen As Integer, hp As Integer, st As Integer = 0, ptr As Integer, c As String = "", n As String = ""
        Dim hpos As Integer = 0, j As Integer
        Dim psize As Integer
        hp = 4
        Do
            hp = NextBlock(hp)
        Loop Until SSSS(hp) = "**HD" Or SSSS(hp) = "**SL"
        If SSSS(hp) = "**HD" Then MoveData(hp, (-GetNibble(hp + 1, 0)))
        MoveData(hp, 3) : PutInteger(hp, CodeNumber("**HD")) : PutInteger(hp + 1, 3) : PutInteger(hp + 2, 0)
        For j = 1 To 8
            ' All header texts are cleared except slot 7, which gets the saved page-number text.
            If j = 7 Then HeaderText(j) = My.Settings.PageNoText Else HeaderText(j) = ""
            Select Case j
                Case 1 : c = "TL" : st = j - 1 : n = My.Settings.Font1.Name & "." & My.Settings.Font1.Style.ToString : psize = My.Settings.Font1.Size : hpos = My.Settings.Hpos1
                Case 2 : c = "TL" : st = j - 1 : n = My.Settings.Font2.Name & "." & My.Settings.Font2.Style.ToString : psize = My.Settings.Font2.Size : hpos = My.Settings.Hpos2
                Case 3 : c = "TL" : st = j - 1 : n = My.Settings.Font3.Name & "." & My.Settings.Font3.Style.ToString : psize = My.Settings.Font3.Size : hpos = My.Settings.Hpos3
                Case 4 : c = "TL" : st = j - 1 : n = My.Settings.Font4.Name & "." & My.Settings.Font4.Style.ToString : psize = My.Settings.Font4.Size : hpos = My.Settings.Hpos4
                Case 5 : c = "HD" : st = 0 : n = My.Settings.Font5.Name & "." & My.Settings.Font5.Style.ToString : psize = My.Settings.Font5.Size : hpos = My.Settings.Hpos5
                Case 6 : c = "FT" : st = 0 : n = My.Settings.Font6.Name & "." & My.Settings.Font6.Style.ToString : psize = My.Settings.Font6.Size : hpos = My.Settings.Hpos6
                Case 7 : c = "PN" : st = 0 : n = My.Settings.Font7.Name & "." & My.Settings.Font7.Style.ToString : psize = My.Settings.Font7.Size : hpos = My.Settings.Hpos7
                Case 8 : c = "SG" : st = 0 : n = My.Settings.Font8.Name & "." & My.Settings.Font8.Style.ToString : psize = My.Settings.Font8.Size : hpos = 0
            End Select
            ' Unlike SetHeadings, every slot is written even with empty text, and an empty string
            ' still takes one word.
            slen = 6 + (Len(n) + 4 >> 2) + (Len(HeaderText(j)) + 4 >> 2)
            ptr = hp + 3
            MoveData(ptr, slen) : Increment(hp + 1, slen)
            PutIntegers(ptr, 4, CodeByte(c, st, slen), hpos, psize, 0) : ptr += 4 : PutOffsetString(ptr, n) : ptr += SCD(ptr)
            PutOffsetString(ptr, HeaderText(j))
        Next j
    End Sub

    Public Sub InsertFont(ByVal n, ByVal text)
        Dim st As Integer, slen As Integer, c As Integer
        st = 4 : c = st + 2
        ' From word 6 it always steps over one length-prefixed item, plus one more for each of n >
        ' 1 and n > 2. So n = 1, 2, 3 picks the second, third or fourth item.
        c = c + SCD(c)
        If n > 1 Then c = c + SCD(c)
        If n > 2 Then c = c + SCD(c)
        ' slen is the new size minus the old one and may be negative. For example, "Times" needs 1
        ' + 2 = 3 words, so replacing a 4-word item shrinks the data by 1.
        slen = 1 + (Len(text) + 4 >> 2) - SCD(c)

        ' The block's length word at position 5 is adjusted by the same amount.
        MoveData(c, slen) : Increment(st + 1, slen)
        PutOffsetString(c, text)
    End Sub

    Public Sub TransposeScore(ByVal interval)
        Dim j As Integer
        ' SCD(7) is used as the stave count; each stave gets a key signature before the whole
        ' score is transposed with keys.
        For j = 1 To SCD(7)
            CheckForKeysig(j)
        Next j
        TransposeBlock(-1, -1, -1, -1, interval, True, -1)
    End Sub
    Public Sub TransposeStave(ByVal st, ByVal interval)
        CheckForKeysig(st)
        TransposeBlock(-1, -1, st, st, interval, True, -1)
    End Sub
    Public Sub ChangeTransposeInterval(ByVal i)
        Dim ptr As Integer, j As Integer
        ptr = 4
        For j = 1 To cst
            ptr = NextBlock(ptr)
        Next j
        ' Only the low 7 bits of byte 1 are shifted by i, and the top bit is kept. For example,
        ' byte 131 with i = 2 gives 3 + 2 = 5, Or 128 = 133.
        i = (GetByte(ptr + 3, 1) And 127) + i Or (GetByte(ptr + 3, 1) And 128)
        PutByte(ptr + 3, 1, i)
    End Sub

    Private Sub CheckForKeysig(ByVal st)
        Dim first As Integer, ptr As Integer, reslt As Integer
        If st < 0 Then st = cst      ' -1 = current stave
        ptr = 4 : reslt = 0
        Do
            ' Looks for a slot with a clef on this stave and then checks the slot after it for a
            ' key signature.
            ptr = NextSlot(ptr) : first = ScanSlotForCode(ptr, st, "CL")
            If first Then
                ptr = NextSlot(ptr) : reslt = ScanSlotForCode(ptr, st, "KS")
                If reslt = 0 Then
                    ' If that slot already holds a code for the stave, or a TS on stave 0, an
                    ' empty slot is inserted first so the new KS sits between the clef and that
                    ' content.
                    reslt = ScanSlotForCode(ptr, st, "") : If reslt = 0 Then reslt = ScanSlotForCode(ptr, 0, "TS")
                    If reslt Then InsertSlot(ptr, 0, -1)
                    ' The new key signature has value 8, which shifts to 0 in TransposeBlock's key
                    ' arithmetic.
                    NewDoubletCode(ptr, st, "KS", 8)
                End If
            End If
        Loop Until reslt Or EndOfScore(ptr)
    End Sub

    Public Sub TransposeBlock(ByVal sptr, ByVal eptr, ByVal sst, ByVal est, ByVal interval, ByVal withkeys, ByVal newkey)
        Dim st As Integer, ptr As Integer, j As Integer, k As String, cdptr As Integer
        Dim gckey As Integer = 0, gctype As Integer = 0, basekey As Integer, nlow As Integer, nhigh As Integer, w As Integer

        ' This routine transposes a given stave in the block from ptr1 to ptr2.
        ' If st is -1 then do all staves.
        ' Then modifies the pitch of all notes.
        ' Must keep track of clef and keys and set accidentals from them.
        If sptr = 0 Then Exit Sub
        ' -1 means the whole score or all staves; -2 means the current stave. A start of 0 does
        ' nothing.
        If sptr = -1 Then sptr = 4
        If eptr = -1 Then eptr = SCD(12) - 1
        If sst = -1 Then sst = 1
        If est = -1 Then est = SCD(7)
        If sst = -2 Then sst = cst
        If est = -2 Then est = cst

        ' Sets clef and key state as it stands at sptr, so slots before the block still set the
        ' starting context.
        PickupClefkey(4, sptr)

        If newkey = -1 Then
            For j = sst To est
                key(1, j) = key(0, j)
            Next j
        Else
            For j = sst To est
                key(1, j) = key(0, j)
                key(0, j) = newkey
            Next j
        End If
        ResetAccshifts(sst, est)
        MDIWindow.ProgressBar1.Show() : MDIWindow.ProgressBar1.Value = 0 : MDIWindow.Cursor = Cursors.WaitCursor
        ptr = sptr
        Do While Not EndOfScore(ptr) And ptr <= eptr
            ' Progress runs from 0 to 100 over the pointer range. Application.DoEvents lets the
            ' window repaint during long scores.
            If eptr > sptr Then MDIWindow.ProgressBar1.Value = (100 * (ptr - sptr)) / (eptr - sptr)
            Application.DoEvents()
            If SSSS(ptr) = "**SL" Then
                ' Accidental shifts last only until a barline.
                If IsBarline(ptr) Then ResetAccshifts(sst, est)
                ' ok now scan along for keys and NC's and do them.
                cdptr = ptr + 3
                Do While Not EndOfCodes(cdptr)
                    k = SS(cdptr)
                    If k = "CL" Then
                        st = GetByte(cdptr, 2) : clef(st) = GetByte(cdptr + 1, 0)
                        ResetAccshift(0, st) : ResetAccshift(1, st)
                    ElseIf k = "KS" Then
                        st = GetByte(cdptr, 2) : key(0, st) = GetByte(cdptr + 1, 0)
                        If st >= sst And st <= est And withkeys Then
                            ' Moves the key onto a 0–11 cycle and adds 7 per interval step; 1200
                            ' keeps the Mod non-negative. For example, with key 8 and interval 2:
                            ' (8+4) Mod 12 = 0, then 14 Mod 12 = 2, and adding 8 gives 10.
                            basekey = ((key(0, st) And 255) + 4) Mod 12
                            basekey = (basekey + (7 * interval) + 1200) Mod 12  'this is temporary to convert minus to maybe plus key
                            ' But some scores are written with flat based keys. Best convert minus to flat so as to have one minus
                            ' then we can Mod(-1) -> Mod(11) & +1200 to convert it back to flat. without this if we convert to plus it
                            ' won't convert to a flat from a plus.
                            basekey = basekey + 8            ' then convert to encoding (ie Bb on negative scale effectively).
                            ' After adding 8 the values are 8–19; subtracting 12 above 13 puts
                            ' them in the range 2–13. Only the low byte of the code's word is
                            ' replaced.
                            If basekey > 13 Then basekey = basekey - 12
                            PutInteger(cdptr + 1, basekey Or (SCD(cdptr + 1) And (-256)))
                            key(1, st) = basekey
                        Else
                            key(1, st) = key(0, st)
                        End If
                        ResetAccshift(0, st) : ResetAccshift(1, st)
                    ElseIf k = "NC" Then
                        st = GetByte(cdptr, 2)
                        If st >= sst And st <= est Then
                            ' The low and next nibbles give two note counts, and every note in
                            ' both is transposed.
                            nlow = SCD(cdptr + 3) And 15 : nhigh = SCD(cdptr + 3) >> 4 And 15
                            For w = 1 To nlow + nhigh
                                If withkeys Then
                                    TransposeNoteInKey(cdptr, st, w, interval)
                                Else
                                    TransposeNoteChromatic(cdptr, st, w, interval)
                                End If
                            Next w
                        End If
                    ElseIf k = "GC" Then
                        st = GetByte(cdptr, 2)
                        If st >= sst And st <= est Then
                            GetGchordKeyType(SCD(cdptr + 2), gckey, gctype)
                            If gckey > -1 Then
                                ' The chord root moves like the key, by 7 per interval step Mod
                                ' 12.
                                gckey = (gckey + (7 * interval) + 1200) Mod 12
                                PutInteger(cdptr + 2, GuitarChords(gckey, gctype))
                                ' j is the extra words the new chord name needs beyond the size in
                                ' byte 3 of the code word. The slot length and that byte both grow
                                ' by j, and eptr is extended so the block end still covers the
                                ' same music; when the name is no longer, nothing is moved.
                                j = 3 + (Len(GuitarChordNames(gckey, gctype)) + 4 >> 2) - GetByte(cdptr, 3)
                                If j > 0 Then MoveData(cdptr + 3, j) : Increment(ptr + 1, j) : Increment(cdptr, j << 24) : eptr += j
                                PutString(cdptr + 3, GuitarChordNames(gckey, gctype))
                            End If
                        End If
                    End If
                    cdptr = NextCode(cdptr)
                Loop
                ' TidySlot is applied to every **SL slot visited once its codes have all been
                ' handled.
                TidySlot(ptr, -1, 0)
            End If
            ptr = NextSlot(ptr)
        Loop
        MDIWindow.Cursor = Cursors.Default : MDIWindow.ProgressBar1.Hide()
        ExtendAndUpdate()
    End Sub

End Class
