''' <summary>
''' Layout: aligning and kerning bars (UpdateQueues with MoveNotecluster/MoveRest) and
''' building and removing formats with a stave selection (IsSelected, ScanSlotForObject).
''' </summary>
Public Class LayoutTests

    Const Xml As String = "<?xml version=""1.0""?>
<score-partwise version=""3.1""><part-list>
<score-part id=""P1""><part-name>Up</part-name></score-part><score-part id=""P2""><part-name>Down</part-name></score-part>
</part-list>
<part id=""P1""><measure number=""1"">
<attributes><divisions>2</divisions><key><fifths>0</fifths></key><time><beats>4</beats><beat-type>4</beat-type></time><clef><sign>G</sign><line>2</line></clef></attributes>
<note><pitch><step>C</step><octave>5</octave></pitch><duration>2</duration><type>quarter</type><stem>up</stem></note>
<note><pitch><step>D</step><octave>5</octave></pitch><duration>1</duration><type>eighth</type><stem>up</stem></note>
<note><pitch><step>E</step><octave>5</octave></pitch><duration>1</duration><type>eighth</type><stem>up</stem></note>
<note><pitch><step>F</step><octave>5</octave></pitch><duration>4</duration><type>half</type><stem>up</stem></note>
</measure><measure number=""2"">
<note><pitch><step>G</step><octave>5</octave></pitch><duration>4</duration><type>half</type><stem>up</stem></note>
<note><pitch><step>A</step><octave>5</octave></pitch><duration>4</duration><type>half</type><stem>up</stem></note>
<backup><duration>8</duration></backup>
<note><pitch><step>C</step><octave>5</octave></pitch><duration>2</duration><type>quarter</type><stem>down</stem></note>
<note><pitch><step>D</step><octave>5</octave></pitch><duration>2</duration><type>quarter</type><stem>down</stem></note>
<note><pitch><step>E</step><octave>5</octave></pitch><duration>2</duration><type>quarter</type><stem>down</stem></note>
<note><pitch><step>F</step><octave>5</octave></pitch><duration>2</duration><type>quarter</type><stem>down</stem></note>
</measure></part>
<part id=""P2""><measure number=""1"">
<attributes><divisions>2</divisions><key><fifths>0</fifths></key><time><beats>4</beats><beat-type>4</beat-type></time><clef><sign>F</sign><line>4</line></clef></attributes>
<note><rest/><duration>4</duration><type>half</type></note>
<note><pitch><step>C</step><octave>3</octave></pitch><duration>4</duration><type>half</type><stem>up</stem></note>
</measure><measure number=""2"">
<note><pitch><step>G</step><octave>2</octave></pitch><duration>8</duration><type>whole</type><stem>up</stem></note>
</measure></part></score-partwise>
"
    ''' <summary>KernScore takes out the empty slot that a clef put in and deleted leaves, and sums the score width from the slots.</summary>
    <Fact>
    Public Sub KernScoreRemovesEmptySlots()
        Dim s As ScoreType = ScoreFromMusicXml(Xml)
        Dim imported As String = Dump(s)
        Dim p As Integer = s.NextSlot(s.NextSlot(s.NextSlot(s.NextSlot(4))))
        s.cst = 1
        s.InsertClef("Before", 5, p, False)
        s.InsertClef("Delete", 0, p, False)
        Assert.True(s.SlotIsEmpty(p))
        s.KernScore(False)
        Assert.Equal(imported, Dump(s))
        Dim w As Integer = 16
        p = s.NextSlot(4)
        Do Until s.EndOfScore(p)
            w += s.Slotwidth(p) : p = s.NextSlot(p)
        Loop
        Assert.Equal(w, s.SCD(13))
    End Sub

    ''' <summary>Tidying a slot offsets the second of two close accidentals by 5 more, at most 15:
    ''' bits 12-15 of the note word, with nothing above them.</summary>
    <Fact>
    Public Sub CloseAccidentalsAreOffsetWithinTheirField()
        Dim s = ScoreOfSlots({PlainStave("S1", 1, 8)}, Slot(0, 0, {Code("NC", 1, 6), 4, 0, 2, &HD21, &HD23}))
        s.KernScore(False)
        Dim nc = s.NextSlot(s.NextSlot(s.NextSlot(4))) + 3
        Assert.Equal({15, 15}, {s.SCD(nc + 4) >> 12, s.SCD(nc + 5) >> 12})
    End Sub

    ''' <summary>
    ''' CreateFormat for stave 1 only: systems cut at barlines, each holding the selection, with
    ''' a width entry for each slot that has a barline, TS or stave-1 code, and the stave-2-only
    ''' slots folded into the entry before them. Then a format of all staves.
    ''' </summary>
    <Fact>
    Public Sub CreateFormatBuildsSystemsOfTheSelectionOrOfAllStaves()
        Dim s As ScoreType = PartScore()
        Dim fn As Integer
        MessagesOf(Sub() fn = s.CreateFormat(-1, 0, 12 Or (100 << 16), 2L, 600, 4000, 0, 0, 100, 100, "Part"))
        Assert.True(fn > 0)
        Dim systems, entries, folded As Integer
        Dim p As Integer = 4
        Do Until s.EndOfScore(p)
            If s.SSSS(p) = "**SY" AndAlso s.GetFnum(p) = fn Then
                systems += 1
                If systems > 1 Then Assert.True(s.IsBarline(s.PreviousBlock(p)))
                Dim sd As Integer = s.ScanSlotForCode(p, 0, "SD")
                Assert.Equal(2L, s.GetLong(sd + 5))
                Dim t As Integer = sd + 7 + s.SCD(7)
                For i = 2 To s.GetInt(t)
                    entries += 1 : folded += s.GetByte(t + i, 2)
                Next
            End If
            p = s.NextBlock(p)
        Loop
        Assert.True(systems > 1)
        Assert.Equal(2 + 8 * 3, entries)      ' clef and TS slots; per bar two minim slots and the barline
        Assert.Equal(8 * 2, folded)           ' per bar the two slots with stave-2 crotchets only
        ' A format of all staves, of eight 2/4 bars whose last is a single slot: that slot makes the
        ' last system, and the format reads back as of all staves.
        Dim n As String = "<note><pitch><step>C</step><octave>5</octave></pitch><duration>{0}</duration><type>{1}</type></note>"
        Dim part As String = String.Concat(Enumerable.Repeat("<measure>" & String.Format(n, 1, "eighth") & String.Format(n, 1, "eighth") & String.Format(n, 2, "quarter") & "</measure>", 7)) &
            "<measure>" & String.Format(n, 4, "half") & "</measure></part>"
        part = "<measure><attributes><divisions>2</divisions><key><fifths>0</fifths></key><time><beats>2</beats><beat-type>4</beat-type></time><clef><sign>G</sign><line>2</line></clef></attributes>" & part.Substring(9)
        s = ScoreFromMusicXml("<score-partwise><part-list><score-part id=""P1""/><score-part id=""P2""/></part-list><part id=""P1"">" & part & "<part id=""P2"">" & part & "</score-partwise>")
        MessagesOf(Sub() fn = s.CreateFormat(-1, 0, 10 Or (100 << 16), -1L, 300, 1000, 10, 10, 50, 50, "Full score"))
        Assert.Equal(-1L, s.GetFormatSelection(fn))
        p = 4
        Dim lastsystem As Integer
        Do Until s.EndOfScore(p)
            If s.SSSS(p) = "**SY" AndAlso s.GetFnum(p) = fn Then lastsystem = p
            p = s.NextBlock(p)
        Loop
        Assert.Equal("0: NC2=5,0,10000001,21 NC1=5,0,10000001,21", Dump(s, s.NextBlock(lastsystem)))
    End Sub

    ''' <summary>RemoveFormat takes out every system of the format, leaving the score as it was before CreateFormat.</summary>
    <Fact>
    Public Sub RemoveFormatTakesTheSystemsOut()
        Dim s As ScoreType = PartScore()
        Dim before() As Integer = CType(s.SCD.Clone(), Integer())
        Dim fn As Integer
        MessagesOf(Sub() fn = s.CreateFormat(-1, 0, 12 Or (100 << 16), 2L, 600, 4000, 0, 0, 100, 100, "Part"))
        Assert.True(s.SCD.Length > before.Length)
        s.RemoveFormat(fn, 0, False, False)
        Assert.Equal(before, s.SCD)
    End Sub

    ''' <summary>
    ''' Bars whose clusters or rest sit in the wrong slot for their voice: AlignScore moves them
    ''' (MoveNotecluster earlier/later, both stalk sides, MoveRest) to the slot at their beat.
    ''' </summary>
    <Theory>
    <InlineData("earlier", "0: NC1=4,0,1,20 NC2=4,0,1,20 96: NC2=4,0,10000001,20 NC1=4,0,10000001,20 192: NC1=4,0,10000001,20 288: NC1=4,0,1,20")>
    <InlineData("later", "0: NC1=4,0,1,20 NC2=5,0,1,20 96: NC1=4,0,10000001,20 192: NC2=4,0,10000001,20 NC1=4,0,10000001,20 288: NC1=4,0,1,20")>
    <InlineData("later-new-slot", "0: NC1=4,0,1,20 NC2=5,0,1,20 96: NC1=4,0,10000001,20 192: NC2=4,0,10000001,20")>
    <InlineData("two-voices", "0: NC1=4,0,1,20 NC2=4,0,1,20 NC2=4,10000,1,20 96: NC2=4,10000,10000001,60 NC2=4,0,10000001,60 NC1=4,0,10000001,20 192: NC1=4,0,10000001,20 288: NC1=4,0,1,20")>
    <InlineData("rest", "0: NC1=4,0,1,20 NC2=4,0,1,20 96: RS2=4,20 NC1=4,0,10000001,20 192: NC2=4,0,10000001,20 NC1=4,0,10000001,20 288: NC1=4,0,10000001,20")>
    Public Sub AlignScoreMovesCodesToTheirVoicesBeat(bar As String, expected As String)
        Dim s As ScoreType
        Select Case bar
            Case "earlier"
                s = MakeScore(Slot(0, 0, NC(1, 4), NC(2, 4)), Slot(96, 0, NC(1, 4)), Slot(192, 0, NC(1, 4), NC(2, 4)), Slot(288, 0, NC(1, 4)), Barline)
            Case "later"
                s = MakeScore(Slot(0, 0, NC(1, 4), NC(2, 5)), Slot(96, 0, NC(1, 4), NC(2, 4)), Slot(192, 0, NC(1, 4)), Slot(288, 0, NC(1, 4)), Barline)
            Case "later-new-slot"
                s = MakeScore(Slot(0, 0, NC(1, 4), NC(2, 5)), Slot(96, 0, NC(1, 4), NC(2, 4)), Barline)
            Case "two-voices"
                s = MakeScore(Slot(0, 0, NC(1, 4), NC(2, 4), NC(2, 4, True)), Slot(96, 0, NC(1, 4)),
                              Slot(192, 0, NC(1, 4), NC(2, 4), NC(2, 4, True)), Slot(288, 0, NC(1, 4)), Barline)
            Case Else
                s = MakeScore(Slot(0, 0, NC(1, 4), NC(2, 4)), Slot(96, 0, NC(1, 4)), Slot(192, 0, NC(1, 4), RS(2, 4)), Slot(288, 0, NC(1, 4), NC(2, 4)), Barline)
        End Select
        s.AlignScore(True)
        Assert.Equal("0: CL2=101 CL1=101 0: TS0=404 " & expected & " |384", Dump(s))
    End Sub

    ' ---- building scores -------------------------------------------------------------------

    ''' <summary>Two staves, 8 bars: stave 1 minims, stave 2 crotchets.</summary>
    Private Shared Function PartScore() As ScoreType
        Dim bars As New List(Of Integer())
        For i = 1 To 8
            bars.AddRange({Slot(0, 0, NC(1, 5), NC(2, 4)), Slot(96, 0, NC(2, 4)), Slot(192, 0, NC(1, 5), NC(2, 4)), Slot(288, 0, NC(2, 4)), Barline})
        Next
        Dim s As ScoreType = MakeScore(bars.ToArray())
        s.KernScore(False)
        Return s
    End Function

    ''' <summary>The barline closing a 4/4 bar.</summary>
    Private Shared ReadOnly Barline As Integer() = Slot(384, &H8001)

    ''' <summary>Two treble staves with no key, a 4/4 slot, then the given slots.</summary>
    Private Shared Function MakeScore(ParamArray slots()() As Integer) As ScoreType
        Dim all As New List(Of Integer()) From {Slot(0, 0, {Code("TS", 0, 2), &H404})}
        all.AddRange(slots)
        Return ScoreOfSlots({PlainStave("S1", 1, 0), PlainStave("S2", 1, 0)}, all.ToArray())
    End Function

    ''' <summary>A one-note cluster on the middle line: nv 4 crotchet, 5 minim; stalk up or down.</summary>
    Private Shared Function NC(st As Integer, nv As Integer, Optional down As Boolean = False) As Integer()
        Return OneNoteCluster(st, nv, If(down, &H10000, 0), 32)
    End Function

    Private Shared Function RS(st As Integer, nv As Integer) As Integer()
        Return {Code("RS", st, 3), nv, 32}
    End Function

End Class
