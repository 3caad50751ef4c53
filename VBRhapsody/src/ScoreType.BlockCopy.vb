Option Strict Off
Option Explicit On
Partial Public Class ScoreType
	
	
	''' <summary>
	''' Case 0 clears the three bits toggled by cases 1 to 3 (819200 together) and also &amp;HC0,
	''' since 819392 = &amp;HC80C0. Any other d leaves the word unchanged.
	''' </summary>
	Private Sub PartStyle(ByVal ptr As Object, ByVal d As Object)
		
		Select Case d
			Case 0
				ClearBits(ptr + 2, 819392) 'Reset to default.
			Case 1
				ToggleBits(ptr + 2, 262144)
			Case 2
				ToggleBits(ptr + 2, 32768)
			Case 3
				ToggleBits(ptr + 2, 524288)
		End Select
	End Sub
	
	
	Private Sub AddOctave(ByVal slptr As Object, ByVal ptr As Object)
		
		Dim l As Integer
		
		l = GetInt(ptr + 4)
		' Notes whose low six bits are under 10 are left alone; e.g. 10 becomes 3 after
		' subtracting 7.
		If (l And &H3F) < 10 Then Exit Sub
		l = l - 7 'Octave down.
		' The new word opens at ptr+4 and the old value moves up one, so the slot count and code
		' counts are raised by one before the new value is written.
		MoveData(ptr + 4, 1)
		Increment(slptr + 1, 1)
		Increment((ptr), &H1000000) 'Dotted oct line down.
		Increment(ptr + 3, 1)
		PutInteger(ptr + 4, l)
	End Sub
	
	
	Public Sub AutospaceText(ByVal f As Object)
		
		Dim tp As Integer
		
		tp = ScanSlotForCode(cptr, cst, "TX")
		If tp > 0 Then
			' f is written straight into the top bit. Turning autospacing off also zeroes nibble 1
			' of the word before.
			PutBits(tp + 2, &H80000000, f)
			If f = False Then
				PutNibble(tp + 1, 1, 0)
			End If
			TidySlot(cptr, -1, 0)
			AddMarker()
			ExtendAndUpdate()
		End If
	End Sub
	
	
	Public Function CopyBlock(ByVal sptr As Object, ByVal eptr As Object, ByVal sst As Object, ByVal est As Object, ByVal cst As Object, ByVal copy As Object, ByVal insert As Object, ByVal DestScNo As Object) As Object
		'axptr is the pointer that we will be
		'scanning through the _source.
		'That is, the slot that we are going
		'to copy into bxptr.
		
		If sptr = 0 Then 'No selection.
			CopyBlock = False
			Exit Function
		End If
		
		sxptr = sptr
		exptr = eptr
		
		If sxptr = -1 Then sxptr = NextSlot(4) 'Start at first slot of voice.
		If exptr = -1 Then exptr = SCD(12) - 1 'End of score.
		
		Dim x As Integer
		Dim j As Integer
		Dim jj As Integer
		Dim code As String
		Dim k As Integer
		Dim i As Integer
		Dim idoffset As Integer
		Dim lastdestst As Integer
		Dim srcst As Integer
		Dim destst As Integer
		Dim wanted As Boolean
		Dim deleted As Boolean
		Dim length As Integer
		Dim mydat() As Object
		
		Dim rnd As New System.Random
		
		'Make a random number to write into the slots copied first.
		idoffset = rnd.Next(&HFFFFFF) 'Added to the ids of the copied phrase marks and hairpins.
		
		If MainModule.Score(DestScNo).cptr = 0 Then
			MsgBox("Place the cursor at the point where the block is to be copied.")
			CopyBlock = False
			Exit Function
		End If
		
		' This is the destination staff of the last source staff; e.g. cursor staff 3 with staves
		' 2 to 4 selected gives 5, which must not exceed SCD(7).
		lastdestst = MainModule.Score(DestScNo).cst + est - sst
		If lastdestst > MainModule.Score(DestScNo).SCD(7) Then 'Not enough staves.
			MsgBox("There are not enough staves to copy into.")
			CopyBlock = False
			Exit Function
		End If
		
		
		MDIWindow.ProgressBar1.Show() 'If the selection is large, then a progress bar will
		'indicate this for the benefit of the user.
		MDIWindow.ProgressBar1.Value = 0
		
		axptr = sxptr 'Pos we are scanning through the _source.
		MainModule.Score(DestScNo).bxptr = MainModule.Score(DestScNo).cptr 'Pos we are inserting into.
		' An empty slot is added so there is a slot to copy into.
		If MainModule.Score(DestScNo).EndOfScore(MainModule.Score(DestScNo).bxptr) = True Then MainModule.Score(DestScNo).InsertBxptrSlot(0, 0)
		
		' Time offset between the destination slot copied into and the first source slot. When not
		' inserting, FindTs adds barline times to jj to keep the two scores aligned.
		j = MainModule.Score(DestScNo).GetNibble(MainModule.Score(DestScNo).bxptr + 2, 1) - GetNibble(sxptr + 2, 1)
		jj = 0
		
		Do Until EndOfScore(axptr) Or axptr > exptr 'For each slot in the _source selection.
			
			If eptr > sptr Then MDIWindow.ProgressBar1.Value = 100 * (axptr - sxptr) / (exptr - sxptr)
			k = 0
			deleted = False
			Select Case SSSS(axptr) 'Check the type of note.
				Case "**SL"
					
					x = GetNibble(axptr + 2, 1)
					If insert Then
						MainModule.Score(DestScNo).InsertBxptrSlot(GetNibble(axptr + 1, 1), x)
						x = 0
					Else
						MainModule.Score(DestScNo).FindTs(j, jj, x)
						If IsBarline(axptr) = True Then j = j + x
					End If
					
					'Scan each code in the slot.
					xxptr = axptr + 3
					Do Until EndOfCodes(xxptr)
						
						code = SS(xxptr) 'Get the code mnemonic.
						
						srcst = GetByte(xxptr, 2) 'Is the code at the correct staff?
						If srcst >= sst And srcst <= est Then
							
							destst = MainModule.Score(DestScNo).cst + srcst - sst
							
							wanted = False 'Is the code correctly selected?
							Select Case copy
								Case "Everything"
									wanted = True
								Case "Up tails only"
									If code = "NC" And Not GetBit(xxptr + 2, 16) Then wanted = True
								Case "Down tails only"
									If code = "NC" And GetBit(xxptr + 2, 16) Then wanted = True
								Case "Notes and rests"
									If code = "NC" Or code = "RS" Then wanted = True
								Case "Text"
									If code = "TX" Then wanted = True
							End Select
							
							If wanted = True Then 'The code should be copied.
								
								length = GetByte(xxptr, 3)
								
								MainModule.Score(DestScNo).MoveData(MainModule.Score(DestScNo).bxptr + 3, length)
								MainModule.Score(DestScNo).Increment(MainModule.Score(DestScNo).bxptr + 1, length)
								ReDim mydat(length - 1)
								For i = 0 To length - 1
									mydat(i) = GetInt(xxptr + i)
								Next 
								'Change the staff to the destination staff.
								mydat(0) = (mydat(0) And &HFF00FFFF) Or (destst << 16)
								'Change the id field in a text line.
								If code = "HP" Or code = "PM" Or code = "HQ" Or code = "PN" Then
									mydat(1) = mydat(1) + idoffset
								End If
								MainModule.Score(DestScNo).PutIntegers(MainModule.Score(DestScNo).bxptr + 3, length, mydat)
							End If
							
							' Set whenever any code on a selected staff is seen, even one not
							' copied, so the slot gets tidied.
							k = -1
						End If
						
						xxptr = NextCode(xxptr)
					Loop 
					
					If MainModule.Score(DestScNo).SlotIsEmpty(MainModule.Score(DestScNo).bxptr) Then
						' k is cleared so that TidySlot never runs on a deleted slot.
						MainModule.Score(DestScNo).DeleteSlot(MainModule.Score(DestScNo).bxptr)
						k = 0
						deleted = True
					End If
					
					If k Then MainModule.Score(DestScNo).TidySlot(MainModule.Score(DestScNo).bxptr, -1, 0)
			End Select
			
			axptr = NextSlot(axptr)
			
			' When inserting, slots follow one by one; otherwise FindTs places bxptr by time. After a
			' deletion bxptr already holds the slot that followed.
			If insert And Not deleted Then MainModule.Score(DestScNo).bxptr = MainModule.Score(DestScNo).NextSlot(MainModule.Score(DestScNo).bxptr)
			
		Loop
		
		MDIWindow.ProgressBar1.Hide()
		
		MainModule.Score(DestScNo).ExtendAndUpdate()
		
		CopyBlock = True
		
	End Function
	
	
	Public Sub InsertBxptrSlot(ByVal flags As Object, ByVal time As Object)
		
		' bxptr takes whatever p holds after InsertSlot.
		Dim p As Integer
		p = bxptr
		InsertSlot(p, flags, time)
		bxptr = p
	End Sub
	
	
	Public Sub FindTs(ByVal atcx As Object, ByRef btcx As Object, ByVal atc As Object)
		
		'afcx is the time of current in score B.
		Dim op As Integer
		Dim m As Integer
		Dim j As Boolean
		Dim w As Boolean
		
		j = False
		
		op = bxptr
		Do
			If EndOfScore(op) Then
				'The end of the score has been reached.
				If j = False Then
					InsertSlot(op, 0, atc + atcx - btcx)
					bxptr = op
				End If
				Exit Sub 'out of here...
			End If
			
			m = GetNibble(op + 2, 1)
			w = True
			' Times are counted from the last barline, because each barline adds its time to btcx.
			' The first slot past the target time gets a new slot before it, unless a matching
			' slot has already been found.
			If (m + btcx) > (atc + atcx) = w Then 'The required time is reached.
				If j = False Then
					InsertSlot(op, 0, atc + atcx - btcx) 'so insert the difference.
					bxptr = op
				End If
				Exit Sub 'out of here...
			End If
			
			If IsBarline(op) = w Then
				btcx = btcx + m
			ElseIf SSSS(op) = "**SL" And Not IsBarline(op) And m + btcx = atc + atcx = w Then
				bxptr = op 'set the lower boundary of the loop
				j = True
			End If
			
			op = NextSlot(op)
		Loop 
	End Sub
	
	
	Public Sub InsertData(ByVal data As Object, ByVal nst As Object)
		
		Dim nptr As Integer
		
		If nst > SCD(7) Then
			MsgBox("The score being copied has too many staves.")
			Exit Sub
		End If
		
		nptr = NextSlot(cptr) 'Find the next available slot.
		MoveData(nptr, data.length) 'Make space to copy in the code.
		PutIntegers(nptr, data.length, data) 'Put in the data.
		
		RecalculateScoreWidth()
		AddMarker()
		ExtendAndUpdate()
	End Sub
	
	
	Public Sub ReTailBlock(ByVal sptr As Object, ByVal eptr As Object, ByVal sst As Object, ByVal est As Object, ByVal t As Object)
		
		'This sub reverses the tails in the current selection.
		
		Dim i As Integer
		Dim j As Integer
		If sptr = 0 Then Exit Sub
		' -1 selects every slot or staff, and -2 selects only the cursor staff.
		If sptr = -1 Then sptr = 4 'All slots.
		If eptr = -1 Then eptr = SCD(12) - 1
		
		If sst = -1 Then sst = 1 'First staff.
		If est = -1 Then est = SCD(7) 'Last staff.
		
		If sst = -2 Then sst = cst
		If est = -2 Then est = cst
		
		i = sptr
		Do While Not EndOfScore(i) And i <= eptr
			For j = sst To est
				ReTail(i, j, t)
			Next 
			i = NextSlot(i)
		Loop
		
		ExtendAndUpdate()
		
	End Sub
	
	
	Private Sub ReTail(ByVal slptr As Object, ByVal st As Object, ByVal t As Object)
		
		SND = GetShortNoteData(slptr, st, False, 0, 0)
		
		' For t under 3, a third note skips the slot, and otherwise exactly one note must be found
		' with either setting.
		If t < 3 Then 'Only one tail will do here.
			If SND.p3 > 0 Then Exit Sub 'Two tails will do.
			If (SND.p1 > 0) And (SND.p2 = 0) Then 'One tail only will do.
				ReTail2(slptr, st, SND.p1, SND.bpos, SND.tpos, t)
			Else
				SND = GetShortNoteData(slptr, st, True, 0, 0)
				If (SND.p1 > 0) And (SND.p2 = 0) Then 
				ReTail2(slptr, st, SND.p1, SND.bpos, SND.tpos, t)
				End If
			End If
		Else
			If SND.p1 > 0 Then
				ReTail2(slptr, st, SND.p1, SND.bpos, SND.tpos, t)
			End If
			If SND.p2 > 0 Then
				ReTail2(slptr, st, SND.p2, SND.bpos, SND.tpos, t)
			End If
			
		End If
		
	End Sub
	
	
	Private Sub ReTail2(ByVal slptr As Object, ByVal st As Object, ByVal pp As Object, ByVal bpos As Object, ByVal tpos As Object, ByVal t As Object)
		
		Dim i As Integer
		Dim tpos2 As Integer
		Dim p As Integer
		Dim p2 As Integer
		Dim m As Integer
		
		
		i = t
		
		' Integer division rounds toward zero, so bpos -3 and tpos 1 give -1, which selects case
		' 1.
		tpos2 = (bpos + tpos) \ 2
		
		If t < 1 Then
			'At this point we look at the slot before and the slot after the present one
			'to determine the tail direction we will use.
			i = 2
			If tpos2 < 0 Then i = 1
			If tpos2 = 0 Then
				p = 0
				p2 = 0
				'look at the slot before...
				m = PreviousSlot(slptr)
				SND = GetFullNoteData(m, st, True, 0, 0)
				If SND.q4 > 0 Then p = GetPos(SND.q4)
				m = NextSlot(slptr)
				SND = GetFullNoteData(m, st, True, 0, 0)
				If SND.q4 > 0 Then p2 = GetPos(SND.q4)
				If p < 0 Or p2 < 0 Then i = 1
			End If
		End If
		
		Select Case i
			Case 1
				ClearBits(pp + 2, &H10000)
			Case 2
				SetBits(pp + 2, &H10000)
			Case 3
				'0000 0000 0000 0000 0000 0000 1100 0000 - tail dir bits.
				ClearBits(pp + 2, &HC0)
			Case 4
				PutBits(pp + 2, &HC0, &H80)
		End Select
		
		'Clear the attachment point bits.
		'0000 0000 1111 0000 0000 0000 0000 0000
		ClearBits(pp + 2, &HF00000)
		
	End Sub
	
	
	Private Sub PickupClefkey(ByVal slptr As Object, ByVal slptr2 As Object)
		
		'This sub scans the score contained in SCD (double-buffering) for clefs
		'and key signatures. Each time it finds one it updates the clef/key table
		'accordingly.
		
		Dim cp As Integer
		
		' The body runs once even if slptr is already at or past slptr2. Later clefs and keys
		' overwrite earlier ones on the same staff.
		Do
			If SSSS(slptr) = "**SL" Then
				cp = slptr + 3
				Do Until EndOfCodes(cp)
					Select Case SS(cp)
						Case "CL" 'clef
							clef(GetByte(cp, 2)) = SCD(cp + 1)
						Case "KS" 'key signature
							key((0), GetByte(cp, 2)) = SCD(cp + 1)
					End Select
					cp = NextCode(cp)
				Loop 
			End If
			
			slptr = NextSlot(slptr)
		Loop Until slptr >= slptr2
		
	End Sub
End Class
