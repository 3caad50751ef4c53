Public Class StartupTests

    <Fact>
    Public Sub StartLoadsFontsChordsInstrumentsAndPorts()
        Start()
        Assert.True(VBRhapsody.My.MyProject.Forms.MDIWindow.IsMdiContainer)
        Assert.NotNull(pfont(6))
        Assert.Equal("C", GuitarChordNames(0, 0))
        Assert.Equal(1, NumInstruments)
        Assert.Equal("Stand-in MIDI Out", MIDIOutDevice(1).Info.Label.Trim(Chr(0)))
        Assert.NotEqual(0, MIDIOutDevice(1).DeviceHandle)
        Assert.Equal("Stand-in MIDI In", MIDIInDevice(1).Info.Label.Trim(Chr(0)))
        Assert.Equal(0, MIDIOutDevice(0).DeviceHandle)
    End Sub
End Class
