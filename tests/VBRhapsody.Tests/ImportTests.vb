Imports Xunit
Imports VBRhapsody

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

    ' One entry per slot: "|" and the bar length for a barline, else the beat; E for an end bar;
    ' then its codes with stave: NC=value (hex), ~ tied, (note positions, g before grace notes);
    ' RS=value/word 2 (position, 40 pickup, 80 hidden); DN=mark@height; VC=program.
    Friend Shared Function Dump(sc As ScoreType) As String
        Dim s As String = "", c As String, p, q, i, n As Integer
        p = sc.NextSlot(4)
        Do Until sc.EndOfScore(p)
            If sc.IsBarline(p) Then s &= "|" & sc.GetNibble(p + 2, 1) Else s &= " " & sc.GetNibble(p + 2, 1) & ":"
            If (sc.SCD(p + 1) And &H100000) <> 0 Then s &= "E"
            q = p + 3
            Do Until sc.EndOfCodes(q)
                c = sc.SS(q) & sc.Stave(q)
                Select Case sc.SS(q)
                    Case "NC"
                        c &= "=" & Hex(sc.SCD(q + 1))
                        If (sc.SCD(q + 2) And &H20000) <> 0 Then c &= "~"
                        n = sc.SCD(q + 3) And 15
                        For i = 1 To n + ((sc.SCD(q + 3) >> 4) And 15)
                            c &= If(i = 1, "(", If(i > n, "g", ",")) & (sc.SCD(q + 3 + i) And &H3F)
                        Next
                        c &= ")"
                    Case "RS"
                        c &= "=" & Hex(sc.SCD(q + 1)) & "/" & Hex(sc.SCD(q + 2))
                    Case "OB", "TP", "TS"
                        c &= "=" & sc.SCD(q + 1)
                    Case "DN"
                        c &= "=" & sc.SCD(q + 2) & "@" & sc.GetNibble(q + 1, 0)
                    Case "VC"
                        c &= "=" & (sc.SCD(q + 2) And &HFF)
                End Select
                s &= " " & c
                q = sc.NextCode(q)
            Loop
            p = sc.NextSlot(p)
        Loop
        Return s
    End Function

    <Fact>
    Public Sub MusicXmlBecomesStavesBarsClustersRestsTiesAndBarStyle()
        Dim sc As ScoreType = ScoreFromMusicXml(Xml)
        Assert.Equal(2, sc.SCD(7))
        ' bar 1: C5+E5 chord with f below, C3 whole; rest; G4 with grace A4; F5 tied to bar 2
        Assert.Equal(" 0: CL2 CL1 0: KS2 KS1 0: TS0=1028 0: NC2=6(31) DN1=6@-80 NC1=4(33,35) 96: RS1=4/20 192: NC1=4(30g31) 288: NC1=4~(36)|384 0: NC2=6(28) NC1=5(36) 192: NC1=5(37) 384:E OB0=3", Dump(sc))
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
        Assert.Equal(" 0: RS1=4/E0 CL2 CL1 96: KS2 KS1 96: TS0=1027 96: NC2=5~(31,35) VC1=41 NC1=4(33) TP0=100 192: RS1=4/A0|288 0: NC1=D(35) NC2=D~(31,35)|288 0: NC1=4(37) NC2=4(31,35) 288:E OB0=3", Dump(sc))
    End Sub

    <Fact>
    Public Sub MidiPickupWithoutPlainValueIsOneTupletRestAndShortRemaindersEnd()
        ' a pickup of 5/8 of a whole; a note of 100 is written as 96 and the 4 left over is dropped
        Dim sc As ScoreType = LoadMidi({{240, 1, &H90 Or 60 << 8}, {340, 1, &H80 Or 60 << 8}, {99999, 0, 0}}, 1, 240)
        Assert.Equal(" 0: RS1=5826/E0 CL1 240: KS1 240: NC1=4(26) 384:E OB0=3", Dump(sc))
    End Sub

End Class
