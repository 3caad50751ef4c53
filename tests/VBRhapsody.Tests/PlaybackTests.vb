Imports System.Linq
Imports System.Reflection

''' <summary>
''' Playback: MDIWindow.PlayScore walks Score(PScNo) and sends through the stand-in MIDI device.
''' Scores are laid out word by word (score-format.md): CL, KS and TS/TP slots, then bars.
''' </summary>
Public Class PlaybackTests

    ' Treble positions (clef 1): C4 26, D4 27, E4 28, G4 30; bass (clef 5): C3 31, F3 34.
    ' Note values: 4 crotchet, 5 minim, 6 semibreve. Word 2: accent in bits 0-4, &H20000 tied.

    <Fact>
    Public Sub PlaysTwoStavesWithChordTieTempoGraceTremoloAndRepeat()
        Dim b As New ScoreWords(&H8004000, &H8004001) ' channels 0 and 1
        b.Slot(0, 0, Code2("CL", 1, 1), Code2("CL", 2, 5))
        b.Slot(0, 0, Code2("KS", 1, 8), Code2("KS", 2, 8))
        b.Slot(0, 0, Code2("TS", 0, &H404), Code3("TP", 0, 960), Code3("VO", 2, 11))
        b.Slot(0, 0, {Code("VC", 2, 4), 0, &H10029, 13})                ' bank MSB 0, program 41
        b.Slot(0, 0, NC(1, 4, 0, 0, 26, 28), NC(2, 5, 0, 0, 31))         ' chord C4 E4; C3
        b.Slot(96, 0, NC(1, 4, &H20000, 0, 30))                          ' G4 tied to ...
        b.Slot(192, 0, NC(1, 5, 0, 0, 30), NC(2, 5, 0, 0, 34))           ' ... G4; F3
        b.Slot(0, 384, Code2("OB", 0, 4))                                ' start repeat
        b.Slot(0, 0, NC(1, 5, 0, 1, 28, 27), NC(2, 6, 0, 0, 31))         ' grace D4 then E4; C3
        b.Slot(192, 0, NC(1, 5, 9, 0, 27))                               ' D4, tremolo
        b.Slot(0, 384, Code2("OB", 0, 5))                                ' end repeat
        b.Slot(0, 0, NC(1, 6, 0, 0, 26), NC(2, 6, 0, 0, 31))
        b.Slot(0, 384)
        b.Load()
        TakeMidiOut()
        Dim clock = Stopwatch.StartNew()
        Window().PlayScore()
        clock.Stop()
        Dim msgs = Array.ConvertAll(TakeMidiOut(), Function(l) Convert.ToInt32(l, 16))
        Assert.Equal({&HB1, &H28C1}, msgs.Take(2).ToArray())                ' the voice change
        msgs = msgs.Skip(2).ToArray()

        ' 1536 ticks of 625/960 ms, from the first note-on to the last note-off.
        Assert.InRange(clock.ElapsedMilliseconds, 900, 5000)
        Assert.All(msgs, Sub(m) Assert.Contains(m And &HEF, {&H80, &H81})) ' notes only, channels 0/1
        Dim ons = Array.FindAll(msgs, Function(m) (m And &HF0) = &H90)
        ' mf (the default) plays at 87 and VO 11 at 101 through the default dynamics map.
        Assert.All(ons, Sub(m) Assert.Equal(If((m And 1) = 0, 87, 101), m >> 16))
        Dim count = Function(ch As Integer, pitch As Integer) Array.FindAll(ons, Function(m) (m And &HFFFF) = (&H90 Or ch Or pitch << 8)).Length
        Assert.Equal(2, count(0, 60))
        Assert.Equal(3, count(0, 64))          ' once in bar 1, twice in the repeated bar
        Assert.Equal(1, count(0, 67))          ' the tied note sounds once
        Assert.Equal(2 * (1 + 16), count(0, 62)) ' grace note and 16 strokes of 12 ticks, twice
        Assert.Equal(4, count(1, 48))
        Assert.Equal(1, count(1, 53))
        Assert.Equal(ons.Length * 2, msgs.Length)
        ' Chord and bass start together; the tied G4 lasts past F3's start; the grace D4 comes
        ' before E4 each time; every note-on is ended later by its own note-off.
        Assert.Equal({&H573C90, &H574090, &H653091}, msgs.Take(3).ToArray())
        Dim iG4off = Array.IndexOf(msgs, &H574380), iF3on = Array.IndexOf(msgs, &H653591)
        Assert.True(iG4off > iF3on)
        Dim iGrace = Array.IndexOf(msgs, &H573E90)
        Assert.True(iGrace < Array.IndexOf(msgs, &H574090, 3))
        Dim sounding As New HashSet(Of Integer)
        For Each m In msgs
            If (m And &HF0) = &H90 Then Assert.True(sounding.Add(m And &HFF0F)) Else Assert.True(sounding.Remove(m And &HFF0F))
        Next
        Assert.Empty(sounding)
    End Sub

    <Fact>
    Public Sub InsertMIDIEventKeepsTimeOrderFromEntryZeroAndCopiesTheBytes()
        Dim w = Window()
        Invoke(w, "ResetEvents")
        Dim ev As Byte() = {1, &H90, 60, 100}
        Invoke(w, "InsertMIDIEvent", 10, 7, ev)
        ev(1) = &H80 : ev(2) = 61
        Invoke(w, "InsertMIDIEvent", 5, 0, ev)
        ev(2) = 62
        Invoke(w, "InsertMIDIEvent", 10, 0, ev)
        ev(2) = 63
        Invoke(w, "InsertMIDIEvent", 0, 0, ev)
        Invoke(w, "InsertMIDIEvent", 7, 0, New Byte() {0, &H10, &HC0, 3})
        Dim got As New List(Of String)
        Dim n = 0
        Do While MeventData(n).ptr >= 0
            got.Add(MeventData(n).time & ":" & Hex(MeventData(n).data) & ":" & MeventData(n).stave)
            n = MeventData(n).ptr
        Loop
        Assert.Equal({"0:1643F80:0", "5:1643D80:0", "7:3C010:0", "10:1643C90:7", "10:1643E80:0"}, got.ToArray())
    End Sub

    <Fact>
    Public Sub RepeatPlaysTheSectionTwiceTakingTheSecondTimeBarAndLeavesTheScoreAsItWas()
        Dim b As New ScoreWords(&H8004000)
        b.Slot(0, 0, Code2("CL", 1, 1))
        b.Slot(0, 0, Code2("KS", 1, 9))                                   ' G major: F sharp
        b.Slot(0, 0, Code2("TS", 0, &H404), Code3("TP", 0, 4000))
        b.Slot(0, 0, NC(1, 6, 0, 0, 29))                                  ' F#4
        b.Slot(0, 384, Code2("OB", 0, 4))
        b.Slot(0, 0, NC(1, 6, &H20000, 0, 27))                            ' D4 tied into ending 1
        b.Slot(0, 384, Nothing, 2)                                         ' first-time bar
        b.Slot(0, 0, NC(1, 6, 0, 0, 27))
        b.Slot(0, 384, Code2("OB", 0, 5), 3)                              ' end repeat, second-time bar
        b.Slot(0, 0, NC(1, 6, 0, 0, 28))
        b.Slot(0, 384)
        Dim s = b.Load()
        Dim before = CType(s.SCD.Clone(), Integer())
        Window().PlayScore()
        Dim ons As New List(Of String)
        Dim n = 0
        Do While MeventData(n).ptr >= 0
            If (MeventData(n).data And &HF0) = &H90 Then ons.Add(MeventData(n).time & ":" & ((MeventData(n).data >> 8) And &H7F))
            n = MeventData(n).ptr
        Loop
        Assert.Equal({"0:66", "384:62", "1152:62", "1536:64"}, ons.ToArray())
        Assert.Equal(before, s.SCD)                                        ' no absorbed-cluster mark left
        Assert.False(IgnoreUNDO)
        Assert.Equal(0, Window().repeat_ptr + Window().repeatbar_ptr + Window().psptr)
    End Sub

    Private Shared Function Window() As MDIWindow
        Start()
        Return VBRhapsody.My.MyProject.Forms.MDIWindow
    End Function

    Private Shared Sub Invoke(w As Object, name As String, ParamArray args() As Object)
        GetType(MDIWindow).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(w, args)
    End Sub

    Private Shared Function Code(name As String, st As Integer, len As Integer) As Integer
        Return AscW(name(0)) Or (AscW(name(1)) << 8) Or (st << 16) Or (len << 24)
    End Function
    Private Shared Function Code2(name As String, st As Integer, v As Integer) As Integer()
        Return {Code(name, st, 2), v}
    End Function
    Private Shared Function Code3(name As String, st As Integer, v As Integer) As Integer()
        Return {Code(name, st, 3), v, 0}
    End Function
    ''' <summary>A note cluster: value, word 2, then main notes followed by ngrace grace notes (on the beat).</summary>
    Private Shared Function NC(st As Integer, nv As Integer, flags As Integer, ngrace As Integer, ParamArray notes() As Integer) As Integer()
        Dim c As New List(Of Integer) From {Code("NC", st, 4 + notes.Length), nv, flags, (notes.Length - ngrace) Or (ngrace << 4) Or If(ngrace > 0, &H300, 0)}
        c.AddRange(notes)
        Return c.ToArray()
    End Function

    ''' <summary>A version 5 score built word by word: header, staves, format-0 system, headings, slots.</summary>
    Private Class ScoreWords
        Private ReadOnly w As New List(Of Integer)
        Public Sub New(ParamArray stdata1() As Integer)
            Dim nst = stdata1.Length
            w.AddRange({&H50414852, &H59444F53, &H302E3035, 13, &H43532A2A, 25, 10, nst, 0, 0, 0, 0, 0, 16, 0, &H1010100,
                        5, &H656D6954, &H654E2073, &H6F522077, &HD6E616D, 3, &H65697241, &HD6C,
                        5, &H656D6954, &H654E2073, &H6F522077, &HD6E616D})
            For Each d In stdata1
                w.AddRange({&H54532A2A, 12, 4, d, &H40000000, &H600060, 2, 13, 2, 13, 2, 13})
            Next
            w.AddRange({&H59532A2A, &H7000000 Or (11 + nst), 16, Code("SD", 0, 8 + nst), 0, 0, 400, 160, -1, -1})
            For i = 1 To nst : w.Add(&H600060) : Next
            w.AddRange({0, &H44482A2A, 3, 0})
        End Sub
        ''' <summary>A slot at beat, or a barline ending a bar of barlen, with its ending number in bits 16-18.</summary>
        Public Sub Slot(beat As Integer, barlen As Integer, Optional c1 As Integer() = Nothing, Optional c2 As Object = Nothing, Optional c3 As Integer() = Nothing)
            Dim ending = If(TypeOf c2 Is Integer, CInt(c2), 0)
            Dim codes = New List(Of Integer())({c1, TryCast(c2, Integer()), c3}).FindAll(Function(c) c IsNot Nothing)
            Dim len = 3 + codes.Sum(Function(c) c.Length)
            w.AddRange({&H4C532A2A, len Or (ending << 16) Or If(barlen > 0, &H80000000, 0), 16 Or (If(barlen > 0, barlen, beat) << 16)})
            codes.ForEach(Sub(c) w.AddRange(c))
        End Sub
        Public Function Load() As ScoreType
            Dim s = NewScore()
            w.Add(&H2A2A2A2A)
            w(12) = w.Count
            s.SCD = w.ToArray()
            s.cptr = s.NextSlot(4)
            Return s
        End Function
    End Class
End Class
