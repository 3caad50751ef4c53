''' <summary>Score engine jobs 1-5: load/save, undo/redo, cursor and score facts, clef/key/time, marks.</summary>
Partial Public Class EngineTests1
    Private Shared ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "vbr-e1-" & Process.GetCurrentProcess().Id)).FullName

    ''' <summary>Empty resource, staves and a 4/4 slot as loadXMLfile builds them, saved and loaded as a .vbr.</summary>
    Private Shared Function Loaded(Optional nst As Integer = 2) As ScoreType
        Dim s = NewScore()
        Dim b() As Byte = VBRhapsody.My.Resources.Empty
        Dim w(b.Length \ 4 - 1) As Integer
        Buffer.BlockCopy(b, 0, w, 0, b.Length)
        s.CopyScoreData(w)
        AddNew(s, 0, nst)
        s.InsertTimesig("Before", New Integer() {4, 4}, s.EndOfScore())
        s.SaveScore(Path.Combine(Dir, "t"), True)
        s = NewScore()
        s.LoadScore(Path.Combine(Dir, "t.vbr"))
        Return s
    End Function

    ''' <summary>AddStaves of n treble staves without key below stave cst.</summary>
    Private Shared Sub AddNew(s As ScoreType, cst As Integer, n As Integer)
        NewStaves(0).stdata1 = n
        For i = 1 To n
            NewStaves(i) = New StaveData With {.stdata1 = &H8034000, .stdata2 = &H40000000, .stdata3 = &H600060,
                .stclef = 1, .stkey = 8, .stname = "Stave" & (cst + i), .stabbreviation = "", .stvoice = ""}
        Next
        s.cst = cst
        s.AddStaves(True, False)
    End Sub

    Private Shared Function Words(s As ScoreType) As Integer()
        Return CType(s.SCD.Clone(), Integer())
    End Function

    ''' <summary>The codes of the slot at p, each as its words in hex.</summary>
    Private Shared Function Codes(s As ScoreType, p As Integer) As String
        Dim r = ""
        p += 3
        Do Until s.SS(p) = "**"
            For k = 0 To (s.SCD(p) >> 24) - 1 : r &= Hex(s.SCD(p + k)) & " " : Next
            r &= "| " : p = s.NextCode(p)
        Loop
        Return r.TrimEnd(" "c, "|"c)
    End Function

    ''' <summary>Runs act, closing the modal message box it shows; returns the message ("" if none).</summary>
    Private Shared Function MsgOf(act As Action) As String
        Dim text = ""
        Dim t As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms
                                   If f.Modal Then
                                       text = CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f))
                                       f.Close() : Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        Try
            act()
        Finally
            t.Stop()
        End Try
        Return text
    End Function

    <Fact>
    Public Sub Job1_SaveLoadBlankAndCopy()
        Dim s = Loaded()
        Dim w = Words(s)
        s.SaveScore(Path.Combine(Dir, "a"), True)
        Assert.Equal(Path.Combine(Dir, "a.vbr"), s.SavedFilename)
        Assert.Equal("a", s.Name)
        Dim bytes = File.ReadAllBytes(s.SavedFilename)
        Assert.Equal(w.Length * 4, bytes.Length)
        Assert.Equal(w(w.Length - 1), BitConverter.ToInt32(bytes, bytes.Length - 4))
        Dim t = NewScore()
        t.LoadScore(Path.Combine(Dir, "a.vbr"))
        Assert.Equal(w, t.SCD)
        Assert.Equal("", MsgOf(Sub() t.SaveScore("", False)))
        Assert.Equal("Use 'Save as...' to save this file", MsgOf(Sub() NewScore().SaveScore("", True)))
        ' The blank template keeps the staves and the clef slot only, and loads.
        s.SaveBlankScore(Path.Combine(Dir, "b.vbr"))
        t = NewScore()
        t.LoadScore(Path.Combine(Dir, "b.vbr"))
        Assert.Equal({"Stave1", "Stave2"}, t.GetStaveList().ToArray())
        Dim p = t.NextSlot(4)
        Assert.Equal("2024C43 101 | 2014C43 101", Codes(t, p))
        Assert.Equal("****", t.SSSS(t.NextSlot(p)))
        File.WriteAllText(Path.Combine(Dir, "c.vbr"), "This is a text file.")
        Assert.Equal("This is not a RHAPSODY score", Assert.Throws(Of Exception)(Sub() t.LoadScore(Path.Combine(Dir, "c.vbr"))).Message)
        ' CopyScoreData takes the words as they are; the end marker stays the last word.
        t = NewScore()
        t.CopyScoreData(w)
        Assert.Equal(w, t.SCD)
        Assert.Equal("****", t.SSSS(t.EndOfScore()))
    End Sub

    <Fact>
    Public Sub Job2_UndoRedoByMarkerGroups()
        Dim s = Loaded()
        Assert.False(s.CanUndo())
        Dim w0 = Words(s)
        s.InsertClef("After", 5, s.cptr, False)
        s.AddMarker()
        Dim w1 = Words(s)
        AddNew(s, 2, 1)
        s.ClearBlock(-1, -1, 1, 3, "Everything")
        s.AddMarker()
        Dim w2 = Words(s)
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
        s.InsertTempVolExp("At", "TP", s.cptr, 90, 0, False, False)
        s.AddMarker()
        Assert.False(s.CanRedo())
    End Sub

    <Fact>
    Public Sub Job5_MarksAtTheCursor()
        Dim s = Loaded()
        s.cptr = s.SetPointerTo("End", 0) : s.cst = 1 : s.cpos = 2
        Dim p = s.cptr
        Assert.True(s.InsertTempVolExp("At", "TP", p, 100, 2, False, False))
        Assert.True(s.InsertTempVolExp("At", "VO", p, 80, 0, False, False))
        Assert.True(s.InsertTempVolExp("At", "EX", p, 3, 1, False, False))
        Assert.True(s.InsertVoiceChange("At", p, &H40000005, "Piano"))
        s.InsertMidiMessage("At", "Main volume", "100")
        Assert.Equal("701444D 64 0 0 302C6342 78782C37 D | 5014356 0 5 6E616950 D6F | 3005845 3 1 | 3014F56 50 0 | 3005054 64 2 | 2005354 404", Codes(s, p))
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
        Assert.Equal(&H10, s.SCD(tx + 1) And &HFFFF)
        Assert.True(s.GetNibble(tx + 1, 1) < 0)
        Assert.Equal(&H80000000, s.SCD(tx + 2))
        s.AutospaceText(False)
        Assert.Equal({&H10, 0}, {s.SCD(tx + 1), s.SCD(tx + 2)})
        Assert.True(s.InsertGuitarChord("At", GuitarChords(1, 0), GuitarChordNames(1, 0)))
        Assert.Equal("4014347 10 1 D2343", Codes(s, p).Split("|"c)(0).Trim())
        Assert.Equal(&H60000000, s.SCD(p + 1) And &H60000000)
    End Sub
End Class
