<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's own start-up once: showing the main window's default instance runs its
''' Load handler (fonts, symbols, guitar chords, MIDI devices, instruments, headings dialog).
''' Messages sent to the stand-in MIDI device are written to MidiOut.
''' </summary>
Module Startup
    Public ReadOnly MidiOut As String = Path.Combine(Path.GetTempPath(), "vbr-midi-out-" & Process.GetCurrentProcess().Id & ".txt")
    Private started As Boolean

    Public Sub Start()
        If started Then Exit Sub
        Environment.SetEnvironmentVariable("WINMM_MIDI_OUT", MidiOut)
        VBRhapsody.My.MyProject.Forms.MDIWindow.Show()
        started = True
    End Sub

    ''' <summary>A new score in slot 0 of Score(), set up as the program sets up each score.</summary>
    Public Function NewScore() As ScoreType
        Start()
        Dim s As New ScoreType
        s.ThisScNo = 0
        Score(0) = s
        CScNo = 0
        PScNo = 0
        Return s
    End Function

    ''' <summary>The words of the program's empty score (the Empty resource).</summary>
    Public Function EmptyScoreWords() As Integer()
        Dim b() As Byte = VBRhapsody.My.Resources.Empty
        Dim w(b.Length \ 4 - 1) As Integer
        Buffer.BlockCopy(b, 0, w, 0, b.Length)
        Return w
    End Function

    ''' <summary>A new score with these staves and no music: the program's empty score (the Empty
    ''' resource) with the staves added by AddStaves, as loadXMLfile starts a score.</summary>
    Public Function ScoreWithStaves(ParamArray staves() As StaveData) As ScoreType
        Dim s = NewScore()
        s.CopyScoreData(EmptyScoreWords())
        SetNewStaves(staves)
        s.cst = 0
        s.AddStaves(True, False)
        Return s
    End Function

    ''' <summary>A score of these staves (ScoreWithStaves) whose music is these slots' words.</summary>
    Public Function ScoreOfSlots(staves() As StaveData, ParamArray slots()() As Integer) As ScoreType
        Dim s = ScoreWithStaves(staves)
        Dim w As New List(Of Integer)(s.SCD)
        w.RemoveAt(w.Count - 1)
        For Each sl In slots : w.AddRange(sl) : Next
        w.Add(s.CodeNumber("****"))
        s.CopyScoreData(w.ToArray())
        Return s
    End Function

    ''' <summary>The words of a slot at this beat holding these codes. flags is the top half of word
    ''' 1: &amp;H8000 makes the slot a barline, its beat then the length of the bar it ends, and the
    ''' bits below give the barline's kind (2 first-time bar, 3 second-time bar).</summary>
    Public Function Slot(beat As Integer, flags As Integer, ParamArray codes()() As Integer) As Integer()
        Dim w As New List(Of Integer) From {&H4C532A2A, 3 Or (flags << 16), &H810 Or (beat << 16)}
        For Each c In codes : w.AddRange(c) : w(1) += c.Length : Next
        Return w.ToArray()
    End Function

    ''' <summary>
    ''' The slots from first (the score's first slot when 0) to the end, or count of them: each as
    ''' its beat and ":", or for a barline "|" and the length of the bar it ends, with "E" for an
    ''' end bar; then its codes, each as name and stave and, after "=", its further words in hex.
    ''' </summary>
    Public Function Dump(s As ScoreType, Optional first As Integer = 0, Optional count As Integer = -1) As String
        Dim r As New List(Of String), p = If(first = 0, s.NextSlot(4), first)
        Do Until s.EndOfScore(p) Or count = 0
            Dim t = If(s.IsBarline(p), "|" & s.GetNibble(p + 2, 1), s.GetNibble(p + 2, 1) & ":")
            If (s.SCD(p + 1) And &H100000) <> 0 Then t &= "E"
            Dim c = p + 3
            Do Until s.EndOfCodes(c)
                Dim words As New List(Of String)
                For k = 1 To (s.SCD(c) >> 24) - 1 : words.Add(Hex(s.SCD(c + k))) : Next
                t &= " " & s.SS(c) & s.Stave(c) & If(words.Count > 0, "=" & String.Join(",", words), "")
                c = s.NextCode(c)
            Loop
            r.Add(t)
            p = s.NextSlot(p) : count -= 1
        Loop
        Return String.Join(" ", r)
    End Function

    ''' <summary>A stave as the MIDI reader and loadXMLfile start one (data words &amp;H8034000,
    ''' &amp;H40000000, &amp;H600060), with this name, clef and key and no abbreviation or voice.</summary>
    Public Function PlainStave(name As String, clef As Integer, key As Integer) As StaveData
        Return New StaveData With {.stdata1 = &H8034000, .stdata2 = &H40000000, .stdata3 = &H600060,
            .stclef = clef, .stkey = key, .stname = name, .stabbreviation = "", .stvoice = ""}
    End Function

    ''' <summary>Puts these staves in NewStaves, which AddStaves and LoadMidiData make staves from:
    ''' the count in entry 0, the staves from entry 1.</summary>
    Public Sub SetNewStaves(staves() As StaveData)
        NewStaves(0).stdata1 = staves.Length
        staves.CopyTo(NewStaves, 1)
    End Sub

    ''' <summary>A new score made by the MIDI-file import (LoadMidiData): the time-ordered event
    ''' chain (time, stave, data; a last sentinel ends it) and the staves filled as the MIDI reader
    ''' fills them, then loaded with a pickup of this length.</summary>
    Public Function ScoreFromMidi(events(,) As Integer, pickup As Integer, ParamArray staves() As StaveData) As ScoreType
        Dim s = NewScore()
        Dim n = events.GetLength(0)
        ReDim MeventData(n - 1)
        For i = 0 To n - 1
            MeventData(i).ptr = If(i = n - 1, -1, i + 1)
            MeventData(i).time = events(i, 0) : MeventData(i).stave = events(i, 1) : MeventData(i).data = events(i, 2)
        Next
        SetNewStaves(staves)
        s.LoadMidiData(1, n, False, pickup)
        Return s
    End Function

    ''' <summary>A new score made by the MusicXML import (loadXMLfile) from this text, read from a
    ''' temporary file.</summary>
    Public Function ScoreFromMusicXml(xml As String) As ScoreType
        Dim s = NewScore()
        Dim f = Path.GetTempFileName()
        File.WriteAllText(f, xml)
        s.loadXMLfile(f)
        File.Delete(f)
        Return s
    End Function

    ''' <summary>The first word of a code: its two-letter name in the low two bytes, then its stave,
    ''' then its length in words.</summary>
    Public Function Code(name As String, st As Integer, len As Integer) As Integer
        Return AscW(name(0)) Or (AscW(name(1)) << 8) Or (st << 16) Or (len << 24)
    End Function

    ''' <summary>A one-note cluster code: stave, note value, word 2 (stalk, tie and accent bits), the note's position.</summary>
    Public Function OneNoteCluster(st As Integer, nv As Integer, flags As Integer, position As Integer) As Integer()
        Return {Code("NC", st, 5), nv, flags, 1, position}
    End Function

    ''' <summary>The messages the stand-in MIDI device has recorded since the last call.</summary>
    Public Function TakeMidiOut() As String()
        If Not File.Exists(MidiOut) Then Return New String() {}
        Dim lines() As String = File.ReadAllLines(MidiOut)
        File.Delete(MidiOut)
        Return lines
    End Function

    ''' <summary>
    ''' Runs job while a timer closes each modal message box it shows; returns the boxes' texts, one a
    ''' line ("" if none). Mono keeps a message box's text in its private field msgbox_text.
    ''' </summary>
    Public Function MessagesOf(job As Action) As String
        Dim texts As New List(Of String)
        Dim closer As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler closer.Tick, Sub()
                                    For Each f In New List(Of Windows.Forms.Form)(Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)())
                                        If f.Modal Then
                                            Dim text = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                            If text IsNot Nothing Then texts.Add(CStr(text.GetValue(f)))
                                            f.Close()
                                        End If
                                    Next
                                End Sub
        closer.Start()
        Try
            job()
        Finally
            closer.Stop()
            closer.Dispose()
        End Try
        Return String.Join(vbLf, texts)
    End Function
End Module
