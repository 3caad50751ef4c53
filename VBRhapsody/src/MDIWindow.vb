' Builds the main window at load and turns each stored note cluster of the playing score into
' timed MIDI events. On load it sets fonts, symbols and guitar chords, opens every MIDI output and
' input port, and then reads the MIDI setup. PlayNotecluster reads the cluster at pptr in
' Score(PScNo). It joins later tied or slurred clusters on the same stave, scales the length and
' level for ornaments, and spreads rolled chords. It then passes each note to SoundNote, PlayTrill
' or PlayGliss, which queue events through InsertMIDIEvent. CalcPitch turns a staff position into
' a MIDI pitch and records accidentals in qaccshift, so notes must pass through it in score order
' for later notes to inherit them.
Imports System.Math

Partial Public Class MDIWindow
    Inherits System.Windows.Forms.Form

    Public psptr As Integer ' next item to play
    ' Play pointers into Score(PScNo).SCD, kept in step by MoveData; 0 when unset.
    Public repeat_ptr As Integer
    Public repeatbar_ptr As Integer
    Public repeatbar_ptr1 As Integer
    Public segno_ptr As Integer
    Dim pptr As Integer     ' pointer to notes in stave
    Dim playopt As Integer
    Dim emphasis As Integer
    ''' <summary>
    ''' Per-stave packed word: the low 4 bits are the MIDI channel, bits 26–27 a level factor, the
    ''' top 4 bits the output port, and bit &amp;H20 allows slurs to bend.
    ''' </summary>
    Dim stdata() As Integer
    Dim dynamic() As Integer
    Dim notepitch() As Integer
    Dim pitchbent() As Boolean
    Dim clef() As Integer   ' current clef for each stave
    Dim staveint() As Integer
    ''' <summary>
    ''' Accidental shift in semitones, indexed by stave and 6-bit staff position; CalcPitch writes
    ''' it when a note carries an accidental and reads it when one doesn't.
    ''' </summary>
    Dim qaccshift(,) As Integer
    Dim pitchmap(,) As Byte
    Dim saving_midi As Boolean
    Dim midiformat As Integer
    Dim plbeat As Integer
    Dim track As Integer
    Dim trills() As Integer
    Dim SlotBeat As Integer
    Dim BarBeat As Integer
    Dim ThisBeat As Integer
    Dim compound As Boolean
    Dim pbx As Integer
    Dim clefoffset() As Integer
    Dim accshift() As Integer

    Private Sub MDIWindow_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        setfonts(My.Settings.BodyTextFontFamily, My.Settings.SansSerifFontFamily)
        setsymbols()
        LoadGuitarChords()
        ' The device arrays are 1-based: element 0 stays an unopened port, and element 1 exists
        ' even with no device, since MIDIDeviceMap defaults to 1.
        MIDIOutDevices = API.NumOutDevices()
        ReDim MIDIOutDevice(Max(MIDIOutDevices, 1))
        For i As Integer = 0 To MIDIOutDevice.Length - 1
            MIDIOutDevice(i) = New MIDIOutputPort
            ' Port i opens system device i-1, so the first system device becomes element 1.
            If (i > 0) And (i <= MIDIOutDevices) Then MIDIOutDevice(i).OpenMidiPort(i - 1)
        Next
        MIDIInDevices = API.NumInDevices()
        ReDim MIDIInDevice(Max(MIDIInDevices, 1))
        For i As Integer = 0 To MIDIInDevice.Length - 1
            MIDIInDevice(i) = New MidiInputPort
            If (i > 0) And (i <= MIDIInDevices) Then MIDIInDevice(i).OpenMidiInPort(i - 1)
        Next
        LoadMidiSetupData()
        SetHeaderDialogRadioButtons()
        ' Starts with a single score and canvas slot.
        ReDim Score(0), Canvas(0)
    End Sub

    ''' <summary>
    ''' Sends the stave's bank select and program change to its port and channel at once.
    ''' </summary>
    Public Sub SendPCNow(ByVal stdata1 As Integer, ByVal stdata2 As Integer)
        ' The top two bits of the stave word are masked off before the port lookup.
        Dim dev As MIDIOutputPort = FindMIDIDevice(stdata1 And &H3FFFFFFF)
        For Each msg As Integer In ProgramChange(stdata1, stdata2)
            dev.SendMsg(msg)
        Next
    End Sub

    ''' <summary>
    ''' The bank select and program change for a stave's data words, as packed short messages; none
    ''' when the program byte is 0 (no change). The bank bytes and the program byte are stored plus one.
    ''' </summary>
    Private Function ProgramChange(ByVal stdata1 As Integer, ByVal stdata2 As Integer) As List(Of Integer)
        Dim msgs As New List(Of Integer)
        Dim ch As Integer = stdata1 And &HF
        Dim pc As Integer = stdata2 And &HFF
        Dim lsb As Integer = (stdata2 >> 8) And &HFF
        Dim msb As Integer = (stdata2 >> 16) And &HFF
        If pc = 0 Then Return msgs
        ' Controller 0 (bank MSB): data1 stays zero and the stored byte minus one goes in bits
        ' 16–23. For example, an msb byte of 3 sends bank value 2.
        If msb > 0 Then msgs.Add(&HB0 Or ch Or ((msb - 1) << 16))
        If lsb > 0 Then msgs.Add(&HB0 Or ch Or (32 << 8) Or ((lsb - 1) << 16))
        ' For stdata2 = &H000005, pc is 5, so program 4 goes in data1 and no bank messages are
        ' sent.
        msgs.Add(&HC0 Or ch Or ((pc - 1) << 8))
        Return msgs
    End Function

    Private Sub PlayNotecluster()

        Dim i, beatadjust, beatstep, value As Integer
        Dim ld, notelen, nn, rpt As Integer
        Dim upd, rd, barpos, rpl, baseptr, x As Integer
        Dim gconvert As Integer
        Dim absorbed, rptd As Boolean
        Dim quantize As Integer
        Dim notebeat As Integer
        Dim plength As Integer
        Static r As New Random()
        Dim humanised As Integer

        Dim st As Integer = Score(PScNo).Stave(pptr)
        Dim nv As Integer = Score(PScNo).GetInt(pptr + 1)
        notelen = Getnv(nv)

        gconvert = Score(PScNo).GetInt(pptr + 2)
        nn = -1
        ' Bit 31 of the note value marks a cluster already joined into an earlier tied or slurred
        ' note.
        absorbed = ((nv And &H80000000) <> 0)

        ' An absorbed cluster makes no sound. Its pitches still go through CalcPitch so that its
        ' accidentals carry forward, and its flag is cleared so a replay sounds it again.
        If absorbed Then
            Score(PScNo).ClearBits(pptr + 1, &H80000000)
            rpl = 1
            upd = Score(PScNo).GetByte(pptr + 3, 0) And &HF
            Do
                value = Score(PScNo).GetInt(pptr + 3 + rpl)
                If (((value >> 18) And 7) < 6) Then
                    nn = CalcPitch(st, value)
                End If
                rpl += 1
            Loop Until rpl > upd
            Exit Sub
        End If

        Dim qstring As Integer

        qstring = gconvert And 31


        If saving_midi And (midiformat = 1) Then
            ' In format 1 each pass writes a single track, so clusters on other staves are
            ' skipped.
            If st <> track Then Exit Sub
        End If
        ' Shift binds looser than multiplication, so this is (level × dynamic) × 4. It is zero,
        ' and the stave is silent, when either factor is zero.
        ld = ((stdata(st) >> 26) And 3) * dynamic(st) << 2
        If ld = 0 Then Exit Sub

        ' rd is the roll division, 1 meaning no roll. rpt picks the roll direction, and rptd is
        ' passed on to trills and glissandi.
        rd = ((gconvert >> 8) And &HF) + 1
        rpt = (gconvert >> 12) And 3
        rptd = ((gconvert And &H10000) <> 0)

        ' True only when gconvert has &H40000 and both playopt and stdata(st) have &H20,
        ' because only then does the Or equal &H40020.
        Dim slurred As Boolean = (((gconvert And &H40000) Or (playopt And stdata(st) And &H20)) = &H40020)
        Dim gv As Integer
        ' A cluster is also treated as tied when its ornament code is 15.
        Dim tied As Boolean = (((gconvert And &H20000) <> 0) Or ((gconvert And &H1F) = 15))
        Dim tiein As Integer = Score(PScNo).GetInt(pptr + 3) And &H80000
        Dim gflags As Integer = (Score(PScNo).GetByte(pptr + 3, 1) And &HF)
        ' A bend left over from a previous slur is returned to the centre at this slot.
        If pitchbent(st) Then BendPitch(st, SlotBeat, 0)
        ' This looks ahead through later slots for NC codes on the same stave, and stops when a
        ' cluster doesn't continue the tie or slur or the score ends.
        If (tied Or slurred) Then
            rpl = 1
            upd = Score(PScNo).GetByte(pptr + 3, 0) And &HF
            Do
                x = Score(PScNo).GetInt(pptr + 3 + rpl)
                If (((x >> 18) And 7) < 6) And (nn = -1) Then
                    nn = x
                End If
                rpl += 1
            Loop Until rpl > upd
            ' nn holds the first main note, and its pitch is the reference for every bend in this
            ' span.
            notepitch(st) = CalcPitch(st, nn)
            Dim qnn = (nn And &H3F)
            Dim bp As Integer
            bp = Score(PScNo).NextSlot(psptr)
            baseptr = bp + 3
            Do While (tied Or slurred) And (Not Score(PScNo).EndOfScore(bp))
                Do While Not Score(PScNo).EndOfCodes(baseptr)
                    If (Score(PScNo).SS(baseptr) = "NC") And (Score(PScNo).GetByte(baseptr, 2) = st) Then
                        Dim gconvertx, tieinx As Integer
                        gconvertx = Score(PScNo).GetInt(baseptr + 2)
                        tieinx = Score(PScNo).GetInt(baseptr + 3)
                        upd = Score(PScNo).GetByte(baseptr + 3, 0) And &HF
                        rpl = 1
                        Dim qnnx As Integer = -1
                        If (tied Or slurred) Then
                            Do
                                nn = Score(PScNo).GetInt(baseptr + 3 + rpl)
                                If (nn >> 18 And 7) < 6 Then
                                    ' A tie continues only onto the same staff position; a slur
                                    ' takes the first main note of the later cluster whatever its
                                    ' position.
                                    If tied And ((nn And &H3F) = qnn) Then qnnx = qnn
                                    If slurred Then qnnx = (nn And &H3F)
                                End If
                                rpl += 1
                            Loop Until (rpl > upd) Or (qnnx >= 0)
                        End If
                        ' A later cluster joins only when its &H80000 bit matches this cluster's.
                        If ((qnnx = qnn) Or (slurred)) And ((tieinx And &H80000) = tiein) Then
                            Dim mx As Integer
                            ' When the later cluster has grace notes, the pitch bends first to its
                            ' first grace note at the join point, then 16 ticks later to its main
                            ' note. Each bend is 4 units per semitone of difference.
                            If slurred And (qnnx >= 0) Then
                                mx = (Score(PScNo).GetByte(baseptr + 3, 0) >> 4) And &HF
                                Dim glide As Integer = 0
                                If (mx > 0) Then
                                    Dim snv As Integer = Score(PScNo).GetInt(baseptr + 3 + upd + 1)
                                    glide = 16
                                    Dim qaccsave, pitset As Integer
                                    ' Saving and restoring qaccshift keeps this look-ahead from
                                    ' changing accidental state before the absorbed cluster is
                                    ' processed in turn.
                                    qaccsave = qaccshift(st, snv And 63)
                                    pitset = CalcPitch(st, snv)
                                    qaccshift(st, snv And 63) = qaccsave
                                    BendPitch(st, SlotBeat + notelen, (pitset - notepitch(st)) * 4)
                                End If

                                Dim qaccsave2, pitset2 As Integer
                                qaccsave2 = qaccshift(st, nn And 63)
                                pitset2 = CalcPitch(st, nn)
                                qaccshift(st, nn And 63) = qaccsave2
                                BendPitch(st, SlotBeat + notelen + glide, (pitset2 - notepitch(st)) * 4)
                            End If
                            ' notelen grows by each absorbed cluster's length, so the first note
                            ' sounds through the whole joined span. SetBits marks the absorbed
                            ' cluster so it is skipped on its own turn.
                            notelen += Getnv(Score(PScNo).GetInt(baseptr + 1))
                            If (qnnx = qnn) Or (slurred) Then
                                Score(PScNo).SetBits(baseptr + 1, &H80000000)
                            End If
                            ' The span continues while the absorbed cluster is itself tied or
                            ' slurred, so chains of any length join.
                            tied = ((gconvertx And &H20000) > 0)
                            slurred = (slurred And tied)
                            If (slurred = False) Then slurred = (((gconvertx And &H40000) Or (playopt And stdata(st) And &H20)) = &H40020)
                        End If
                    End If
                    baseptr = Score(PScNo).NextCode(baseptr)
                Loop
                ' Once a block's codes are used up, the scan moves to the next block.
                bp = Score(PScNo).NextBlock(bp)
                baseptr = bp + 3
            Loop
        End If
        Dim pv As Integer
        pv = notelen
        ' Ornaments 1–6 scale the length by the high byte and the level by the low byte of their
        ' trills entry, both in percent. Code 7 raises the level by 20/16.
        Select Case qstring
            Case 1, 2, 3, 4, 5, 6
                pv = ((pv * ((trills(qstring) >> 8) And &HFF)) \ 100)
                ld = ((ld * (trills(qstring) And &HFF)) \ 100)
            Case 7
                ld = (ld * 20) \ 16
        End Select

        Dim nqual As Integer = (Score(PScNo).GetByte(pptr + 3, 0) And &HF)
        notebeat = SlotBeat

        ' Rolled chords: with rd = 4, beatstep = 24 and nqual = 3. Case 0 gives offsets −72, −48,
        ' −24; case 1 gives 0, −24, −48; case 2 gives 0, 24, 48; case 3 gives 72, 48, 24. Each
        ' offset is also taken off the length, so every note ends at the same tick.
        If rd > 1 Then
            beatstep = 96 \ rd
            Select Case rpt
                Case 0
                    beatadjust = (-beatstep) * nqual
                Case 1
                    beatadjust = 0
                    beatstep = -beatstep
                Case 2
                    beatadjust = 0
                Case 3
                    beatadjust = beatstep * nqual
                    beatstep = -beatstep
            End Select
        End If
        barpos = notebeat - BarBeat
        ' Within each 96-tick span, a note starting at 48 with at least 48 ticks starts 16 later
        ' and is shortened by 16. A 48-tick note near the start is lengthened by 16. So eighths at
        ' 0 and 48 sound 0–64 and 64–96.
        If (playopt And &H100) Then
            If (((barpos Mod 96) = 48) And (pv >= 48)) Then
                notebeat += 16
                pv -= 16
            End If
            If (((barpos Mod 96) < 2) And ((pv Mod 96) = 48)) Then
                pv += 16
            End If
        End If
        gv = ((Score(PScNo).GetByte(pptr + 3, 0) >> 4) And &HF)
        If gv > 0 Then
            ' PlayGraceNote may move notebeat and pv by reference when grace notes take time on
            ' the beat.
            PlayGraceNote(st, notebeat, pv, ld, nqual, gv, gflags)
        End If
        upd = Score(PScNo).GetByte(pptr + 3, 0) And &HF
        i = 1
        plength = pv
        nn = -1

        Do
            value = Score(PScNo).GetInt(pptr + 3 + i)
            If (((value >> 18) And 7) < 6) Then
                rpl = nn
                nn = CalcPitch(st, value)
                ' The last main note (index nqual) carries a trill for codes above 7, except 11,
                ' which is a glissando played after the loop from the last value read.
                If (i = nqual) And (qstring > 7) And (qstring <> 11) Then
                    PlayTrill(notebeat, qstring, value, nn, rpl, ld, rpt, rptd, plength)
                Else
                    quantize = (playopt >> 16) And 255
                    humanised = 0
                    If quantize Then
                        ' Bits 16–23 of playopt give a random delay of 0 to quantize\10 ticks, and
                        ' the length is cut by the same amount.
                        humanised = r.Next(quantize + 1) \ 10
                    End If
                    SoundNote(st, notebeat + beatadjust + humanised, plength - beatadjust - humanised, nn, ld)
                End If
            End If
            If rd Then beatadjust += beatstep
            i += 1
        Loop Until i > upd
        If qstring = 11 Then PlayGliss(notebeat, value, ld, rptd, plength)
    End Sub

    ''' <summary>
    ''' Ticks for a note value: the low 3 bits double a base of 6 and bits 3–4 count dots. For nv =
    ''' 2 the result is 24, and one dot gives 48 − 12 = 36. With bit &amp;H20 the value is scaled by
    ''' tdiv/tratio, so 24 × 2/3 = 16.
    ''' </summary>
    Function Getnv(ByVal nv)
        Dim tratio, tdiv, nval As Integer
        nval = 6 << (nv And 7)
        nval = (nval + nval) - (nval >> ((nv >> 3) And 3))
        Getnv = nval
        If nv And &H20 Then
            tratio = (nv >> 8) And 15
            tdiv = (nv >> 12) And 15
            If (tratio > 0) And (tdiv > 0) Then
                Getnv = (nval * tdiv) / tratio
            End If
        End If
    End Function

    ''' <summary>
    ''' Bit 2 plays the grace notes one after another; otherwise they sound together. Bit 1 times
    ''' them from the main note's value, clamped to 12–96 ticks, and puts them on the beat.
    ''' Otherwise they come before the beat, spaced by the trills(15) divisor.
    ''' </summary>
    Private Sub PlayGraceNote(ByVal st, ByRef notebeat, ByRef plength, ByVal dyn, ByVal nmain, ByVal ng, ByVal gnflags)
        Dim i, value, delta, Beat, bpos, pitch As Integer
        If (gnflags And &H2) Then
            bpos = ng
        Else
            bpos = 1
        End If
        If gnflags And &H1 Then
            delta = (3 << (Score(PScNo).GetByte(pptr + 1, 0) And 7)) \ bpos   'grace notes type as first duplet eighth
            If delta < 12 Then delta = 12 ' anything quicker than a 64th note is set to 64th notes
            If delta > 96 Then delta = 96 ' anything slower than an eighth note is set to eighth notes
            gnflags = gnflags Or &H4
        Else
            delta = 96 \ (((trills(15)) >> 8) And 255)
        End If
        Dim gbeats As Integer = delta * bpos
        ' On the beat, the main note is delayed and shortened by the total grace time. For
        ' example, nv low bits 5 with two sequential grace notes gives 48 each, so the main note
        ' starts 96 later.
        If gnflags And &H4 Then
            Beat = notebeat
        Else
            Beat = notebeat - gbeats
        End If
        ' Grace notes are stored after the main notes, and nmain is the main note count.
        bpos = pptr + 3 + nmain
        For i = 1 To ng
            value = Score(PScNo).GetInt(bpos + i)
            pitch = CalcPitch(st, value)
            SoundNote(st, Beat, delta, pitch, dyn)
            If gnflags And &H2 Then Beat += delta
        Next i
        If (gnflags And &H4) Then
            notebeat += gbeats
            plength -= gbeats
        End If
    End Sub


    ''' <summary>
    ''' The note-off is queued one tick before the end, at Beat + len − 1.
    ''' </summary>
    Private Sub SoundNote(ByVal st, ByVal Beat, ByVal len, ByVal pitch, ByVal dyn)
        Dim midievent(3) As Byte
        midievent(0) = (stdata(st) >> 28)
        midievent(1) = ((stdata(st) And &HF) + &H90)
        midievent(2) = pitch
        midievent(3) = ScaleDynamic(dyn)
        InsertMIDIEvent(Beat, pbx, midievent)
        midievent(1) = ((stdata(st) And &HF) + &H80)
        InsertMIDIEvent(Beat + len - 1, 0, midievent)
    End Sub

    Private Sub BendPitch(ByVal st, ByVal beat, ByVal pitchbendvalue)
        Dim midievent(3) As Byte
        midievent(0) = (stdata(st) >> 28)
        midievent(1) = ((stdata(st) And &HF) + &HE0)
        midievent(2) = 0
        ' Data1 is sent as 0 and data2 is centred at 64, so a value of 0 means no bend; the sum is
        ' masked to 7 bits.
        midievent(3) = (pitchbendvalue + 64) And &H7F
        InsertMIDIEvent(beat, 0, midievent)
        ' This flag makes the next cluster on the stave re-centre the bend before it plays.
        pitchbent(st) = (pitchbendvalue <> 0)

    End Sub


    Private Function ScaleDynamic(ByVal dyn)
        Dim d0, d1, bdivs As Integer
        If emphasis > 0 Then
            If compound Then
                bdivs = 1152 \ plbeat       ' Beat value * 24 * 4 * number of beats per bar
            Else
                bdivs = 384 \ plbeat
            End If
            ' Beat 0 of the bar is raised by emphasis/4, off-beats (not multiples of bdivs) are
            ' lowered by the same, and other beats stay unchanged.
            If ThisBeat = 0 Then
                dyn += (emphasis \ 4)
            ElseIf ThisBeat Mod bdivs Then
                dyn -= (emphasis \ 4)
            End If
        End If
        dyn = limit(dyn, 8, 127)
        ' Piecewise linear between the DynamicsMap settings at levels 8, 48, 88 and 127. For
        ' example, 68 gives the midpoint of Map6 and Map11.
        Select Case True
            Case (dyn <= 48)
                d0 = My.Settings.DynamicsMap1
                d1 = My.Settings.DynamicsMap6
                dyn = CInt(d0 + (((d1 - d0) * (dyn - 8)) / 40))
            Case (dyn <= 88)
                d0 = My.Settings.DynamicsMap6
                d1 = My.Settings.DynamicsMap11
                dyn = CInt(d0 + (((d1 - d0) * (dyn - 48)) / 40))
            Case Else
                d0 = My.Settings.DynamicsMap11
                d1 = My.Settings.DynamicsMap15
                dyn = CInt(d0 + (((d1 - d0) * (dyn - 88)) / 39))
        End Select

        Return limit(dyn, 0, 127)

    End Function

    Private Function CalcPitch(ByVal st, ByVal note)
        Dim acc, value, octx, nthpos As Integer

        value = note And &H3F
        acc = (note >> 8) And &H7
        ' Adding 35 keeps the result positive for the clef offsets in use, so \ and Mod give an
        ' octave and a scale degree.
        note = value - clefoffset(clef(st)) + 35
        If acc > 0 Then
            nthpos = accshift(acc)
            qaccshift(st, value) = nthpos
        Else
            nthpos = qaccshift(st, value)
        End If
        octx = note \ 7
        note = (note Mod 7)
        ' Degrees 0–6 map to 0, 2, 4, 5, 7, 9, 11: doubling the degree and subtracting one above 4
        ' gives the major scale steps.
        acc = (note << 1)
        If acc > 4 Then acc -= 1
        acc += (nthpos + (12 * octx))
        ' Bits 0–6 of staveint act as a transposition offset, where 64 means none. For example,
        ' degree 3 in octave 5 with no accidental reads pitchmap(st, 65).
        acc = pitchmap(st, (acc + (staveint(st) And &H7F) - 64))
        Return acc
    End Function
End Class
