Imports System.Drawing
Imports System.Windows.Forms

''' <summary>Score engine: transposition, block edits, staves, formats, headings, MainModule helpers.</summary>
Public Class BlockStaveAndFormatTests

    ''' <summary>A new score with one stave per clef given: stave i on channel i - 1, named "Si",
    ''' abbreviated "si".</summary>
    Friend Shared Function Blank(ParamArray clefs() As Integer) As ScoreType
        Dim staves(clefs.Length - 1) As StaveData
        For i = 1 To clefs.Length
            staves(i - 1) = New StaveData With {.stdata1 = i - 1, .stdata3 = &H600060, .stclef = clefs(i - 1), .stkey = 8,
                .stname = "S" & i, .stabbreviation = "s" & i, .stvoice = ""}
        Next
        Return ScoreWithStaves(staves)
    End Function

    Const Xml As String = "<score-partwise><part-list><score-part id=""P1""/><score-part id=""P2""/></part-list>
<part id=""P1""><measure><attributes><divisions>1</divisions><key><fifths>1</fifths></key><time><beats>4</beats><beat-type>4</beat-type></time>
<clef><sign>G</sign><line>2</line></clef></attributes>
<note><pitch><step>C</step><octave>5</octave></pitch><duration>1</duration><type>quarter</type></note>
<note><pitch><step>D</step><octave>5</octave></pitch><duration>1</duration><type>quarter</type></note>
<note><pitch><step>E</step><octave>5</octave></pitch><duration>1</duration><type>quarter</type></note>
<note><pitch><step>F</step><alter>1</alter><octave>5</octave></pitch><duration>1</duration><type>quarter</type></note></measure>
<measure><note><pitch><step>G</step><octave>5</octave></pitch><duration>4</duration><type>whole</type></note></measure></part>
<part id=""P2""><measure><attributes><divisions>1</divisions><key><fifths>1</fifths></key><time><beats>4</beats><beat-type>4</beat-type></time>
<clef><sign>F</sign><line>4</line></clef></attributes>
<note><pitch><step>C</step><octave>3</octave></pitch><duration>4</duration><type>whole</type></note></measure>
<measure><note><pitch><step>G</step><octave>2</octave></pitch><duration>4</duration><type>whole</type></note></measure></part>
</score-partwise>"

    ''' <summary>Two bars in G major, 4/4: treble C D E F# | G, bass C | G.</summary>
    Friend Shared Function Load() As ScoreType
        Return ScoreFromMusicXml(Xml)
    End Function

    ''' <summary>The n-th slot holding a note cluster.</summary>
    Friend Shared Function NoteSlot(s As ScoreType, n As Integer) As Integer
        Dim p = s.NextSlot(4)
        Do Until s.EndOfScore(p)
            If s.ScanSlotForCode(p, -1, "NC") Then n -= 1 : If n = 0 Then Return p
            p = s.NextSlot(p)
        Loop
        Return 0
    End Function

    ''' <summary>From the first note on: "|" for a barline, else the slot's beat.</summary>
    Friend Shared Function Beats(s As ScoreType) As String
        Dim r As New List(Of String), p = NoteSlot(s, 1)
        Do Until s.EndOfScore(p)
            r.Add(If(s.IsBarline(p), "|", CStr(s.GetNibble(p + 2, 1))))
            p = s.NextSlot(p)
        Loop
        Return String.Join(" ", r)
    End Function

    ''' <summary>The SD code of the first system of format fn.</summary>
    Friend Shared Function SD(s As ScoreType, Optional fn As Integer = 0) As Integer
        Dim p = 4
        Do : p = s.NextBlock(p) : Loop Until s.SSSS(p) = "**SY" AndAlso s.GetFnum(p) = fn
        Return s.ScanSlotForCode(p, -1, "SD")
    End Function

    ''' <summary>Stave st's data as GetStaveData reads it, into a 32-word pitch map.</summary>
    Friend Shared Function StaveDataOf(s As ScoreType, st As Integer) As StaveData
        Dim d As New StaveData
        ReDim d.stpitchmap(31)
        s.GetStaveData(d, st)
        Return d
    End Function

    Friend Shared Function StaveName(s As ScoreType, st As Integer) As String
        Return StaveDataOf(s, st).stname
    End Function

    ''' <summary>Runs job on another thread and fails, rather than hangs, if it does not end.</summary>
    Friend Shared Sub Within(job As Action)
        Dim err As Exception = Nothing, t As New Threading.Thread(Sub()
                                                                     Try
                                                                         job()
                                                                     Catch ex As Exception
                                                                         err = ex
                                                                     End Try
                                                                 End Sub)
        t.IsBackground = True
        t.Start()
        Assert.True(t.Join(30000), "The job did not end")
        If err IsNot Nothing Then Throw New Exception("The job failed", err)
    End Sub

    <Fact>
    Public Sub TranspositionMovesNotesKeysAndChords()
        Dim s = Load(), ks = s.NextSlot(s.NextSlot(4))
        s.cptr = NoteSlot(s, 1) : s.cst = 1 : s.cpos = 0
        s.InsertGuitarChord("Before", GuitarChords(0, 3), GuitarChordNames(0, 3))
        ' G major up a tone is A major: every note a step higher, the chord Cm7 becomes Dm7.
        s.TransposeScore(2)
        Assert.Equal("0: KS2=B KS1=B", Dump(s, ks, 1))
        Assert.Equal("0: GC1=0,302,D376D44 0: NC2=6,0,10000001,20 NC1=4,0,10000001,22", Dump(s, s.cptr, 2))
        ' Stave 1 up a semitone more is B flat major: D becomes E flat, the chord Ebm7, a longer name.
        Within(Sub() s.TransposeStave(1, 1))
        Assert.Equal("0: KS2=B KS1=6", Dump(s, ks, 1))
        Assert.Equal("0: GC1=0,303,376D6245,D 0: NC2=6,0,10000001,20 NC1=4,0,10000001,23", Dump(s, s.cptr, 2))
        ' Without keys: stave 2 (still A major) up a semitone, D to E flat, A to B flat.
        s.TransposeBlock(-1, -1, 2, 2, 1, False, -1)
        Assert.Equal("0: KS2=B KS1=6", Dump(s, ks, 1))
        Assert.Equal("0: NC2=6,0,20000001,4221 NC1=4,0,10000001,23", Dump(s, NoteSlot(s, 1), 1))
        Assert.Equal("0: NC2=6,0,20000001,421E NC1=6,0,10000001,27", Dump(s, NoteSlot(s, 5), 1))
        Dim d1 = s.GetStaveData1(1)
        s.cst = 1
        s.ChangeTransposeInterval(3)
        Assert.Equal(d1 + &H300, s.GetStaveData1(1))
        ' A key change keeps the key it follows (byte 1) when transposed with keys.
        s.cst = 2
        s.InsertKeySig("Before", 9, NoteSlot(s, 5), False)
        s.TransposeScore(2)
        Assert.Equal("0: KS2=B0B", Dump(s, s.PreviousSlot(NoteSlot(s, 5)), 1))
    End Sub

    <Fact>
    Public Sub BlockEditsChangeTheSelectionOnly()
        Dim s = Load()
        s.sbptr = NoteSlot(s, 2) : s.ebptr = NoteSlot(s, 3) : s.sbst = 1 : s.ebst = 1
        s.ShiftBlock(2, 1, False)
        Assert.Equal("0: NC2=6,0,10000001,1F NC1=4,0,10000001,21 96: NC1=4,0,10000001,24 192: NC1=4,0,10000001,25 288: NC1=4,0,10000001,24", Dump(s, NoteSlot(s, 1), 4))
        s.ModifyBlock(3, 11, 3, 3, 0)
        Assert.Equal("0 96 144 192 | 0", Beats(s))
        s.ModifyBlock(4, 3, 0, 3, 0)
        ' An octave for the second note only, when the first note's code comes later in the slot.
        Dim two = ScoreOfSlots({PlainStave("S1", 1, 8)}, Slot(0, 0, OneNoteCluster(1, 4, &H10000, &H21), OneNoteCluster(1, 4, 0, &H25)))
        two.sbptr = NoteSlot(two, 1) : two.ebptr = two.sbptr : two.sbst = 1 : two.ebst = 1
        two.ModifyBlock(3, 12, 0, 1, 0)
        Assert.Equal("0: NC1=4,10000,2,1A,21 NC1=4,0,1,25", Dump(two, two.sbptr, 1))
        s.ReTailBlock(s.sbptr, s.ebptr, 1, 1, 2)
        Assert.Equal(&H10003, s.SCD(NoteSlot(s, 3) + 5))
        Assert.Equal(0, s.SCD(NoteSlot(s, 4) + 5))
        s.cptr = NoteSlot(s, 1) : s.cst = 1 : s.cpos = 0
        s.ChangeNoteValue(5, False)
        Assert.Equal("0: NC2=6,0,10000001,1F NC1=5,0,10000001,21", Dump(s, NoteSlot(s, 1), 1))
        ' Clearing the two selected notes leaves the next one (F sharp) alone.
        s.ClearBlock(s.sbptr, s.ebptr, 1, 1, "Notes and rests")
        Assert.Equal("192: NC1=4,0,10000001,24", Dump(s, NoteSlot(s, 2), 1))
        Assert.Equal("0: NC2=6,0,10000001,1C NC1=6,0,10000001,25", Dump(s, NoteSlot(s, 3), 1))
        s.ClearScore()
        Assert.Equal("0: CL2=5 CL1=1", Dump(s, 0, 1))
        Assert.True(s.EndOfScore(s.NextSlot(s.NextSlot(4))))
    End Sub

    <Fact>
    Public Sub BlockIsReBarredCopiedAndInsertedIntoAnotherScore()
        Dim s = Load()
        s.InsertTimesig("At", {2, 4}, s.NextSlot(s.NextSlot(s.NextSlot(4))))
        s.sbptr = NoteSlot(s, 1) : s.ebptr = NoteSlot(s, 5) : s.sbst = 1 : s.ebst = 2
        s.ReBarBlock()
        Assert.Equal("0 96 | 0 96 | 0", Beats(s))
        ReDim Preserve Score(1)
        Score(1) = s : s.ThisScNo = 1
        Dim d = Load()
        ' Bar 2 of the source (E, F sharp) goes in before the destination's E, on stave 2.
        d.cptr = NoteSlot(d, 3) : d.cst = 2
        Assert.True(s.CopyBlock(NoteSlot(s, 3), NoteSlot(s, 4), 1, 1, 0, "Everything", True, 0))
        Assert.Equal("0 96 0 96 192 288 | 0", Beats(d))
        Assert.Equal("0: NC2=4,0,10000001,23 96: NC2=4,0,10000001,24", Dump(d, NoteSlot(d, 3), 2))
        ' The words of the source's first note slot go in after the destination's first.
        Dim p = NoteSlot(s, 1), w(s.GetNibble(p + 1, 0) - 1) As Integer
        Array.Copy(s.SCD, p, w, 0, w.Length)
        d.cptr = NoteSlot(d, 1)
        d.InsertData(w, 2)
        Assert.Equal(Dump(d, NoteSlot(d, 1), 1), Dump(d, NoteSlot(d, 2), 1))
        Assert.Equal("0 0 96 0 96 192 288 | 0", Beats(d))
        ' With the cursor at the destination's end, the source's bar 2 (both staves) goes on the end.
        Dim last = d.PreviousSlot(d.EndOfScore())
        d.cptr = d.EndOfScore() : d.cst = 1
        Assert.True(s.CopyBlock(NoteSlot(s, 3), NoteSlot(s, 4), 1, 2, 0, "Everything", True, 0))
        Assert.Equal("0: NC2=6,0,10000001,1C NC1=6,0,10000001,25 0: NC1=4,0,10000001,23 96: NC1=4,0,10000001,24 0:", Dump(d, last))
        ' Inserting source stave 2, whose slots of stave 1 alone are left out, keeps the slots in order.
        d = Load()
        d.cptr = NoteSlot(d, 3) : d.cst = 1
        Assert.True(s.CopyBlock(NoteSlot(s, 1), NoteSlot(s, 5), 2, 2, 0, "Everything", True, 0))
        Assert.Equal("0: NC1=6,0,10000001,1F |192 |192 0: NC1=6,0,10000001,1C 192: NC1=4,0,10000001,23", Dump(d, d.NextSlot(NoteSlot(d, 2)), 5))
    End Sub

    <Fact>
    Public Sub StavesAreAddedMovedPutAndDeleted()
        Dim s = Blank(1, 5, 1), cl = s.NextSlot(4)
        Assert.Equal(3, s.SCD(7))
        Assert.Equal("0: CL3=1 CL2=5 CL1=1", Dump(s, cl, 1))
        s.MoveStave(1)
        Assert.Equal("S2", StaveName(s, 1))
        Assert.Equal("S1", StaveName(s, 2))
        Assert.Equal("0: CL3=1 CL1=5 CL2=1", Dump(s, 0, 1))
        ' New data for stave 3 while the cursor is on stave 1.
        STD = StaveDataOf(s, 3)
        STD.stname = "Flute and piccolo" : STD.stdata1 = STD.stdata1 Or &H2000000 : STD.stpitchmap(0) = &H1020304 : STD.stdata3 = &H500040 : STD.stdata2 = &H10203
        s.cst = 1
        s.PutStaveData(3)
        Dim d = StaveDataOf(s, 3)
        Assert.Equal({"Flute and piccolo", "s3"}, {d.stname, d.stabbreviation})
        Assert.Equal(&H1020304, d.stpitchmap(0))
        Assert.Equal({&H2000002, &H10203}, {s.GetStaveData1(3), s.GetStaveData2(3)})
        Assert.Equal(&H500040, d.stdata3)
        Dim p = SD(s)
        Assert.Equal({&H600060, &H600060, &H500040}, {s.SCD(p + 7), s.SCD(p + 8), s.SCD(p + 9)})
        ' Moving stave 2 down takes its SD word along; moving it back restores them.
        s.MoveStave(2)
        Assert.Equal({&H500040, &H600060}, {s.SCD(p + 8), s.SCD(p + 9)})
        s.MoveStave(2)
        s.DeleteStave(1)
        Assert.Equal(2, s.SCD(7))
        Assert.Equal("S1", StaveName(s, 1))
        Assert.Equal("Flute and piccolo", StaveName(s, 2))
        Assert.Equal("0: CL2=1 CL1=1", Dump(s, 0, 1))
        p = SD(s)
        Assert.Equal({&H600060, &H500040, 0}, {s.SCD(p + 7), s.SCD(p + 8), s.SCD(p + 9)})
        ' Stave 31 below stave 30 takes the last bit of the first selection word, and an SD word.
        s = Blank(Enumerable.Repeat(1, 30).ToArray())
        SetNewStaves({PlainStave("S31", 1, 8)})
        s.cst = 30
        s.AddStaves(True, False)
        Assert.Equal({31, 8 + 31}, {s.SCD(7), s.SCD(SD(s)) >> 24})
        ' A format of staves 2 and 32 keeps its 64-bit selection, and moving stave 31 down takes
        ' stave 32's bit into the first word.
        SetNewStaves({PlainStave("S32", 1, 8)})
        s.cst = 31
        s.AddStaves(True, False)
        Dim fn = 0, sel = (1L << 32) Or 4L
        MessagesOf(Sub() fn = s.CreateFormat(-1, 0, 12 Or (100 << 16), sel, 600, 4000, 0, 0, 100, 100, "High"))
        Assert.Equal(sel, s.GetFormatSelection(fn))
        s.MoveStave(31)
        Assert.Equal((1L << 31) Or 4L, s.GetLong(SD(s, fn) + 5))
    End Sub

    <Fact>
    Public Sub FormatIsCreatedReadReformattedAndRepaginated()
        Dim s = Load(), hits(1) As Integer
        ReDim Preserve Canvas(2)
        For f = 0 To 1
            Dim c As New CanvasType With {.ScNo = 0, .fnum = f, .MdiParent = VBRhapsody.My.MyProject.Forms.MDIWindow}, k = f
            c.Show()
            AddHandler c.Invalidated, Sub() hits(k) += 1
            Canvas(f + 1) = c
        Next
        Try
            Assert.Equal({0, False, -1L, &H6640000C}, {s.GetFormats().Count, s.FormatExists(1), s.GetFormatSelection(1), s.GetFormatParas(1)})
            Dim fn = 0
            MessagesOf(Sub() fn = s.CreateFormat(-1, 1, &H664000C, 6L, 2100, 2970, 100, 120, 150, 160, "A4 parts"))
            Assert.Equal(1, fn)
            Assert.Equal({0, 1}, hits)
            Assert.Equal({"1 A4 parts"}, s.GetFormats().ToArray())
            Assert.Equal({True, False, 6L}, {s.FormatExists(1), s.FormatExists(2), s.GetFormatSelection(1)})
            Dim pw, pl, tm, bm, lm, rm As Integer
            s.GetAllMargins(1, pw, pl, tm, bm, lm, rm)
            Assert.Equal({2100, 2970, 150, 160, 100, 120}, {pw, pl, tm, bm, lm, rm})
            ' One page: the page count is byte 1 of the paragraph word.
            Assert.Equal({1, &H664010C}, {s.GetFormatOpt(1), s.GetFormatParas(1)})
            s.PutFormatOpt(1, 0)
            Assert.Equal(0, s.GetFormatOpt(1))
            Dim p = 4
            Do : p = s.NextBlock(p) : Loop Until s.SSSS(p) = "**SY" AndAlso s.GetByte(p + 1, 2) = 1
            MessagesOf(Sub() s.ReformatSystem(p, 300, 1500, 0, 0, 0))
            Assert.Equal(300, s.SCD(s.ScanSlotForCode(p, -1, "SD") + 3))
            MessagesOf(Sub() s.ReformatSystem(p, 0, 0, 0, 0, 4))
            Assert.Equal({0, 2}, hits)
            ' Repaginating from the last system keeps the page count.
            Assert.Equal(&H664010C, s.GetFormatParas(1))
            Assert.Equal(15, s.RemoveSystem(p, True))
            Assert.Equal(0, s.GetFormats().Count)
        Finally
            Canvas(1).Close() : Canvas(2).Close()
            ReDim Canvas(0)
        End Try
    End Sub

    <Fact>
    Public Sub BarsAreResetKernedAndTheScoreReset()
        Dim s = Load()
        s.cptr = NoteSlot(s, 1) : s.cst = 1 : s.cpos = 0
        s.ChangeNoteValue(5, False)
        s.ResetBar(NoteSlot(s, 2))
        Assert.Equal("0 192 288 384 | 0", Beats(s))
        Assert.Contains("Too many notes on stave 1", s.ReportText)
        ' An empty slot left in the bar goes when the bar is kerned.
        s.cptr = NoteSlot(s, 2)
        s.InsertGuitarChord("Before", GuitarChords(0, 0), "C")
        s.InsertGuitarChord("Delete", 0, "")
        Assert.Equal("0 192 192 288 384 | 0", Beats(s))
        s.KernBar(NoteSlot(s, 2), False)
        Assert.Equal("0 192 288 384 | 0", Beats(s))
        s.cptr = NoteSlot(s, 1)
        s.ChangeNoteValue(4, False)
        s.ResetScore()
        Assert.Equal("0 96 192 288 | 0", Beats(s))
        Assert.Equal("", s.ReportText)
    End Sub

    <Fact>
    Public Sub HeadingsAndFontsComeBack()
        Dim s = Blank(1), cfg = VBRhapsody.Settings.Default
        s.SetDefaultHeadings()
        s.GetHeadings()
        Assert.Equal(cfg.PageNoText, HeaderText(7))
        Assert.Equal(cfg.Hpos1, HeaderPos(1))
        Assert.Equal(cfg.Font1.Name, HeaderFont(1).Name)
        Dim sans = FontFamily.GenericSansSerif.Name
        HeaderText(1) = "Sonata" : HeaderFont(1) = New Font(sans, 20, FontStyle.Bold) : HeaderPos(1) = 2
        HeaderText(6) = "Footer text" : HeaderPos(6) = 1
        s.SetHeadings()
        HeaderText(1) = "" : HeaderText(6) = "" : HeaderPos(1) = 0
        s.GetHeadings()
        Assert.Equal({"Sonata", "Footer text", cfg.PageNoText}, {HeaderText(1), HeaderText(6), HeaderText(7)})
        Assert.Equal({2, 1}, {HeaderPos(1), HeaderPos(6)})
        Assert.Equal(sans & " Bold 20", HeaderFont(1).Name & " " & HeaderFont(1).Style.ToString() & " " & HeaderFont(1).Size)
        s.InsertFont(1, "DejaVu Sans Mono")
        s.InsertFont(2, "Serif")
        Assert.Equal({"DejaVu Sans Mono", "Serif", "Times New Roman"}, {s.GetFontByNumber(1), s.GetFontByNumber(2), s.GetFontByNumber(3)})
        Assert.Equal("**ST", s.SSSS(s.NextBlock(4)))
    End Sub

    <Fact>
    Public Sub MainModuleHelpers()
        Start()
        Assert.Equal({"C5", "Bb5", ""}, {NoteName(60), NoteName(70), NoteName(0)})
        Assert.Equal({60, 46, 127, -1}, {NoteNumber("C5"), NoteNumber("Bb3"), NoteNumber("G10"), NoteNumber("G#10")})
        Dim sans = FontFamily.GenericSansSerif.Name, f = GetFont(sans & ".Bold Italic", 12)
        Assert.Equal(sans & " Bold, Italic 12", f.Name & " " & f.Style.ToString() & " " & f.Size)
        Dim n As New NumericUpDown With {.Minimum = 0, .Maximum = 10}
        SetValue(n, 20)
        Assert.Equal(10D, n.Value)
        Dim c As New ComboBox
        c.Items.AddRange({"8", "10", "12"})
        SetIndex(c, 9)
        Assert.Equal(1, c.SelectedIndex)
    End Sub

    <Fact>
    Public Sub PortSettingsFindDeviceAndInstrument()
        Start()
        Dim cfg = VBRhapsody.Settings.Default
        Try
            cfg.Port2Settings = "Stand-in MIDI Out," & String.Join(",", Enumerable.Repeat("General MIDI", 16)) & ","
            cfg.Port3Settings = "No such device," & String.Join(",", Enumerable.Repeat("None", 16)) & ","
            LoadMidiSetupData()
            Assert.Same(MIDIOutDevice(1), FindMIDIDevice(&H10000003))
            Assert.Equal("General MIDI", FindMIDIInstrument(&H10000003).MIDIinstrumentname)
            Assert.Same(MIDIOutDevice(0), FindMIDIDevice(&H20000003))
            Assert.Equal("No device allocated", FindMIDIInstrument(&H20000003).MIDIinstrumentname)
        Finally
            cfg.Port2Settings = "" : cfg.Port3Settings = ""
            MIDIDeviceMap = {1, 1, 1, 1}
            MIDIInstrumentMap = New Integer(3, 15) {}
        End Try
    End Sub

    <Fact>
    Public Sub CodeStringRefusesBadUserNames()
        Start()
        Assert.Equal("", MessagesOf(Sub() Assert.Equal("Archimedes", CodeString("Ab cd", True))))
        Assert.Contains("upper and lower case", MessagesOf(Sub() Assert.Equal("Archimedes", CodeString("Abc-defgh", True))))
        Assert.Contains("at least 6", MessagesOf(Sub() Assert.Equal("Archimedes", CodeString("Ab. cd. e", True))))
    End Sub
End Class
