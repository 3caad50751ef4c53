Partial Public Class ScoreType

    '****************************************************************************************
    '                               Notes and rests

    Private Function Insert_cluster(ByVal action, ByVal slptr, ByVal st, ByVal cluster, ByVal addonly)
        Dim i, j, m, n, g, p, q, w As Integer

        n = cluster(2) And 15 : g = (cluster(2) >> 4) And 15
        ' A length shorter than a 64th cannot be written; dropping it ends the callers' loops.
        If (cluster(0) > 0 And cluster(0) < 6) Or slptr = 0 Then cluster(0) = 0 : Return 0

        Select Case action
            Case "At"
                If IsBarline(slptr) Then Beep() : cluster(0) = 0 : Return 0
                ' The cluster of this stave and layer (and stem, unless chosen automatically or
                ' the cluster holds only grace notes) takes the new notes.
                p = slptr + 3
                Do Until EndOfCodes(p)
                    If SS(p) = "NC" AndAlso Stave(p) = st AndAlso ((SCD(p + 3) Xor cluster(2)) And &H80000) = 0 _
                      AndAlso (cluster(1) < 0 Or (SCD(p + 3) And 15) = 0 Or ((SCD(p + 2) Xor cluster(1)) And &H10000) = 0) Then Exit Do
                    p = NextCode(p)
                Loop
                If EndOfCodes(p) Then
                    ' f: only add to a cluster already there
                    If addonly Or Not ScanSlotForSpaceToAddNote(slptr, st, 2, 0) Then Beep() : cluster(0) = 0 : Return 0
                    p = 0
                End If
            Case "Before", "After"
                slptr = NewSlot(action, slptr, 0, -1)
            Case "Next"
                slptr = NextTimeSlot(slptr, st)
            Case Else
                cluster(0) = 0 : Return 0
        End Select
        If cluster(0) > 0 Then
            If action <> "Next" Then SetMicrobeats(slptr)
            ' a remainder too short to write is dropped now, so that no tie is left hanging
            w = NoteDuration(GetBestNoteValue(cluster(0), GetNibble(slptr + 2, 1), st))
            If cluster(0) - w < 6 Then cluster(0) = w
        End If

        ' MIDI key numbers arrive in bits 24-30; they are spelt as positions for this stave.
        For i = 3 To n + g + 2
            If (cluster(i) And &H7F000000) <> 0 Then cluster(i) = CodePitch(st, (cluster(i) >> 24) And &H7F)
        Next

        If p = 0 Then
            NewCluster(slptr, st, GetNibble(slptr + 2, 1), cluster)
            If action = "Next" Then ScanSlot(slptr, st, True)
            Return slptr
        End If

        ' Merge: main notes in ascending position, skipping one already there, then grace notes.
        ' The notes share the cluster's value; a cluster of grace notes only takes theirs.
        m = SCD(p + 3) And 15
        If m = 0 And n > 0 Then
            w = cluster(0) And &H7FFFFFFF
            If cluster(0) > 0 Then w = GetBestNoteValue(cluster(0), GetNibble(slptr + 2, 1), st)
            PutInteger(p + 1, w)
            PutInteger(p + 2, cluster(1) And &HFFFFF)
        ElseIf cluster(1) >= 0 Then
            SetBits(p + 2, cluster(1) And &H20000)
        End If
        For i = 3 To n + 2
            w = cluster(i) And &HFFFFFF
            q = p + 4
            For j = 1 To m
                If (SCD(q) And &H3F) >= (w And &H3F) Then Exit For
                q = q + 1
            Next
            If m < 15 And Not (j <= m AndAlso (SCD(q) And &H3F) = (w And &H3F)) Then
                MoveData(q, 1)
                Increment(slptr + 1, 1)
                Increment(p, &H1000000)
                Increment(p + 3, 1)
                PutInteger(q, w)
                m = m + 1
            End If
        Next
        For i = n + 3 To n + g + 2
            j = (SCD(p + 3) >> 4) And 15
            If j = 0 Then PutBits(p + 3, &HF00, cluster(2) And &HF00)
            q = p + 4 + m + j
            MoveData(q, 1)
            Increment(slptr + 1, 1)
            Increment(p, &H1000000)
            PutBits(p + 3, &HF0, (j + 1) << 4)
            PutInteger(q, cluster(i) And &HFFFFFF)
        Next
        If cluster(1) < 0 And n > 0 Then
            ' automatic stem, as NewCluster sets it
            PutBits(p + 2, &H10000, (((SCD(p + 4) And 255) + (SCD(p + 3 + m) And 255) > 64) And 1) << 16)
        End If
        cluster(0) = 0
        Return slptr
    End Function

    Private Function insert_rest(ByVal action, ByVal f, ByRef rest, ByVal slptr, ByVal st, ByVal pos, ByVal annacrucis, ByVal dontprint)
        If (rest > 0 And rest < 6) Or slptr = 0 Then rest = 0 : Return 0
        Select Case action
            Case "At"
                If Not ScanSlotForSpaceToAddNote(slptr, st, 2, 0) Then Beep() : rest = 0 : Return 0
            Case "Before", "After"
                slptr = NewSlot(action, slptr, 0, -1)
            Case "Next"
                slptr = NextTimeSlot(slptr, st)
            Case Else
                rest = 0 : Return 0
        End Select
        If action <> "Next" And rest > 0 Then SetMicrobeats(slptr)
        ' pos is counted from the middle line
        NewRest(slptr, st, GetNibble(slptr + 2, 1), rest, 32 + pos, annacrucis, dontprint)
        Return slptr
    End Function

    ' NewSlot - Inserts an empty slot before slptr or after it and returns it; the cursor moves
    ' to it when it was on slptr
    Private Function NewSlot(ByVal action, ByVal slptr, ByVal flags, ByVal time)
        Dim flag As Boolean = (slptr = cptr)
        If action = "After" Then slptr = NextSlot(slptr)
        InsertSlot(slptr, flags, time)
        If flag Then cptr = slptr
        Return slptr
    End Function

    ' The slot where stave st can take its next note or rest: it starts where what st holds at
    ' slptr ends (tied parts included), crossing barlines and adding slots and bars as needed.
    ' microbeats is left at the length of that slot's bar.
    Private Function NextTimeSlot(ByVal slptr, ByVal st)
        Dim t, b, p As Integer

        t = 0
        If IsSlotBlock(slptr) And Not IsBarline(slptr) Then
            p = ScanSlotForCode(slptr, st, "NC")
            If p > 0 Then b = SCD(p + 2) And &H10000
            t = GetNibble(slptr + 2, 1) + GetNoteLength(slptr, st, b)
            ' the hidden pickup rest on stave 1 holds back every stave
            p = ScanSlotForCode(slptr, 1, "RS")
            If p > 0 AndAlso (SCD(p + 2) And 64) <> 0 Then
                b = GetNibble(slptr + 2, 1) + NoteDuration(SCD(p + 1))
                If t < b Then t = b
            End If
        End If
        Do
            slptr = NextSlot(slptr)
            If EndOfScore(slptr) Then
                SetMicrobeats(slptr)
                If t < microbeats Then InsertSlot(slptr, 0, t) : Exit Do
                InsertBar("Before", 1, slptr)
            End If
            b = GetNibble(slptr + 2, 1)
            If IsBarline(slptr) Then
                If t < b Then InsertSlot(slptr, 0, t) : Exit Do
                t = t - b
            ElseIf b > t Then
                InsertSlot(slptr, 0, t) : Exit Do
            ElseIf b = t AndAlso ScanSlotForSpaceToAddNote(slptr, st, 2, 0) AndAlso ScanSlotForNoteRestClefKey(slptr, st, st) = "" Then
                Exit Do
            End If
            ' keeps clef, key and accidentals of this stave up to date for CodePitch
            ScanSlot(slptr, st, True)
        Loop
        p = slptr
        Do : p = NextSlot(p) : Loop Until IsBarline(p)
        If EndOfScore(p) Then SetMicrobeats(slptr) Else microbeats = GetNibble(p + 2, 1)
        Return slptr
    End Function

    ' Longest note value that fits both length and what is left of the bar from beat
    Private Function GetBestNoteValue(ByVal length, ByVal beat, ByVal st) As Integer
        Dim t, d As Integer

        If beat >= 0 And microbeats - beat >= 6 And microbeats - beat < length Then length = microbeats - beat
        If length < 6 Then Return -1
        t = GetExactNoteValue(length)
        If t >= 0 Then Return t
        For t = 7 To 0 Step -1
            For d = 24 To 0 Step -8
                If NoteDuration(t + d) <= length Then Return t + d
            Next
        Next
        Return -1
    End Function

    ' A pickup is one rest, so its length is written exactly where it can be, as a tuplet if need be
    Private Function GetAnnacrucisValue(ByVal length) As Integer
        Dim t, tn, tc As Integer

        If length >= 6 Then
            t = GetExactNoteValue(length)
            If t >= 0 Then Return t
        End If
        For t = 7 To 0 Step -1
            For tn = 1 To 15
                For tc = 1 To 15
                    If (6 << t) * tc = length * tn Then Return t Or &H20 Or (tn << 8) Or (tc << 12)
                Next
            Next
        Next
        Return GetBestNoteValue(length, -1, 1)
    End Function

    Private Sub InsertAnnacrucis(ByVal annacrucis)
        Dim slptr, p, r As Integer

        slptr = NextSlot(4)
        If EndOfScore(slptr) Then InsertSlot(slptr, 0, 0)
        DeleteCode(slptr, ScanSlotForCode(slptr, 1, "RS"))
        r = annacrucis
        NewRest(slptr, 1, 0, r, 32, True, True)
        ' the other slots of the first bar start after the pickup
        p = NextSlot(slptr)
        Do Until IsBarline(p)
            If GetNibble(p + 2, 1) < annacrucis Then PutNibble(p + 2, 1, annacrucis)
            p = NextSlot(p)
        Loop
        TidySlot(slptr, -1, 0)
    End Sub

    '****************************************************************************************
    '                               Barlines

    Private Function InsertBar(ByVal action, ByVal bartype, ByVal slptr)
        If slptr = 0 Or (action <> "Before" And action <> "After") Then Beep() : Return 0
        ' the barline carries the length of the bar it closes
        SetMicrobeats(If(action = "After", NextSlot(slptr), slptr))
        slptr = NewSlot(action, slptr, &H8000 Or (bartype And 7), microbeats)
        TidySlot(slptr, -1, 0)
        Return slptr
    End Function

    Private Function InsertOtherBar(ByVal action, ByVal ob, ByVal slptr)
        Dim p As Integer

        If slptr = 0 Then Beep() : Return 0
        Select Case action
            Case "At"
                If EndOfScore(slptr) Then Beep() : Return 0
                p = ScanSlotForCode(slptr, 0, "OB")
                If p = 0 Then
                    NewOtherBar(slptr, ob)
                Else
                    PutInteger(p + 1, ob)
                    PutBits(slptr + 1, &H100000, (ob = 3) And &H100000)
                End If
            Case "Before", "After"
                slptr = NewSlot(action, slptr, 0, -1)
                NewOtherBar(slptr, ob)
            Case Else
                Beep() : Return 0
        End Select
        TidySlot(slptr, -1, 0)
        Return slptr
    End Function

    '****************************************************************************************
    '                               Dynamics

    ' Puts a dynamic mark (1 ppp .. 8 fff) on stave st; its height is pos when f is set
    Private Function InsertDynamic(ByVal action, ByVal dyn, ByVal x, ByVal slptr, ByVal st, ByVal pos, ByVal f, ByVal g, ByVal h, ByVal k)
        Dim off, ptr As Integer

        If slptr = 0 Then Beep() : Return False
        off = -10 << 3
        If f Then off = pos << 3
        ptr = ScanSlotForCode(slptr, st, "DN")
        If ptr > 0 Then DeleteCode(slptr, ptr)
        If action = "At" And dyn > 0 Then NewTripletCode(slptr, st, "DN", x, off, dyn, 0)
        TidySlot(slptr, -1, 0)
        Return True
    End Function

End Class
