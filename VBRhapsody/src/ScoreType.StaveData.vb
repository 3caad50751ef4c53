' Writes stave-level edits back into the score data: it appends bars, removes the final barline,
' saves one stave's settings and resets matching canvases. PutStaveData finds the stave's block
' from offset 4 and rewrites three data words. It grows or shrinks the block's 32-word pitch-map
' area, then rewrites three chained strings. It copies stdata3 into the first system's score-data
' slot and ends with ExtendAndUpdate.
Partial Public Class ScoreType

#Region " Format Dialog Stuff "

    Private Sub AddBars(ByVal N)
        Dim i, p As Integer
        For i = 1 To N
            ' Each pass inserts before the current end of score, so N bars are appended; N below 1
            ' adds none.
            p = EndOfScore()
            InsertBar("Before", 1, p)
        Next
    End Sub

    Private Sub RemoveLastBarline()
        Dim p As Integer
        p = EndOfScore()
        ' The slot just before the end-of-score slot is the one deleted.
        p = PreviousSlot(p)
        DeleteSlot(p)
    End Sub

    Public Sub PutStaveData(ByVal st)
        Dim hadmap, hasmap As Boolean
        Dim blptr As Integer
        Dim p As Integer

        ' Scan the staves to find the correct stave block
        blptr = 4
        ' With st = 0 the loop does not run and blptr stays at 4.
        For n As Integer = 1 To st
            blptr = NextBlock(blptr)
        Next

        ' Bit &H2000000 flags a 32-word pitch map at +6; comparing old and new flags decides the
        ' shift direction.
        hadmap = (SCD(blptr + 3) And &H2000000) <> 0
        hasmap = (STD.stdata1 And &H2000000) <> 0
        PutInteger(blptr + 3, STD.stdata1)
        PutInteger(blptr + 4, STD.stdata2)
        PutInteger(blptr + 5, STD.stdata3)

        If hadmap And Not hasmap Then
            MoveData(blptr + 6, -32)
            Increment(blptr + 1, -32)
            Increment(blptr + 2, -32)
        End If
        If hasmap And Not hadmap Then
            MoveData(blptr + 6, 32)
            Increment(blptr + 1, 32)
            Increment(blptr + 2, 32)
        End If
        If hasmap Then
            PutIntegers(blptr + 6, 32, STD.stpitchmap)
        End If

        p = blptr + 2
        ' Each string is located by adding the word at p to p, chaining on from blptr + 2.
        p += SCD(p) : ChangeString(blptr, 0, p, STD.stname)
        p += SCD(p) : ChangeString(blptr, 0, p, STD.stabbreviation)
        p += SCD(p) : ChangeString(blptr, 0, p, STD.stvoice)

        '
        ' Now fix up the score level data not normally accessed by user
        ' 
        blptr = 4  ' skip over headers
        blptr = NextSystemPtr(blptr, 0)
        p = ScanSlotForCode(blptr, -1, "SD") ' start next system slot, look for score data
        PutInteger(p + 6 + st, STD.stdata3)

        ExtendAndUpdate()
    End Sub

#End Region

#Region " Score and Editing Utilities "

    Private Function textlen(ByVal text)
        ' Example: a 5-character string gives (5 + 8) >> 2 = 3.
        Return (Len(text) + 8) >> 2
    End Function

#End Region

    Public Sub ResetAllCanvases(ByVal fnum) ' May need reset all windows
        Dim cnvs As CanvasType
        For Each cnvs In Canvas
            If cnvs IsNot Nothing Then
                If (cnvs.ScNo = ThisScNo) And (cnvs.fnum = fnum) Then cnvs.ResetCanvas()
            End If
        Next
    End Sub
End Class
