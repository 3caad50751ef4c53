Partial Public Class MDIWindow
    Dim nevents As Integer   ' MeventData entries in use, the chain's terminator included
    Dim lastevent As Integer ' the entry inserted last, where the next search starts when it can

    ''' <summary>
    ''' Plays Score(PScNo) from its cursor to the end. Slots before the cursor are walked silently
    ''' so clefs, keys, tempo, volume and the rest are in force at the cursor. The events are
    ''' collected in MeventData first, then sent in time order, sleeping between them.
    ''' </summary>
    Public Sub PlayScore()
        Dim sc As ScoreType = Score(PScNo)
        Dim nst As Integer = sc.SCD(7)
        Dim st, i, v, p As Integer
        Dim key(nst) As Integer
        ReDim stdata(nst), dynamic(nst), notepitch(nst), pitchbent(nst), clef(nst), staveint(nst)
        ReDim qaccshift(nst, 63), pitchmap(nst, 127), trills(15)
        clefoffset = New Integer() {0, 26, 32, 33, 34, 38, 26, 28, 30, 36} ' ScoreType.ClefOffset
        accshift = New Integer() {0, 1, -1, 0, 2, -2, 1, -1}                ' ScoreType.AccShift
        ResetEvents()
        Dim STD As New StaveData
        ReDim STD.stpitchmap(31)
        For st = 1 To nst
            STD = sc.GetStaveData(STD, st)
            stdata(st) = sc.GetStaveData1(st)
            staveint(st) = stdata(st) >> 8
            For i = 0 To 127
                pitchmap(st, i) = (STD.stpitchmap(i >> 2) >> (8 * (i And 3))) And &HFF
            Next
            dynamic(st) = 9 ' mf until a VO code says otherwise
            clef(st) = 1
            key(st) = 8
            ResetAccidentals(st, 8)
            QueueProgram(st, STD.stdata2, 0)
        Next
        sc.ScanScoreForTrillDefinitions(trills)
        playopt = My.Settings.PlayingOptions
        emphasis = 0 : plbeat = 4 : compound = False
        BarBeat = 0 : ThisBeat = 0 : SlotBeat = 0
        saving_midi = False
        Dim microbeats As Integer = 384
        Dim firstslot As Integer = sc.NextSlot(4)
        Dim startptr As Integer = sc.cptr
        Dim sounding, jumped, secondpass, jumpedback, fine As Boolean
        Dim jumpto As Integer
        Dim taken As New List(Of Integer) ' end repeats and D.C./D.S. already obeyed
        repeat_ptr = 0 : repeatbar_ptr = 0 : repeatbar_ptr1 = 0 : segno_ptr = 0
        Dim undowas As Boolean = IgnoreUNDO
        IgnoreUNDO = True
        Try
            psptr = firstslot
            Do Until sc.EndOfScore(psptr) Or fine
                sounding = sounding Or (psptr >= startptr)
                If sc.IsBarline(psptr) Then
                    ' The barline holds the length of the bar it ends (GetScoreInfo); a jump lands
                    ' on a barline whose bar is already counted.
                    v = sc.GetNibble(psptr + 2, 1)
                    If Not jumped Then BarBeat += If(v > 0, v, microbeats)
                    ThisBeat = 0
                    For st = 1 To nst : ResetAccidentals(st, key(st)) : Next
                    Select Case (sc.SCD(psptr + 1) >> 16) And 7
                        Case 2 ' first-time bar: on the second pass go on at the second-time bar
                            repeatbar_ptr = psptr
                            If secondpass Then
                                p = sc.NextSlot(psptr)
                                Do Until sc.EndOfScore(p) OrElse (sc.IsBarline(p) And ((sc.SCD(p + 1) >> 16) And 7) = 3)
                                    p = sc.NextSlot(p)
                                Loop
                                If Not sc.EndOfScore(p) Then
                                    psptr = p : jumped = True : Continue Do
                                End If
                            End If
                        Case 3
                            repeatbar_ptr1 = psptr : secondpass = False
                    End Select
                Else
                    ThisBeat = sc.GetNibble(psptr + 2, 1)
                End If
                jumped = False
                SlotBeat = BarBeat + ThisBeat
                pbx = psptr
                jumpto = 0
                pptr = psptr + 3
                Do Until sc.EndOfCodes(pptr)
                    st = sc.Stave(pptr)
                    v = sc.SCD(pptr + 1)
                    Select Case sc.SS(pptr)
                        Case "NC"
                            If sounding And (PlaySoloStave = 0 Or st = PlaySoloStave) Then PlayNotecluster()
                        Case "TS"
                            Dim unit As Integer = Math.Max((v >> 8) And 255, 1)
                            microbeats = 384 * (v And 255) \ unit
                            plbeat = unit
                            compound = ((v And 255) = 6) Or ((v And 255) = 9)
                        Case "TP" ' pseudo-status &H10 with the tempo in bits 8-23, as LoadMidiData reads it
                            InsertMIDIEvent(SlotBeat, 0, New Byte() {0, &H10, v And &HFF, (v >> 8) And &HFF})
                        Case "VO"
                            For i = 0 To nst
                                If st = 0 Or st = i Then dynamic(i) = v
                            Next
                        Case "EM"
                            emphasis = v
                        Case "CL"
                            clef(st) = v And &HFF
                        Case "KS"
                            key(st) = v And &HFF
                            ResetAccidentals(st, key(st))
                        Case "TD"
                            For i = 1 To 14 : trills(i) = sc.SCD(pptr + i) : Next
                            If sc.GetByte(pptr, 3) = 16 Then trills(15) = sc.SCD(pptr + 15)
                        Case "VC"
                            QueueProgram(st, sc.SCD(pptr + 2), SlotBeat)
                        Case "OB"
                            If v = 4 Then repeat_ptr = psptr
                            If v = 5 And sounding Then
                                If taken.Contains(psptr) Then
                                    secondpass = False
                                    repeat_ptr = psptr ' a later end repeat without a start goes back here
                                Else
                                    taken.Add(psptr)
                                    jumpto = If(repeat_ptr > 0, repeat_ptr, firstslot)
                                    secondpass = True
                                End If
                            End If
                        Case "GD" ' 2 segno, 4/5 D.C., 6/7 D.S., 8 Fine; each jump is taken once
                            v = sc.SCD(pptr + 2)
                            If v = 2 Then segno_ptr = psptr
                            If sounding And Not taken.Contains(psptr) And ((v = 4 Or v = 5) Or ((v = 6 Or v = 7) And segno_ptr > 0)) Then
                                taken.Add(psptr)
                                jumpto = If(v < 6, firstslot, segno_ptr)
                                jumpedback = True
                            End If
                            If v = 8 And jumpedback Then fine = True
                    End Select
                    pptr = sc.NextCode(pptr)
                Loop
                If jumpto > 0 Then
                    psptr = jumpto : jumped = True
                Else
                    psptr = sc.NextSlot(psptr)
                End If
            Loop
            For st = 1 To nst
                If pitchbent(st) Then BendPitch(st, SlotBeat, 0)
            Next
        Finally
            ' Clear any absorbed-cluster mark PlayNotecluster left on a cluster it never reached.
            p = firstslot
            Do Until sc.EndOfScore(p)
                pptr = p + 3
                Do Until sc.EndOfCodes(pptr)
                    If sc.SS(pptr) = "NC" AndAlso sc.SCD(pptr + 1) < 0 Then sc.ClearBits(pptr + 1, &H80000000)
                    pptr = sc.NextCode(pptr)
                Loop
                p = sc.NextSlot(p)
            Loop
            IgnoreUNDO = undowas
            psptr = 0 : repeat_ptr = 0 : repeatbar_ptr = 0 : repeatbar_ptr1 = 0 : segno_ptr = 0
        End Try
        SendEvents()
    End Sub

    ''' <summary>
    ''' Sets the key's shift at every stave position, as ScoreType's ResetAccshift and Mastershift
    ''' do, but unbiased. Key 8 is no key; 9 adds F sharp, 7 B flat.
    ''' </summary>
    Private Sub ResetAccidentals(ByVal st As Integer, ByVal k As Integer)
        Dim n As Integer
        For i As Integer = 0 To 63
            n = 2 * ((i - clefoffset(clef(st)) + 70) Mod 7) + 2
            If n > 6 Then n -= 7
            qaccshift(st, i) = If(k <= n, -1, If(k <= n + 7, 0, 1))
        Next
    End Sub

    ''' <summary>
    ''' Queues bank select and program change for stave st from a stdata2 word, as SendPCNow
    ''' sends them.
    ''' </summary>
    Private Sub QueueProgram(ByVal st As Integer, ByVal stdata2 As Integer, ByVal beat As Integer)
        Dim port As Byte = (stdata(st) >> 28) And 3
        For Each msg As Integer In ProgramChange(stdata(st), stdata2)
            InsertMIDIEvent(beat, 0, New Byte() {port, msg And &HFF, (msg >> 8) And &HFF, (msg >> 16) And &HFF})
        Next
    End Sub

    Private Sub ResetEvents()
        ReDim MeventData(255)
        MeventData(0).ptr = -1
        nevents = 1
        lastevent = 0
    End Sub

    ''' <summary>
    ''' Adds an event to the MeventData chain, which runs from entry 0 in time order through .ptr
    ''' and ends at an entry whose .ptr is negative. Events of equal time keep their insertion
    ''' order. .data is status | data1 &lt;&lt; 8 | data2 &lt;&lt; 16 | port &lt;&lt; 24, and
    ''' .stave holds pbx. The bytes are copied now, since SoundNote reuses its array.
    ''' </summary>
    Private Sub InsertMIDIEvent(ByVal beat As Integer, ByVal pbx As Integer, ByVal midievent() As Byte)
        Dim data As Integer = midievent(1) Or (CInt(midievent(2)) << 8) Or (CInt(midievent(3)) << 16) Or (CInt(midievent(0)) << 24)
        If nevents > MeventData.GetUpperBound(0) Then ReDim Preserve MeventData(2 * nevents)
        Dim k As Integer = nevents
        Dim prev As Integer = -1
        Dim n As Integer = 0
        nevents += 1
        If MeventData(lastevent).ptr >= 0 AndAlso MeventData(lastevent).time <= beat Then
            prev = lastevent
            n = MeventData(prev).ptr
        End If
        Do While MeventData(n).ptr >= 0 AndAlso MeventData(n).time <= beat
            prev = n
            n = MeventData(n).ptr
        Loop
        If prev < 0 Then
            ' A new first event: entry 0 must stay the head, so its old content moves to k.
            MeventData(k) = MeventData(0)
            prev = k : k = 0
        End If
        MeventData(k).ptr = If(k = 0, prev, MeventData(prev).ptr)
        If k > 0 Then MeventData(prev).ptr = k
        MeventData(k).time = beat
        MeventData(k).stave = pbx
        MeventData(k).data = data
        lastevent = k
    End Sub

    ''' <summary>
    ''' Sends the chain's channel messages to MIDIOutDevice(MIDIDeviceMap(port)), each at its time:
    ''' a tick lasts 625/tempo ms (GetScoreInfo), scaled by PlayingSpeed. The clock starts at the
    ''' first note-on; anything earlier goes out at once.
    ''' </summary>
    Private Sub SendEvents()
        Dim tempo As Double = 120
        Dim speed As Integer = My.Settings.PlayingSpeed
        If speed <= 0 Then speed = 100
        Dim ms, t0 As Double
        Dim started As Boolean = False
        Dim clock As New Stopwatch
        Dim n As Integer = 0
        Dim lasttime As Integer = MeventData(0).time
        Do While MeventData(n).ptr >= 0
            Dim ev As MEVENT = MeventData(n)
            ms += CDbl(ev.time - lasttime) * 62500 / (tempo * speed)
            lasttime = ev.time
            If (ev.data And &HF0) = &H10 Then
                tempo = Math.Max((ev.data >> 8) And &HFFFF, 1)
            ElseIf (ev.data And &H80) <> 0 Then
                If Not started And (ev.data And &HF0) = &H90 Then
                    started = True : t0 = ms : clock.Start()
                End If
                If started Then
                    Dim wait As Integer = CInt(ms - t0 - clock.Elapsed.TotalMilliseconds)
                    If wait > 0 Then Threading.Thread.Sleep(wait)
                End If
                MIDIOutDevice(MIDIDeviceMap((ev.data >> 24) And 3)).SendMsg(ev.data And &HFFFFFF)
            End If
            n = ev.ptr
        Loop
    End Sub

    ''' <summary>
    ''' Trill or tremolo on the chord's last main note: strokes through SoundNote over plength,
    ''' trills(qstring)'s high byte strokes a crotchet (8 by default, 12 ticks each). Tremolo codes
    ''' 8-14 repeat the note; ornaments 16-24, past the end of trills(), alternate it with the
    ''' note a step above at 8 a crotchet. Code 15 is the tie join and plays plain.
    ''' </summary>
    Private Sub PlayTrill(ByVal notebeat, ByVal qstring, ByVal value, ByVal nn, ByVal rpl, ByVal ld, ByVal rpt, ByVal rptd, ByVal plength)
        Dim st As Integer = Score(PScNo).Stave(pptr)
        If qstring = 15 Then SoundNote(st, notebeat, plength, nn, ld) : Exit Sub
        Dim rate As Integer = 8
        Dim other As Integer = nn
        If qstring < 15 Then
            rate = (trills(qstring) >> 8) And &HFF
        Else
            other = CalcPitch(st, Math.Min((value And &H3F) + 1, 63))
        End If
        Dim stroke As Integer = Math.Max(96 \ Math.Max(rate, 1), 1)
        Dim t As Integer = 0
        Dim up As Boolean = False
        Do While t < plength
            SoundNote(st, notebeat + t, Math.Min(stroke, plength - t), If(up, other, nn), ld)
            up = Not up
            t += stroke
        Loop
    End Sub

    ''' <summary>
    ''' Glissando from this note to the next note on the same stave: the pitch is bent one
    ''' semitone at a time (BendPitch, at most 15), evenly over plength, reaching the next note's
    ''' pitch before it starts. That next cluster resets the bend.
    ''' </summary>
    Private Sub PlayGliss(ByVal notebeat, ByVal value, ByVal ld, ByVal rptd, ByVal plength)
        Dim sc As ScoreType = Score(PScNo)
        Dim st As Integer = sc.Stave(pptr)
        Dim nn As Integer = CalcPitch(st, value)
        Dim p As Integer = sc.NextSlot(psptr)
        Dim q As Integer
        Do Until sc.EndOfScore(p)
            q = p + 3
            Do Until sc.EndOfCodes(q)
                If sc.SS(q) = "NC" AndAlso sc.Stave(q) = st AndAlso (sc.GetByte(q + 3, 0) And &HF) > 0 Then
                    Dim target As Integer = sc.GetInt(q + 4)
                    Dim saved As Integer = qaccshift(st, target And 63)
                    Dim d As Integer = CalcPitch(st, target) - nn
                    qaccshift(st, target And 63) = saved
                    Dim steps As Integer = Math.Min(Math.Abs(d), 15)
                    For i As Integer = 1 To steps
                        BendPitch(st, notebeat + (plength * i) \ (steps + 1), Math.Sign(d) * i * 4)
                    Next
                    Exit Sub
                End If
                q = sc.NextCode(q)
            Loop
            p = sc.NextSlot(p)
        Loop
    End Sub
End Class
