' Imports through the program's own callers (loadXMLfile, LoadMidiData), read back slot by slot.
Public Class ImportTests
    Const Xml As String = "<?xml version=""1.0""?>
<score-partwise version=""3.1"">
<part-list>
<score-part id=""P1""><part-name>Up</part-name></score-part>
<score-part id=""P2""><part-name>Down</part-name></score-part>
</part-list>
<part id=""P1"">
<measure number=""1"">
<attributes><divisions>1</divisions><key><fifths>0</fifths></key><time><beats>4</beats><beat-type>4</beat-type></time><clef><sign>G</sign><line>2</line></clef></attributes>
<direction placement=""below""><direction-type><dynamics><f/></dynamics></direction-type></direction>
<note><pitch><step>C</step><octave>5</octave></pitch><duration>1</duration><type>quarter</type></note>
<note><chord/><pitch><step>E</step><octave>5</octave></pitch><duration>1</duration><type>quarter</type></note>
<note><rest/><duration>1</duration><type>quarter</type></note>
<note><grace slash=""yes""/><pitch><step>A</step><octave>4</octave></pitch><type>eighth</type></note>
<note><pitch><step>G</step><octave>4</octave></pitch><duration>1</duration><type>quarter</type></note>
<note><pitch><step>F</step><octave>5</octave></pitch><duration>1</duration><type>quarter</type><notations><tied type=""start""/></notations></note>
</measure>
<measure number=""2"">
<note><pitch><step>F</step><octave>5</octave></pitch><duration>2</duration><type>half</type><notations><tied type=""stop""/></notations></note>
<note><pitch><step>G</step><octave>5</octave></pitch><duration>2</duration><type>half</type></note>
<barline location=""right""><bar-style>light-heavy</bar-style></barline>
</measure>
</part>
<part id=""P2"">
<measure number=""1"">
<attributes><divisions>1</divisions><key><fifths>0</fifths></key><time><beats>4</beats><beat-type>4</beat-type></time><clef><sign>F</sign><line>4</line></clef></attributes>
<note><pitch><step>C</step><octave>3</octave></pitch><duration>4</duration><type>whole</type></note>
</measure>
<measure number=""2"">
<note><pitch><step>G</step><octave>2</octave></pitch><duration>4</duration><type>whole</type></note>
</measure>
</part>
</score-partwise>
"

    <Fact>
    Public Sub MusicXmlBecomesStavesBarsClustersRestsTiesAndBarStyle()
        Dim sc As ScoreType = ScoreFromMusicXml(Xml)
        sc.Undo() ' nothing to undo after an import: the score stays as imported
        Assert.Equal(2, sc.SCD(7))
        ' bar 1: C5+E5 chord with f below, C3 whole; rest; G4 with grace A4; F5 tied to bar 2
        Assert.Equal("0: CL2=5 CL1=1 0: KS2=8 KS1=8 0: TS0=404 0: NC2=6,0,10000001,1F DN1=FFB0,6 NC1=4,0,10000002,21,63 96: RS1=4,20 192: NC1=4,0,10000211,1E,1F 288: NC1=4,20000,10000001,24 |384 0: NC2=6,0,10000001,1C NC1=5,0,10000001,24 192: NC1=5,0,10000001,25 384:E OB0=3", Dump(sc))
    End Sub

    <Fact>
    Public Sub RestsStandClearOfTheOtherVoice()
        ' One stave, two voices: C5 (stalk up) then a rest, against a rest then A4 (stalk down).
        Dim sc As ScoreType = ScoreFromMusicXml("<score-partwise><part-list><score-part id=""P1""/></part-list><part id=""P1""><measure>
<attributes><divisions>1</divisions><key><fifths>0</fifths></key><time><beats>4</beats><beat-type>4</beat-type></time><clef><sign>G</sign><line>2</line></clef></attributes>
<note><pitch><step>C</step><octave>5</octave></pitch><duration>2</duration><type>half</type><stem>up</stem></note>
<note><rest/><duration>2</duration><type>half</type></note>
<backup><duration>4</duration></backup>
<note><rest/><duration>2</duration><type>half</type></note>
<note><pitch><step>A</step><octave>4</octave></pitch><duration>2</duration><type>half</type><stem>down</stem></note>
</measure></part></score-partwise>")
        ' The first rest goes 6 steps below the middle line (20), clear under C5 (21); the second 6
        ' above, clear over A4 (1F).
        Assert.Equal("0: CL1=1 0: KS1=8 0: TS0=404 0: RS1=5,1A NC1=5,0,10000001,21 192: NC1=5,10000,10000001,1F RS1=5,26", Dump(sc))
    End Sub

    ' Loads the events (time, stave, data; a last sentinel ends them) as the MIDI reader would
    ' pass them, on unnamed staves (treble, then bass).
    Private Shared Function LoadMidi(ev(,) As Integer, staves As Integer, pickup As Integer) As ScoreType
        Dim unnamed(staves - 1) As StaveData
        For st As Integer = 1 To staves
            unnamed(st - 1) = PlainStave("", If(st = 1, 1, 5), 8)
        Next
        Dim sc As ScoreType = ScoreFromMidi(ev, pickup, unnamed)
        Assert.Equal(staves, sc.SCD(7))
        Assert.True(sc.HasAnnacrucis())
        Assert.Equal(CDbl(pickup), sc.AnnacrucisRest())
        Return sc
    End Function

    <Fact>
    Public Sub MidiEventsBecomeStavesBarsTiesRestsAndPickup()
        ' 3/4, tempo 100, program 41 on stave 1; the low byte is the kind, the value from bit 8
        Dim sc As ScoreType = LoadMidi({{0, 0, &H20 Or 3 << 8 Or 4 << 16}, {0, 0, &H10 Or 100 << 8}, {0, 1, &HC0 Or 41 << 8},
            {96, 1, &H90 Or 72 << 8}, {96, 2, &H90 Or 48 << 8}, {96, 2, &H90 Or 55 << 8}, {192, 1, &H80 Or 72 << 8},
            {288, 1, &H90 Or 76 << 8}, {576, 1, &H80 Or 76 << 8}, {576, 1, &H90 Or 79 << 8}, {672, 1, &H80 Or 79 << 8},
            {672, 2, &H80 Or 48 << 8}, {672, 2, &H80 Or 55 << 8}, {99999, 0, 0}}, 2, 96)
        ' hidden pickup and gap rests; C3+G3 from beat 96 tied over two barlines
        Assert.Equal("0: RS1=4,E0 CL2=105 CL1=101 96: KS2=808 KS1=808 96: TS0=403 96: NC2=5,30000,10000002,5F,23 VC1=0,29,D NC1=4,10000,10000001,21 TP0=64,0 192: RS1=4,A0 |288 0: NC1=D,10000,10000001,23 NC2=D,30000,10000002,5F,23 |288 0: NC1=4,10000,10000001,25 NC2=4,10000,10000002,5F,23 288:E OB0=3", Dump(sc))
    End Sub

    <Fact>
    Public Sub MidiPickupWithoutPlainValueIsOneTupletRestAndShortRemaindersEnd()
        ' a pickup of 5/8 of a whole; a note of 100 is written as 96 and the 4 left over is dropped
        Dim sc As ScoreType = LoadMidi({{240, 1, &H90 Or 60 << 8}, {340, 1, &H80 Or 60 << 8}, {99999, 0, 0}}, 1, 240)
        Assert.Equal("0: RS1=5826,E0 CL1=101 240: KS1=808 240: NC1=4,0,10000001,1A 384:E OB0=3", Dump(sc))
    End Sub

End Class
