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

    ''' <summary>The messages the stand-in MIDI device has recorded since the last call.</summary>
    Public Function TakeMidiOut() As String()
        If Not File.Exists(MidiOut) Then Return New String() {}
        Dim lines() As String = File.ReadAllLines(MidiOut)
        File.Delete(MidiOut)
        Return lines
    End Function
End Module
