''' <summary>Score engine: load/save, undo/redo, cursor and score facts, clef/key/time, marks.</summary>
Public Class ScoreEditingTests
    ''' <summary>
    ''' Each test process gets its own temp folder, named by process id, so parallel runs in
    ''' separate processes never share the .vbr files written below.
    ''' </summary>
    Private Shared ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "vbr-score-files-" & Process.GetCurrentProcess().Id)).FullName

    ''' <summary>Two treble staves and a 4/4 slot, as loadXMLfile builds them, saved and loaded as a .vbr.</summary>
    Private Shared Function Loaded() As ScoreType
        ' Clef code 1 is treble and 5 is bass, as FromMidi and ClefKeyAndTime use them.
        Dim s = ScoreWithStaves(PlainStave("Stave1", 1, 8), PlainStave("Stave2", 1, 8))
        ' Inserting before the end marker puts a 4/4 slot after the clef slot; it dumps as
        ' TS0=404.
        s.InsertTimesig("Before", New Integer() {4, 4}, s.EndOfScore())
        ' SaveScore adds the .vbr extension itself. Reloading into a fresh score makes every test
        ' that uses Loaded start from words that have been through a file.
        s.SaveScore(Path.Combine(Dir, "t"), True)
        s = NewScore()
        s.LoadScore(Path.Combine(Dir, "t.vbr"))
        Return s
    End Function

    ''' <summary>MusicXML through loadXMLfile: treble C5 D5 E5(half) | G4(whole); bass C3 | G2.</summary>
    Private Shared Function FromXml() As ScoreType
        ' A two-bar part: {0} and {1} are the clef sign and line, {2} and {3} the notes of each
        ' bar. With divisions 1, a duration of 1 is a crotchet and 4 a semibreve.
        Dim m = "<measure><attributes><divisions>1</divisions><key><fifths>0</fifths></key><time><beats>4</beats><beat-type>4</beat-type></time><clef><sign>{0}</sign><line>{1}</line></clef></attributes>{2}</measure><measure>{3}</measure>"
        Dim n = "<note><pitch><step>{0}</step><octave>{1}</octave></pitch><duration>{2}</duration><type>{3}</type></note>"
        Return ScoreFromMusicXml("<?xml version=""1.0""?>" & vbLf & "<score-partwise><part-list><score-part id=""P1""/><score-part id=""P2""/></part-list><part id=""P1"">" &
            String.Format(m, "G", 2, String.Format(n, "C", 5, 1, "quarter") & String.Format(n, "D", 5, 1, "quarter") & String.Format(n, "E", 5, 2, "half"), String.Format(n, "G", 4, 4, "whole")) &
            "</part><part id=""P2"">" & String.Format(m, "F", 4, String.Format(n, "C", 3, 4, "whole"), String.Format(n, "G", 2, 4, "whole")) & "</part></score-partwise>")
    End Function

    ''' <summary>LoadMidiData of (time, stave, data) events on a treble and a bass stave, with a pickup.</summary>
    Private Shared Function FromMidi(ev(,) As Integer, pickup As Integer) As ScoreType
        Return ScoreFromMidi(ev, pickup, PlainStave("Stave1", 1, 8), PlainStave("Stave2", 5, 8))
    End Function

    ''' <summary>
    ''' A copy, so the snapshot stays fixed while later edits change s.SCD.
    ''' </summary>
    Private Shared Function Words(s As ScoreType) As Integer()
        Return CType(s.SCD.Clone(), Integer())
    End Function

    <Fact>
    Public Sub SaveLoadBlankAndCopy()
        Dim s = Loaded()
        Dim w = Words(s)
        s.SaveScore(Path.Combine(Dir, "a"), True)
        Assert.Equal(Path.Combine(Dir, "a.vbr"), s.SavedFilename)
        Assert.Equal("a", s.Name)
        ' A write that fails (a full disk) is shown, and the score stays modified under its old name.
        Process.Start("ln", "-s /dev/full """ & Path.Combine(Dir, "full.vbr") & """").WaitForExit()
        s.Modified = True
        Assert.NotEqual("", MessagesOf(Sub() s.SaveScore(Path.Combine(Dir, "full"), True)))
        ' After the failed save, the score is still marked modified and SavedFilename still points
        ' at a.vbr.
        Assert.Equal({"True", Path.Combine(Dir, "a.vbr")}, {s.Modified.ToString(), s.SavedFilename})
        Dim bytes = File.ReadAllBytes(s.SavedFilename)
        ' The file is the score words and nothing else, four bytes each, so its last four bytes
        ' are the end word.
        Assert.Equal(w.Length * 4, bytes.Length)
        Assert.Equal(w(w.Length - 1), BitConverter.ToInt32(bytes, bytes.Length - 4))
        Dim t = NewScore()
        t.LoadScore(Path.Combine(Dir, "a.vbr"))
        Assert.Equal(w, t.SCD)
        ' A score loaded from a file saves with an empty name and False and shows nothing. A new
        ' score asked with True is told to use Save as.
        Assert.Equal("", MessagesOf(Sub() t.SaveScore("", False)))
        Assert.Equal("Use 'Save as...' to save this file", MessagesOf(Sub() NewScore().SaveScore("", True)))
        ' The blank template keeps the staves and the clef slot only, and loads.
        s.SaveBlankScore(Path.Combine(Dir, "b.vbr"))
        t = NewScore()
        t.LoadScore(Path.Combine(Dir, "b.vbr"))
        Assert.Equal({"Stave1", "Stave2"}, t.GetStaveList().ToArray())
        Dim p = t.NextSlot(4)
        ' The blank template keeps the clef slot and puts the end marker right after it, so the
        ' notes and the 4/4 slot are gone.
        Assert.Equal("0: CL2=101 CL1=101", Dump(t, p, 1))
        Assert.Equal("****", t.SSSS(t.NextSlot(p)))
        File.WriteAllText(Path.Combine(Dir, "c.vbr"), "This is a text file.")
        Assert.Equal("This is not a RHAPSODY score", Assert.Throws(Of Exception)(Sub() t.LoadScore(Path.Combine(Dir, "c.vbr"))).Message)
        ' CopyScoreData takes the words as they are; the end marker stays the last word.
        t = NewScore()
        ' The copy keeps every word, so the end marker is found at the end of the copied words.
        t.CopyScoreData(w)
        Assert.Equal(w, t.SCD)
        Assert.Equal("****", t.SSSS(t.EndOfScore()))
    End Sub

    <Fact>
    Public Sub UndoRedoByMarkerGroups()
        Dim s = Loaded()
        Assert.False(s.CanUndo())
        Dim w0 = Words(s)
        s.InsertClef("After", 5, s.cptr, False)
        ' AddMarker closes an undo group. Each Undo or Redo below moves by a whole group, not by a
        ' single edit.
        s.AddMarker()
        Dim w1 = Words(s)
        ' SetNewStaves supplies the stave that AddStaves appends. The added stave and the
        ' ClearBlock then form one group, undone in one step.
        SetNewStaves({PlainStave("Stave3", 1, 8)})
        s.cst = 2
        s.AddStaves(True, False)
        s.ClearBlock(-1, -1, 1, 3, "Everything")
        s.AddMarker()
        Dim w2 = Words(s)
        ' Word 7 holds the stave count, so it is 3 after the stave is added.
        Assert.Equal(3, s.SCD(7))
        s.Undo()
        Assert.Equal(w1, s.SCD)
        Assert.True(s.CanUndo() And s.CanRedo())
        s.Undo()
        Assert.Equal(w0, s.SCD)
        Assert.False(s.CanUndo())
        s.Redo()
        Assert.Equal(w1, s.SCD)
        s.Redo()
        Assert.Equal(w2, s.SCD)
        Assert.False(s.CanRedo())
        s.Undo()
        ' A new edit group after an Undo drops the redo history.
        s.InsertTempVolExp("At", "TP", s.cptr, 90, 0, False, False)
        s.AddMarker()
        Assert.False(s.CanRedo())
    End Sub

    <Fact>
    Public Sub CursorAndScoreFacts()
        ' 3/4 at tempo 100 after a crotchet pickup: C5 (stave 1) and C3 (stave 2), E5, G5
        Dim s = FromMidi({{0, 0, &H20 Or 3 << 8 Or 4 << 16}, {0, 0, &H10 Or 100 << 8}, {96, 1, &H90 Or 72 << 8}, {96, 2, &H90 Or 48 << 8},
            {192, 1, &H80 Or 72 << 8}, {288, 1, &H90 Or 76 << 8}, {576, 1, &H80 Or 76 << 8}, {576, 1, &H90 Or 79 << 8},
            {672, 1, &H80 Or 79 << 8}, {672, 2, &H80 Or 48 << 8}, {99999, 0, 0}}, 96)
        ' first is the first slot after the header words at 4. b1 and b2 are the first two
        ' barlines, and last is the slot just before the end marker.
        Dim first = s.NextSlot(4), b1 = s.NextBar(first), b2 = s.NextBar(b1), last = s.PreviousSlot(s.EndOfScore())
        Assert.Equal(first, s.SetPointerTo("Start", 0))
        Assert.Equal(last, s.SetPointerTo("End", 0))
        Assert.True(s.HasAnnacrucis())
        Assert.Equal(96, s.AnnacrucisRest())
        Assert.Equal(b1, s.SetPointerTo("Bar", 1))
        s.SetCursorTo("Bar", 2)
        Assert.Equal(b2, s.cptr)
        Assert.Equal(0, s.NRehearsalLetters())
        ' Setting bits 16-18 of the barline's word b1+1 to 4 makes that bar count as a rehearsal
        ' letter, so Letter 1 finds it.
        s.PutBits(b1 + 1, &H70000, &H40000)
        Assert.Equal(1, s.NRehearsalLetters())
        Assert.Equal(b1, s.SetPointerTo("Letter", 1))
        Dim nbars, time As Integer
        s.GetScoreInfo(nbars, time)
        Assert.Equal({2, 3600}, {nbars, time})
        Assert.Equal({"Stave1", "Stave2"}, s.GetStaveList().ToArray())
        s.RepositionCursor(4, 1, 0)
        Assert.Equal(first, s.cptr)
        Dim moves = {"Right", "RightShift", "Left", "LeftShift", "RightCtrl", "LastSlot", "LeftCtrl", "DownCtrl", "Up"}
        Dim want = {s.NextSlot(first), b1, s.PreviousSlot(b1), first, last, s.PreviousSlot(last), first, first, first}
        ' Each move starts from where the previous one left the cursor. The move's name is joined
        ' to the pointer so that a failure shows which move went wrong.
        For i = 0 To moves.Length - 1
            s.MoveCursor(moves(i))
            Assert.Equal(moves(i) & want(i), moves(i) & s.cptr)
        Next
        ' DownCtrl and Up together leave the cursor on stave 2 at position 1.
        Assert.Equal({2, 1}, {s.cst, s.cpos})
        ' A click 30 to the right of a slot's left edge and 16 below stave 2's top line
        Dim p = s.NextSlot(s.NextSlot(s.NextSlot(first)))
        Dim slptr As Object = Nothing, stave As Object = Nothing, pos As Object = Nothing, x As Object = Nothing, y As Object = Nothing, code As Object = Nothing, sl2 As Object = Nothing, cd As Object = Nothing, xo As Object = Nothing, yo As Object = Nothing
        s.ScanScoreForXY(s.ScanScoreForPointer(p) + 30, 464, 0, slptr, stave, pos, x, y, code, sl2, cd, xo, yo)
        ' The returned y, 448, is stave 2's top line, 16 above the click at 464.
        Assert.Equal({p, 2, -2, 448}, {slptr, stave, pos, y})
        ' In a page format each slot has an entry in the system's width table (entry 1 is the system's)
        Dim fn As Integer
        ' Selection 6 covers staves 1 and 2, in the same bit scheme where 2 is stave 1 alone and
        ' -1 is all staves.
        MessagesOf(Sub() fn = s.CreateFormat(-1, 0, 12 Or (100 << 16), 6L, 600, 4000, 0, 0, 100, 100, "F"))
        Dim sd = 4
        ' The loop walks blocks until it reaches the first system block of the new format.
        Do : sd = s.NextBlock(sd) : Loop Until s.SSSS(sd) = "**SY" AndAlso s.GetFnum(sd) = fn
        sd = s.ScanSlotForCode(sd, 0, "SD")
        Dim slw As Object = Nothing, num As Object = Nothing
        p = s.NextSlot(s.NextSlot(4))
        s.ScanScoreForSlptr(fn, p, slw, num)
        ' slw is the base of the width table and num is slot p's entry. Entry 1 belongs to the
        ' system, entry 2 to the clef slot, and entry 3 to p.
        Assert.Equal({sd + 9, 3}, {slw, num})
        ' The x is the system's left edge (SD word 3) plus the widths in byte 0 of entries 1 and
        ' 2, plus one. That lands just inside slot p. The y is 112 below the system top (SD word
        ' 4), which falls on stave 1.
        x = s.SCD(sd + 3) + s.GetByte(slw + 1, 0) + s.GetByte(slw + 2, 0) + 1
        s.ScanScoreForXY(x, s.SCD(sd + 4) + 112, fn, slptr, stave, pos, x, y, code, sl2, cd, xo, yo)
        Assert.Equal({p, 1, -2}, {slptr, stave, pos})
    End Sub

    <Fact>
    Public Sub ClefKeyAndTime()
        Dim s = FromXml()
        s.cst = 1
        ' The header slots come in order: clef, key, time, then the first note slot.
        Dim cl = s.NextSlot(4), ks = s.NextSlot(cl), ts = s.NextSlot(ks), p = s.NextSlot(ts)
        ' nc is the note word's offset inside the slot, so it still applies to whatever slot p
        ' points at after insertions. Masking with 3F leaves the position, and 21 is C5 on treble.
        Dim nc = s.ScanSlotForCode(p, 1, "NC") + 4 - p
        Assert.Equal(&H21, s.SCD(p + nc) And &H3F)
        ' A bass clef before the first notes moves them 12 steps up: same pitch (C5) under the new clef
        Assert.Equal(p, s.InsertClef("Before", 5, p, True))
        Assert.Equal("0: CL1=105", Dump(s, p, 1))
        p = s.NextSlot(p)
        Assert.Equal(&H2D, s.SCD(p + nc) And &H3F)
        s.ScanScoreUpto(p, 1, True)
        Assert.Equal(&H2D, s.CodePitch(1, 72))
        ' Deleting the clef with True moves the notes back to 21.
        s.InsertClef("Delete", 0, s.NextSlot(ts), True)
        p = s.NextSlot(s.NextSlot(ts))
        Assert.Equal(&H21, s.SCD(p + nc) And &H3F)
        ' Next: the first slot with room for a clef on stave 2 is the time signature slot
        s.cst = 2
        ' Next searches forward from the clef slot for room on stave 2 and finds it in the time
        ' signature slot.
        Assert.Equal(ts, s.InsertClef("Next", 4, cl, False))
        Assert.Equal("0: CL2=504 TS0=404", Dump(s, ts, 1))
        ' With cst set to 2, only stave 2's key changes, while KS1 stays 8.
        Assert.True(s.InsertKeySig("At", 10, ks, False))
        Assert.Equal("0: KS2=A KS1=8", Dump(s, ks, 1))
        p = s.NextSlot(s.NextSlot(ts))
        Assert.True(s.InsertKeySig("Before", 9, p, False))
        Assert.Equal("0: KS2=A09", Dump(s, p, 1))
        Assert.True(s.InsertTimesig("At", New Integer() {3, 4}, ts))
        Dim b = s.NextBar(p)
        Assert.True(s.InsertTimesig("After", New Integer() {2, 4}, b))
        Assert.Equal("0: TS0=402", Dump(s, s.NextSlot(b), 1))
        Assert.True(s.InsertTimesig("Delete", New Integer() {0, 0}, s.NextSlot(b)))
        ' Placing a time signature before a slot in mid-bar is refused with this message.
        Assert.Equal("Time signatures must always be placed at the start of a bar.", MessagesOf(Sub() Assert.False(s.InsertTimesig("Before", New Integer() {2, 4}, s.PreviousSlot(b)))))
        s.InsertTimesigAtEnd(&H403)
        ' The end key signature gets a code on each stave, while the time signature is a single
        ' stave-0 code.
        s.InsertKeysigAtEnd(7)
        s.InsertEndBarline()
        Assert.Equal("0: TS0=403 0: KS2=7 KS1=7 0:E OB0=3", Dump(s, s.PreviousSlot(s.PreviousSlot(s.PreviousSlot(s.EndOfScore())))))
    End Sub

    <Fact>
    Public Sub MarksAtTheCursor()
        Dim s = Loaded()
        ' The End pointer is the 4/4 slot, so every mark below lands there, on stave 1 at position
        ' 2.
        s.cptr = s.SetPointerTo("End", 0) : s.cst = 1 : s.cpos = 2
        Dim p = s.cptr
        Assert.True(s.InsertTempVolExp("At", "TP", p, 100, 2, False, False))
        Assert.True(s.InsertTempVolExp("At", "VO", p, 80, 0, False, False))
        Assert.True(s.InsertTempVolExp("At", "EX", p, 3, 1, False, False))
        Assert.True(s.InsertVoiceChange("At", p, &H40000005, "Piano"))
        s.InsertMidiMessage("At", "Main volume", "100")
        ' Each mark goes in ahead of the ones already in the slot, so they read back in reverse
        ' order before TS. Tempo 100 shows as 64 and volume 80 as 50.
        Assert.Equal("0: MD1=64,0,0,302C6342,78782C37,D VC1=0,5,6E616950,D6F EX0=3,1 VO1=50,0 TP0=64,2 TS0=404", Dump(s, p, 1))
        Dim td(15) As Integer
        ResetTrillDefinitions(td)
        td(3) = 12345
        Assert.True(s.InsertTrillDefinitions("At", td))
        Dim back As Object = New Integer(15) {}
        s.ScanScoreForTrillDefinitions(back)
        Assert.Equal(td, back)
        Assert.True(s.InsertText("At", "Allegro", True, False))
        Assert.Equal("Allegro", s.GetTextAtCursor())
        Dim tx = s.ScanSlotForCode(p, 1, "TX")
        ' A new text has 10 in word 1's low half, a negative nibble 1, and the top bit set in word
        ' 2. AutospaceText clears those extras.
        Assert.Equal(&H10, s.SCD(tx + 1) And &HFFFF)
        Assert.True(s.GetNibble(tx + 1, 1) < 0)
        Assert.Equal(&H80000000, s.SCD(tx + 2))
        s.AutospaceText(False)
        Assert.Equal({&H10, 0}, {s.SCD(tx + 1), s.SCD(tx + 2)})
        Assert.True(s.InsertGuitarChord("At", 1, "C#"))
        Assert.StartsWith("0: GC1=10,1,D2343 ", Dump(s, p, 1))
        ' After the guitar chord, bits 29 and 30 of the slot's word p+1 are both set.
        Assert.Equal(&H60000000, s.SCD(p + 1) And &H60000000)
    End Sub

    <Fact>
    Public Sub GuitarChordBeforeAndAfterGoInTheNewSlot()
        Dim s = Loaded()
        s.cptr = s.SetPointerTo("End", 0) : s.cst = 1 : s.cpos = 0
        Dim p = s.cptr
        Assert.True(s.InsertGuitarChord("Before", 1, "C#"))
        ' Before opens a new slot at p and moves the 4/4 slot after it, so the cursor stays at p,
        ' now on the new slot.
        Assert.Equal(p, s.cptr)
        Assert.Equal("0: GC1=0,1,D2343 0: TS0=404", Dump(s, p))
        Assert.True(s.InsertGuitarChord("After", 2, "D"))
        ' After opens a slot following p, still ahead of the 4/4 slot, and moves the cursor onto
        ' it.
        Assert.Equal(s.NextSlot(p), s.cptr)
        Assert.Equal("0: GC1=0,1,D2343 0: GC1=0,2,D44 0: TS0=404", Dump(s, p))
    End Sub
End Class
