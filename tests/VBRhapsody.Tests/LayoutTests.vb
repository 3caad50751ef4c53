''' <summary>
''' Layout jobs: aligning and kerning bars (UpdateQueues with MoveNotecluster/MoveRest) and
''' building and removing formats with a stave selection (IsSelected, ScanSlotForObject).
''' </summary>
Public Class LayoutTests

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
        Assert.Equal(expected, Bar1(s))
    End Sub

    ' ---- building and walking scores -------------------------------------------------------

    ''' <summary>The program's empty score with nst staves (treble, no key) and a 4/4 slot, then the given slots.</summary>
    Private Function MakeScore(nst As Integer, ParamArray slots()() As Integer) As ScoreType
        Dim s As ScoreType = NewScore()
        Dim b() As Byte = VBRhapsody.My.Resources.Empty
        Dim w((b.Length >> 2) - 1) As Integer
        Buffer.BlockCopy(b, 0, w, 0, w.Length * 4)
        w(12) = w.Length
        s.SCD = w
        NewStaves(0).stdata1 = nst
        For i = 1 To nst
            NewStaves(i).stdata1 = &H8034000 : NewStaves(i).stdata2 = &H40000000 : NewStaves(i).stdata3 = &H600060
            NewStaves(i).stclef = 1 : NewStaves(i).stkey = 0
            NewStaves(i).stname = "S" & i : NewStaves(i).stabbreviation = "" : NewStaves(i).stvoice = ""
        Next
        s.AddStaves(True, False)
        Dim all As New List(Of Integer)(s.SCD)
        all.RemoveAt(all.Count - 1)
        all.AddRange(New Integer() {s.CodeNumber("**SL"), 5, &H810, s.CodeNumber("TS") + (2 << 24), 4 + (4 << 8)})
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

    ''' <summary>A one-note cluster: nv 4 crotchet, 5 minim; pos from the middle line.</summary>
    Private Shared Function NC(st As Integer, nv As Integer, Optional down As Boolean = False, Optional pos As Integer = 0) As Integer()
        Return {&H434E + (st << 16) + (5 << 24), nv, If(down, &H10000, 0), 1, 32 + pos}
    End Function

    Private Shared Function RS(st As Integer, nv As Integer) As Integer()
        Return {&H5352 + (st << 16) + (3 << 24), nv, 32}
    End Function

    ''' <summary>"beat:codes" of the note slots of bar 1, codes sorted</summary>
    Private Function Bar1(s As ScoreType) As String
        Dim r As New List(Of String)
        Dim p As Integer = s.NextSlot(4)
        Do Until s.IsBarline(p)
            Dim c As New List(Of String)
            Dim q As Integer = p + 3
            Do Until s.EndOfCodes(q)
                If s.SS(q) = "NC" Or s.SS(q) = "RS" Then c.Add(s.SS(q) & s.Stave(q))
                q = s.NextCode(q)
            Loop
            c.Sort()
            If c.Count > 0 Then r.Add((s.GetInt(p + 2) >> 16) & ":" & String.Join(",", c))
            p = s.NextSlot(p)
        Loop
        Return String.Join(" ", r)
    End Function

    ''' <summary>"bar:beat:code stave" for every NC and RS, walking the slots in score order.</summary>
    Private Function Events(s As ScoreType) As String
        Dim r As New List(Of String)
        Dim bar As Integer = 1
        Dim p As Integer = s.NextSlot(4)
        Do Until s.EndOfScore(p)
            If s.IsBarline(p) Then bar += 1
            Dim c As Integer = p + 3
            Do Until s.EndOfCodes(c)
                If s.SS(c) = "NC" Or s.SS(c) = "RS" Then r.Add(bar & ":" & (s.GetInt(p + 2) >> 16) & ":" & s.SS(c) & s.Stave(c))
                c = s.NextCode(c)
            Loop
            p = s.NextSlot(p)
        Loop
        Return String.Join(" ", r)
    End Function

End Class
