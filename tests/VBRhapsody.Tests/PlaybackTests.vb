
''' <summary>
''' Playback: MDIWindow.PlayScore walks Score(PScNo) and sends through the stand-in MIDI device.
''' </summary>
Public Class PlaybackTests

    ' Two parts on MIDI channels 1 and 2, the second with program 41: a chord, a tied note, an
    ' appoggiatura and a repeated bar.
    Const Xml As String = "<?xml version=""1.0""?>
<score-partwise version=""3.1"">
<part-list>
<score-part id=""P1""><part-name>Up</part-name><midi-instrument id=""I1""><midi-channel>1</midi-channel></midi-instrument></score-part>
<score-part id=""P2""><part-name>Down</part-name><midi-instrument id=""I2""><midi-channel>2</midi-channel><midi-program>41</midi-program></midi-instrument></score-part>
</part-list>
<part id=""P1"">
<measure number=""1"">
<attributes><divisions>1</divisions><key><fifths>0</fifths></key><time><beats>4</beats><beat-type>4</beat-type></time><clef><sign>G</sign><line>2</line></clef></attributes>
<note><pitch><step>C</step><octave>5</octave></pitch><duration>1</duration><type>quarter</type></note>
<note><chord/><pitch><step>E</step><octave>5</octave></pitch><duration>1</duration><type>quarter</type></note>
<note><pitch><step>G</step><octave>4</octave></pitch><duration>1</duration><type>quarter</type><notations><tied type=""start""/></notations></note>
<note><pitch><step>G</step><octave>4</octave></pitch><duration>2</duration><type>half</type><notations><tied type=""stop""/></notations></note>
</measure>
<measure number=""2"">
<barline location=""left""><repeat direction=""forward""/></barline>
<note><grace/><pitch><step>D</step><octave>5</octave></pitch><type>eighth</type></note>
<note><pitch><step>E</step><octave>5</octave></pitch><duration>2</duration><type>half</type></note>
<note><pitch><step>D</step><octave>5</octave></pitch><duration>2</duration><type>half</type></note>
<barline location=""right""><repeat direction=""backward""/></barline>
</measure>
<measure number=""3"">
<note><pitch><step>C</step><octave>5</octave></pitch><duration>4</duration><type>whole</type></note>
</measure>
</part>
<part id=""P2"">
<measure number=""1"">
<attributes><divisions>1</divisions><key><fifths>0</fifths></key><time><beats>4</beats><beat-type>4</beat-type></time><clef><sign>F</sign><line>4</line></clef></attributes>
<note><pitch><step>C</step><octave>3</octave></pitch><duration>2</duration><type>half</type></note>
<note><pitch><step>F</step><octave>3</octave></pitch><duration>2</duration><type>half</type></note>
</measure>
<measure number=""2"">
<barline location=""left""><repeat direction=""forward""/></barline>
<note><pitch><step>C</step><octave>3</octave></pitch><duration>4</duration><type>whole</type></note>
<barline location=""right""><repeat direction=""backward""/></barline>
</measure>
<measure number=""3"">
<note><pitch><step>C</step><octave>3</octave></pitch><duration>4</duration><type>whole</type></note>
</measure>
</part>
</score-partwise>
"

    <Fact>
    Public Sub PlaysImportedScoreWithChordTieTempoGraceTremoloAndRepeat()
        Dim sc As ScoreType = ScoreFromMusicXml(Xml)
        ' In the time-signature slot: tempo 960, and for stave 2 volume 11 and a voice change to
        ' bank MSB 0 program 42. Bar 2's D5 gets the two-stroke tremolo (accent 9).
        Dim ts As Integer = sc.NextSlot(sc.NextSlot(sc.NextSlot(4))), p As Integer = ts
        sc.cst = 2
        sc.InsertTempVolExp("At", "TP", p, 960, 0, False, False)
        sc.InsertTempVolExp("At", "VO", p, 11, 0, False, False)
        sc.InsertVoiceChange("At", p, &H1002A, "Viola")
        Do Until sc.EndOfScore(p)
            For q = p + 3 To sc.NextBlock(p) - 1
                If sc.SS(q) = "NC" AndAlso sc.Stave(q) = 1 AndAlso (sc.SCD(q + 4) And 63) = 34 Then sc.SCD(q + 2) = sc.SCD(q + 2) Or 9
            Next
            p = sc.NextSlot(p)
        Loop
        sc.cptr = sc.NextSlot(4)
        TakeMidiOut()
        Dim clock = Stopwatch.StartNew()
        Window().PlayScore()
        Dim slow = clock.Elapsed.TotalMilliseconds
        Dim msgs = Array.ConvertAll(TakeMidiOut(), Function(l) Convert.ToInt32(l, 16))
        ' stave 2's own program, then its voice change
        Assert.Equal({&H28C1, &HB1, &H29C1}, msgs.Take(3).ToArray())
        msgs = msgs.Skip(3).ToArray()

        Assert.All(msgs, Sub(m) Assert.Contains(m And &HEF, {&H80, &H81})) ' notes only, channels 0/1
        Dim ons = Array.FindAll(msgs, Function(m) (m And &HF0) = &H90)
        ' mf (the default) plays at 87 and VO 11 at 101 through the default dynamics map.
        Assert.All(ons, Sub(m) Assert.Equal(If((m And 1) = 0, 87, 101), m >> 16))
        Dim count = Function(ch As Integer, pitch As Integer) Array.FindAll(ons, Function(m) (m And &HFFFF) = (&H90 Or ch Or pitch << 8)).Length
        Assert.Equal(2, count(0, 72))
        Assert.Equal(3, count(0, 76))            ' once in bar 1, twice in the repeated bar
        Assert.Equal(1, count(0, 67))            ' the tied note sounds once
        Assert.Equal(2 * (1 + 16), count(0, 74)) ' grace note and 16 strokes of 12 ticks, twice
        Assert.Equal(4, count(1, 48))
        Assert.Equal(1, count(1, 53))
        Assert.Equal(ons.Length * 2, msgs.Length)
        ' Bass and chord start together; the tied G4 lasts past F3's start; the grace D5 comes
        ' before E5 each time; every note-on is ended later by its own note-off.
        Assert.Equal({&H653091, &H574890, &H574C90}, msgs.Take(3).ToArray())
        Assert.True(Array.IndexOf(msgs, &H574380) > Array.IndexOf(msgs, &H653591))
        Assert.True(Array.IndexOf(msgs, &H574A90) < Array.IndexOf(msgs, &H574C90, 3))
        Dim sounding As New HashSet(Of Integer)
        For Each m In msgs
            If (m And &HF0) = &H90 Then Assert.True(sounding.Add(m And &HFF0F)) Else Assert.True(sounding.Remove(m And &HFF0F))
        Next
        Assert.Empty(sounding)
        ' The same score at twice the tempo plays in half the time: 1536 ticks of 625/960 ms, then
        ' of 625/1920 ms.
        sc.InsertTempVolExp("At", "TP", ts, 1920, 0, False, False)
        sc.cptr = sc.NextSlot(4)
        clock.Restart()
        Window().PlayScore()
        Assert.InRange(slow / clock.Elapsed.TotalMilliseconds, 1.6, 2.5)
        TakeMidiOut()
    End Sub

    ' Treble positions: D4 27, E4 28, F4 29. Note value 6 is a semibreve; word 2 bit 17 ties
    ' to the next note. A barline's kind 2 is a first-time bar, 3 a second-time bar.
    <Fact>
    Public Sub RepeatPlaysTheSectionTwiceTakingTheSecondTimeBarAndLeavesTheScoreAsItWas()
        Dim s = ScoreOfSlots({PlainStave("S1", 1, 8)},
            Slot(0, 0, {Code("KS", 1, 2), 9}),                                  ' G major: F sharp
            Slot(0, 0, {Code("TS", 0, 2), &H404}, {Code("TP", 0, 3), 4000, 0}),
            Slot(0, 0, NC(6, 0, 29)),                                           ' F#4
            Slot(384, &H8000, {Code("OB", 0, 2), 4}),                            ' start repeat
            Slot(0, 0, NC(6, &H20000, 27)),                                     ' D4 tied into ending 1
            Slot(384, &H8002),                                                  ' first-time bar
            Slot(0, 0, NC(6, 0, 27)),
            Slot(384, &H8003, {Code("OB", 0, 2), 5}),                            ' end repeat, second-time bar
            Slot(0, 0, NC(6, 0, 28)),
            Slot(384, &H8000))
        s.cptr = s.NextSlot(4)
        Dim before = CType(s.SCD.Clone(), Integer())
        Window().PlayScore()
        Dim ons As New List(Of String)
        For Each e In Played()
            If (e.data And &HF0) = &H90 Then ons.Add(e.time & ":" & ((e.data >> 8) And &H7F))
        Next
        Assert.Equal({"0:66", "384:62", "1152:62", "1536:64"}, ons.ToArray())
        Assert.Equal(before, s.SCD)                                         ' no absorbed-cluster mark left
        Assert.False(IgnoreUNDO)
        Assert.Equal(0, Window().repeat_ptr + Window().repeatbar_ptr + Window().psptr)
    End Sub

    ' A cluster with two grace notes played in turn (word 3: one head, two extra, grace flag 2):
    ' each grace note ends before the next begins, so neither sounds into the main note.
    <Fact>
    Public Sub GraceNotesInTurnEachEndBeforeTheNext()
        Dim s = ScoreOfSlots({PlainStave("S1", 1, 8)},
            Slot(0, 0, {Code("TS", 0, 2), &H404}, {Code("TP", 0, 3), 4000, 0}),
            Slot(0, 0, NC(4, 0, 27)),
            Slot(96, 0, {Code("NC", 1, 7), 4, 0, &H221, 28, 29, 30}),               ' E4, graces F4 G4
            Slot(384, &H8000))
        s.cptr = s.NextSlot(4)
        Window().PlayScore()
        Dim graces As New List(Of String)
        For Each e In Played()
            Dim pitch = (e.data >> 8) And &H7F
            If pitch = 65 Or pitch = 67 Then graces.Add(e.time & If((e.data And &HF0) = &H90, " on ", " off ") & pitch)
        Next
        Assert.Equal({"86 on 65", "90 off 65", "91 on 67", "95 off 67"}, graces)
    End Sub

    ''' <summary>The events PlayScore queued, in time order along their chain.</summary>
    Private Shared Function Played() As List(Of MEVENT)
        Dim events As New List(Of MEVENT), n = 0
        Do While MeventData(n).ptr >= 0
            events.Add(MeventData(n))
            n = MeventData(n).ptr
        Loop
        Return events
    End Function

    Private Shared Function Window() As MDIWindow
        Start()
        Return VBRhapsody.My.MyProject.Forms.MDIWindow
    End Function

    ''' <summary>A one-note cluster on stave 1: value, word 2, the note's position.</summary>
    Private Shared Function NC(nv As Integer, flags As Integer, note As Integer) As Integer()
        Return OneNoteCluster(1, nv, flags, note)
    End Function

End Class
