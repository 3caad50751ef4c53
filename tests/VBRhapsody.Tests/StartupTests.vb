Imports System.Windows.Forms
Public Class StartupTests

    <Fact>
    Public Sub StartLoadsFontsChordsInstrumentsAndPorts()
        ' Start does its work at most once per test run, so these checks see whatever state the
        ' main window's Load handler left, even if another test ran it first.
        Start()
        Assert.NotNull(pfont(6))
        Assert.Equal("C", GuitarChordNames(0, 0))
        Assert.Equal(1, NumInstruments)
        ' The assertions require entry 1 of each MIDI device array to have an opened handle, while
        ' entry 0 of the output array keeps a zero handle.
        Assert.NotEqual(0, MIDIOutDevice(1).DeviceHandle)
        Assert.NotEqual(0, MIDIInDevice(1).DeviceHandle)
        Assert.Equal(0, MIDIOutDevice(0).DeviceHandle)
    End Sub
End Class

Public Class WindowTests
    ''' <summary>
    ''' Unlike PlainStave, this takes data words 1 and 2 as given, so each stave can carry its own
    ''' channel and voice bits; every stave gets clef 1 and key 8.
    ''' </summary>
    Private Shared Function Stave(name As String, d1 As Integer, d2 As Integer) As StaveData
        Return New StaveData With {.stname = name, .stabbreviation = "", .stvoice = "", .stdata1 = d1, .stdata2 = d2, .stclef = 1, .stkey = 8}
    End Function

    <Fact>
    Public Sub RepositioningCursorSendsStaveProgramChange()
        ' Worked example from the expected messages: Violin's word 2 &H40010302 sends bank MSB 0,
        ' bank LSB 2 and program 1, each one less than its stored byte, on channel 3 from the low
        ' nibble of word 1; Flute's &H49 sends program &H48 on channel 5.
        Dim s = ScoreWithStaves(Stave("Violin", &H8434023, &H40010302), Stave("Viola", &H8434024, &H40000000), Stave("Flute", &H18434025, &H49))
        ' This discards messages recorded while the score was set up, so the next assertion sees
        ' only those the cursor move sends.
        TakeMidiOut()
        s.RepositionCursor(4, 1, 0)
        Assert.Equal({"0000B3", "0220B3", "0001C3"}, TakeMidiOut())
        s.RepositionCursor(4, 2, 0) ' program byte 0: no change
        Assert.Empty(TakeMidiOut())
        s.RepositionCursor(4, 3, 0) ' port 1, no bank bytes
        Assert.Equal({"0048C5"}, TakeMidiOut())
    End Sub

    <Fact>
    Public Sub MidiInputRaisesEachFedMessage()
        Start()
        Dim feed = Path.GetTempFileName()
        ' Each line is a message in hex with the status byte last. The third comes back as "507B1"
        ' because Hex drops the leading zero of the integer the handler receives.
        File.WriteAllLines(feed, {"7F3C90", "3C80", "0507B1"})
        Environment.SetEnvironmentVariable("WINMM_MIDI_IN", feed)
        Dim got As New List(Of String)
        Dim h As MidiInputPort.MidiMsgArrivedEventHandler = Sub(m, t)
                                                                SyncLock got : got.Add(Hex(m)) : End SyncLock
                                                            End Sub
        AddHandler MIDIInDevice(1).MidiMsgArrived, h
        MIDIInDevice(1).StartMidiIn()
        Dim w = Stopwatch.StartNew()
        ' Messages arrive on another thread, so the test polls for up to five seconds and locks
        ' the list on each add.
        Do While got.Count < 3 And w.ElapsedMilliseconds < 5000 : Threading.Thread.Sleep(20) : Loop
        MIDIInDevice(1).StopMidiIn()
        RemoveHandler MIDIInDevice(1).MidiMsgArrived, h
        Assert.Equal({"7F3C90", "3C80", "507B1"}, got)
    End Sub

    <Fact>
    Public Sub InstrumentReadersAnswerFromShippedData()
        Start()
        Dim ins = MIDIInstrument(1)
        Assert.Equal(3, ins.Generation())
        Assert.Equal({"GM Sounds", "Drum Kits", "XG Voices"}, ins.GetSectionNames())
        Dim vc As New VoiceChangeData With {.sectionname = "GM Sounds", .instrumentname = "Acoustic Grand Piano", .stylename = "Dark"}
        Assert.Equal({"Acoustic Grand Piano", "Violin"}, ins.GetInstrumentNames(vc))
        Assert.Equal({"Standard", "Bright", "Dark"}, ins.GetStyles(vc))
        Assert.False(ins.GetWithKeymapFlag(vc))
        Assert.True(ins.GetVCvalues(vc))
        ' Passing this word back through SetVCValues recovers the section, instrument and style
        ' names, so the word alone identifies the voice.
        Assert.Equal(&H10301, vc.stdata2)
        Dim back As New VoiceChangeData
        ins.SetVCValues(&H10301, back)
        Assert.Equal({"GM Sounds", "Acoustic Grand Piano", "Dark"}, {back.sectionname, back.instrumentname, back.stylename})
        vc = New VoiceChangeData With {.sectionname = "XG Voices", .groupname = "Strings", .instrumentname = "Viola"}
        Assert.Equal({"Pianos", "Strings"}, ins.GetGroupNames(vc))
        Assert.Equal({"Violin", "Viola"}, ins.GetInstrumentNames(vc))
        Assert.True(ins.GetVCvalues(vc))
        ins.SetVCValues(vc.stdata2, back)
        Assert.Equal({"XG Voices", "Strings", "Viola"}, {back.sectionname, back.groupname, back.instrumentname})
        Assert.True(ins.GetWithKeymapFlag(New VoiceChangeData With {.sectionname = "Drum Kits"}))
        ' Kit &H800109 names key 35 itself. For key 36 it falls back to the name that kit &H800101
        ' gives.
        Assert.Equal({"Room Kick", "Acoustic Bass Drum", "Bass Drum 1"}, {ins.GetDrumName(&H800109, 35), ins.GetDrumName(&H800101, 35), ins.GetDrumName(&H800109, 36)})
        ' Text of its own: a group followed by another section, a key name right before its ":",
        ' and a key that only a later kit lists.
        Dim own As New MIDIInstrumentType With {
            .tonesfile = String.Join(vbCrLf, "SECTION A", "WITHGROUPS TRUE", "GROUP G", "#1 One", "SECTION B", "#2 Two", ""),
            .keymaps = String.Join(vbCrLf, "SECTION K1", "MSB 127", "K35 Kick:#9,Room Kick", "SECTION K2", "MSB 127", "K36 Snare", "")}
        ' A new SECTION ends group G, so "Two" in section B is not listed under it.
        Assert.Equal({"One"}, own.GetInstrumentNames(New VoiceChangeData With {.sectionname = "A", .groupname = "G"}))
        ' The name is the text before the colon. Key 36 appears only in kit K2, so looking it up
        ' in the first kit gives the placeholder.
        Assert.Equal({"Kick", "<key not listed>"}, {own.GetDrumName(&H800101, 35), own.GetDrumName(&H800101, 36)})
    End Sub

    <Fact>
    Public Sub GuitarChordsAreFoundByValue()
        Dim s = NewScore()
        Dim key, type As Integer
        For i = 0 To 11
            For j = 0 To 11
                ' Every entry of the 12 by 12 table must map back to its own row and column; a
                ' value in no entry, such as -5, gives key -1.
                s.GetGchordKeyType(GuitarChords(i, j), key, type)
                Assert.Equal({i, j}, {key, type})
            Next
        Next
        s.GetGchordKeyType(-5, key, type)
        Assert.Equal(-1, key)
    End Sub

    ''' <summary>The stave selector as the program shows it, twice: each time it lists the current
    ''' score's staves, ticks all or none, and closes with the button's answer.</summary>
    <Fact>
    Public Sub StaveSelectorListsStavesEachTimeItOpensTicksAllOrNoneAndCloses()
        ScoreWithStaves(Stave("Violin", &H8434020, 0), Stave("Viola", &H8434021, 0))
        Dim f = VBRhapsody.My.MyProject.Forms.StaveSelector
        ' The timer clicks whichever button answer holds, so one handler closes the first showing
        ' with OK and the second with Cancel.
        Dim seen As New List(Of String), answer As Button = f.OK_Button
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               ' The timer keeps ticking between and after the two showings, so
                               ' ticks while the dialog is hidden do nothing.
                               If Not f.Visible Then Exit Sub
                               Dim items = String.Join(",", f.CheckedListBox1.Items.Cast(Of String))
                               ' Button1 ticks every stave and Button2 clears them all. The count
                               ' is read between the two clicks, giving "2 0" for two staves.
                               f.Button1.PerformClick()
                               Dim all = f.CheckedListBox1.CheckedItems.Count
                               f.Button2.PerformClick()
                               seen.Add(items & " " & all & " " & f.CheckedListBox1.CheckedItems.Count)
                               answer.PerformClick()
                           End Sub
        t.Start()
        Try
            Assert.Equal(DialogResult.OK, f.ShowDialog())
            answer = f.Cancel_Button
            Assert.Equal(DialogResult.Cancel, f.ShowDialog())
        Finally
            t.Dispose()
        End Try
        Assert.Equal({"Violin,Viola 2 0", "Violin,Viola 2 0"}, seen)
    End Sub

    <Fact>
    Public Sub HeadingsDialogShowsTabPagesWithAlignmentButtons()
        Start()
        Dim d = VBRhapsody.My.MyProject.Forms.HeadingsDialog
        d.Show()
        For j = 0 To 6
            d.TabControl1.SelectedIndex = j
            ' Pending window messages are handled here, so the tab change takes effect before the
            ' radio buttons' visibility is read.
            Application.DoEvents()
            Dim shown = RBC.Cast(Of RadioButton).Where(Function(r) r.Visible).Select(Function(r) r.Text)
            Dim expect = {"Left", "Right", "Centred", "Inside", "Outside", "Top", "Bottom"}
            ' Only the last tab shows Top and Bottom; every other tab shows just the first five
            ' alignments.
            Assert.Equal(If(j = 6, expect, expect.Take(5)), shown)
        Next
        d.Hide()
    End Sub
End Class
