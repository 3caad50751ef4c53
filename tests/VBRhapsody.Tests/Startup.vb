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
