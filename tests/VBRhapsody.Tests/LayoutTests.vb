''' <summary>
''' Layout jobs: aligning and kerning bars (UpdateQueues with MoveNotecluster/MoveRest) and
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
    ' Where each cluster and rest of Xml belongs: beat in its bar, code and stave.
    Const XmlBeats As String = "0:NC1,RS2 96:NC1 144:NC1 192:NC1,NC2 | 0:NC1,NC1,NC2 96:NC1 192:NC1,NC1 288:NC1"

    ''' <summary>AlignScore runs each slot of an imported score through UpdateQueues and leaves every cluster on its beat.</summary>
    <Fact>
    Public Sub AlignScoreLeavesImportedClustersOnTheirBeats()
        Dim s As ScoreType = ScoreFromMusicXml(Xml)
        Assert.Equal(XmlBeats, Walk(s))
        s.AlignScore(True)
        Assert.Equal(XmlBeats, Walk(s))
        Assert.Equal("", s.ReportText)
    End Sub

    ''' <summary>KernScore on an imported score leaves every cluster on its beat and the score width summed from the slots.</summary>
    <Fact>
    Public Sub KernScoreKeepsImportedClustersOnTheirBeats()
        Dim s As ScoreType = ScoreFromMusicXml(Xml)
        s.KernScore(False)
        Assert.Equal(XmlBeats, Walk(s))
        Dim w As Integer = 16, p As Integer = s.NextSlot(4)
        Do Until s.EndOfScore(p)
            Assert.False(s.SlotIsEmpty(p))
            w += s.Slotwidth(p) : p = s.NextSlot(p)
        Loop
        Assert.Equal(w, s.SCD(13))
    End Sub

    ''' <summary>
    ''' CreateFormat for stave 1 only: systems cut at barlines, each holding the selection, with
    ''' a width entry for each slot that has a barline, TS or stave-1 code, and the stave-2-only
    ''' slots folded into the entry before them.
    ''' </summary>
    <Fact>
    Public Sub CreateFormatWithStaveSelectionBuildsSystems()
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
    <InlineData("earlier", "0:NC1,NC2 96:NC1,NC2 192:NC1 288:NC1")>
    <InlineData("later", "0:NC1,NC2 96:NC1 192:NC1,NC2 288:NC1")>
    <InlineData("later-new-slot", "0:NC1,NC2 96:NC1 192:NC2")>
    <InlineData("two-voices", "0:NC1,NC2,NC2 96:NC1,NC2,NC2 192:NC1 288:NC1")>
    <InlineData("rest", "0:NC1,NC2 96:NC1,RS2 192:NC1,NC2 288:NC1")>
    Public Sub AlignScoreMovesCodesToTheirVoicesBeat(bar As String, expected As String)
        Dim s As ScoreType
        Select Case bar
            Case "earlier"
                s = MakeScore(2, Slot(0, NC(1, 4), NC(2, 4)), Slot(96, NC(1, 4)), Slot(192, NC(1, 4), NC(2, 4)), Slot(288, NC(1, 4)), Slot(-1))
            Case "later"
                s = MakeScore(2, Slot(0, NC(1, 4), NC(2, 5)), Slot(96, NC(1, 4), NC(2, 4)), Slot(192, NC(1, 4)), Slot(288, NC(1, 4)), Slot(-1))
            Case "later-new-slot"
                s = MakeScore(2, Slot(0, NC(1, 4), NC(2, 5)), Slot(96, NC(1, 4), NC(2, 4)), Slot(-1))
            Case "two-voices"
                s = MakeScore(2, Slot(0, NC(1, 4), NC(2, 4), NC(2, 4, True)), Slot(96, NC(1, 4)),
                              Slot(192, NC(1, 4), NC(2, 4), NC(2, 4, True)), Slot(288, NC(1, 4)), Slot(-1))
            Case Else
                s = MakeScore(2, Slot(0, NC(1, 4), NC(2, 4)), Slot(96, NC(1, 4)), Slot(192, NC(1, 4), RS(2, 4)), Slot(288, NC(1, 4), NC(2, 4)), Slot(-1))
        End Select
        s.AlignScore(True)
        Assert.Equal(expected & " |", Walk(s))
    End Sub

    ' ---- building and walking scores -------------------------------------------------------

    ''' <summary>Two staves, 8 bars: stave 1 minims, stave 2 crotchets.</summary>
    Private Shared Function PartScore() As ScoreType
        Dim bars As New List(Of Integer())
        For i = 1 To 8
            bars.AddRange({Slot(0, NC(1, 5), NC(2, 4)), Slot(96, NC(2, 4)), Slot(192, NC(1, 5), NC(2, 4)), Slot(288, NC(2, 4)), Slot(-1)})
        Next
        Dim s As ScoreType = MakeScore(2, bars.ToArray())
        s.KernScore(False)
        Return s
    End Function

    ''' <summary>The program's empty score with nst treble staves and a 4/4 slot, then the given slots.</summary>
    Private Shared Function MakeScore(nst As Integer, ParamArray slots()() As Integer) As ScoreType
        Dim s As ScoreType = NewScore()
        Dim w() As Integer = EmptyScoreWords()
        w(12) = w.Length
        s.SCD = w
        Dim staves(nst - 1) As StaveData
        For i = 1 To nst
            staves(i - 1) = PlainStave("S" & i, 1, 0)
        Next
        SetNewStaves(staves)
        s.AddStaves(True, False)
        Dim all As New List(Of Integer)(s.SCD)
        all.RemoveAt(all.Count - 1)
        all.AddRange(Slot(0, {s.CodeNumber("TS") + (2 << 24), 4 + (4 << 8)}))
        For Each sl In slots : all.AddRange(sl) : Next
        all.Add(s.CodeNumber("****"))
        s.SCD = all.ToArray()
        s.InitializeScore()
        Return s
    End Function

    ''' <summary>A slot at beat holding codes; beat &lt; 0 gives a barline closing a 4/4 bar.</summary>
    Private Shared Function Slot(beat As Integer, ParamArray codes()() As Integer) As Integer()
        Dim w As New List(Of Integer) From {&H4C532A2A, 3, &H810 Or (beat << 16)}
        If beat < 0 Then w(1) = &H80010003 : w(2) = &H810 Or (384 << 16)
        For Each c In codes : w.AddRange(c) : w(1) += c.Length : Next
        Return w.ToArray()
    End Function

    ''' <summary>A one-note cluster on the middle line: nv 4 crotchet, 5 minim; stalk up or down.</summary>
    Private Shared Function NC(st As Integer, nv As Integer, Optional down As Boolean = False) As Integer()
        Return OneNoteCluster(st, nv, If(down, &H10000, 0), 32)
    End Function

    Private Shared Function RS(st As Integer, nv As Integer) As Integer()
        Return {Code("RS", st, 3), nv, 32}
    End Function

    ''' <summary>"beat:codes" (sorted) for each slot holding notes or rests, "|" for each barline.</summary>
    Private Shared Function Walk(s As ScoreType) As String
        Dim r As New List(Of String)
        Dim p As Integer = s.NextSlot(4)
        Do Until s.EndOfScore(p)
            Dim c As New List(Of String)
            Dim q As Integer = p + 3
            Do Until s.EndOfCodes(q)
                If s.SS(q) = "NC" Or s.SS(q) = "RS" Then c.Add(s.SS(q) & s.Stave(q))
                q = s.NextCode(q)
            Loop
            c.Sort()
            If s.IsBarline(p) Then
                r.Add("|")
            ElseIf c.Count > 0 Then
                r.Add((s.GetInt(p + 2) >> 16) & ":" & String.Join(",", c))
            End If
            p = s.NextSlot(p)
        Loop
        Return String.Join(" ", r)
    End Function

End Class
