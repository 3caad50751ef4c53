' Procedures walk the score's block sequence from offset 4, stepping with NextBlock or NextSlot
' and reading block tags through SSSS and SS and packed fields through SCD, GetByte and GetNibble.
' ScanScoreForXY maps a screen point to a slot, stave and step position, or to a nearby mark,
' building slot x positions from the matching system's width table. ScanScoreForSlptr repeats that
' width-table walk to find which table entry belongs to a given slot. ScanScoreUpto resets stave
' and timing state and replays slots up to a pointer, and the trill scan fills a definitions array
' from "TD" codes.
Option Strict Off
Option Explicit On
Imports System.Math
Partial Public Class ScoreType
	Public Sub ScanScoreForXY(ByVal x, ByVal y, ByVal fnum, ByRef slptr, ByRef stave, ByRef pos, ByRef CurXorg, ByRef CurYorg, ByRef code, ByRef slptr2, ByRef cdptr, ByRef xorg, ByRef yorg)
		Dim edgecode As String
		Dim stno, slotnum, curwidth, ytop, ybottom, xpos, xend, px, py, staveptr, slwptr, stnum, lookahead, ii, byteslag As Integer
		Dim st() As Integer
		Dim mask As Long
		Dim searching As Boolean
		
		'best match found so far
		Dim best As Integer = 0
		Dim beststave As Integer = 0
		Dim bestpos As Integer = 0
		
		'initialise
		edgecode = ""
		' Once a slot has matched, scanning continues for at most 10 more blocks so a later slot
		' can replace it; with no match the loop runs until "****".
		lookahead = 10
		st = Nothing
		searching = False
		code = ""
		xorg = 0
		yorg = 0
		slptr = 4
		stnum = 0
		stave = 0
		byteslag = 0
		Dim dy As Integer
		Dim bestxorg As Integer
		Do While Not (SSSS(slptr) = "****") And lookahead > 0
			If best > 0 Then
				lookahead = lookahead - 1
			End If
			Select Case SSSS(slptr)
				Case "**ST"
					stnum = stnum + 1
					' Stave types come from bits 19 to 21 of the block's fourth word, stored in
					' the order the "**ST" blocks appear.
					stavetype(stnum) = (SCD(slptr + 3) >> 19) And 7
				Case "**SC"
					stno = SCD(slptr + 3)
					ReDim st(stno)
				Case "**SY"
					' Only the system whose byte 2 of word slptr+1 equals fnum sets stave bounds
					' and the starting x position.
					If GetByte(slptr + 1, 2) = fnum Then
						searching = False
						slotnum = 1
						cdptr = slptr + 3
						Do While SS(cdptr) <> "**"
							Select Case SS(cdptr)
								Case "SD"
									xpos = SCD(cdptr + 3)
									ytop = SCD(cdptr + 4)
									ybottom = ytop
									mask = GetLong(cdptr + 5)
									For ii = 1 To stno
										' Bit ii of the mask marks a stave present; each present
										' stave's band starts where the previous one ended and is
										' stavetop+stavebot tall.
										If (mask And (1 << ii)) <> 0 Then
											stavetop(ii) = GetNibble(cdptr + 6 + ii, 0)
											stavebot(ii) = GetNibble(cdptr + 6 + ii, 1)
											st(ii) = ytop + stavetop(ii)
											ybottom = ybottom + (stavetop(ii) + stavebot(ii))
											'ensure that the cursor can be placed above or below the first or last staves
											If (y > ytop And y <= ybottom) Or (fnum = 0 And ii = 1 And y <= ybottom) Or (fnum = 0 And ii = stno And y > ytop) Then
												searching = True
												CurYorg = st(ii)
												stave = ii
												dy = st(ii) - y
												If stavetype(ii) = 1 Then
													' This rounds the distance from the stave top to the
													' nearest step, symmetrically about zero: 6 pixels
													' per step on type 1 staves, 8 otherwise. For
													' example, dy = 10 gives 13 \ 6 = 2 on type 1,
													' and 14 \ 8 = 1 otherwise.
													pos = Sign(dy) * (Abs(dy) + 3) \ 6
												Else
													pos = Sign(dy) * (Abs(dy) + 4) \ 8
												End If
											End If
											ytop = ybottom
										End If
									Next ii
									
									' Otherwise widths come from a table after the stave nibbles:
									' byte 0 is a width and byte 2 counts following slots that
									' take no width of their own.
									If fnum = 0 Then
										xpos = xpos + Slotwidth(slptr)
									Else
										slwptr = cdptr + 7 + stno
										xpos = xpos + GetByte(slwptr + 1, 0)
										byteslag = GetByte(slwptr + 1, 2)
									End If
							End Select
							cdptr = NextCode(cdptr)
						Loop
					End If
				Case "**SL"
					If searching Then
						staveptr = GetByte(slptr + 2, 1) ' this is screen X from debug window
						If fnum = 0 Then
							curwidth = Slotwidth(slptr) 'this is available space from debug window
						Else
							' A pending lag count makes this slot zero-width and uses up one count
							' instead of moving to the next table entry.
							If byteslag > 0 Then
								byteslag = byteslag - 1
								curwidth = 0
							Else
								slotnum = slotnum + 1
								curwidth = GetByte(slwptr + slotnum, 0)
								byteslag = GetByte(slwptr + slotnum, 2)
							End If
						End If
						
						xend = xpos + curwidth
						' The slot's origin adds its own offset, byte 1 of word slptr+2, to its
						' left edge.
						xorg = xpos + staveptr
						CurXorg = xorg
						cdptr = slptr + 3
						Do While SS(cdptr) <> "**"
							stnum = GetByte(cdptr, 2) ' this is screen SN
							Select Case SS(cdptr)
								Case "NC" 'skip notes belonging to different staffs
								Case "PM", "PN"
									yorg = st(GetByte(cdptr, 2)) 'this is sc from debug window
									px = xorg + GetNibble(cdptr + 2, 1) ' this is player data xpos
									py = yorg - FN_reduce(stavetype(stnum), GetNibble(cdptr + 2, 0)) 'this is player data Ypos
									' A mark is hit when the point lies within 8 pixels of it on
									' both axes.
									If Abs(px - x) < 9 And Abs(py - y) < 9 Then
										code = SS(cdptr)
										slptr2 = slptr
										stave = stnum
										pos = 0
										Exit Sub
									Else
										' The second word's nibbles give a second point relative
										' to the first, reported as "CP".
										px = xorg + GetNibble(cdptr + 2, 1) + GetNibble(cdptr + 3, 1) 'this is player data xpos
										py = yorg - FN_reduce(stavetype(stnum), GetNibble(cdptr + 2, 0) + GetNibble(cdptr + 3, 0)) 'this is player data Ypos
										If Abs(px - x) < 9 And Abs(py - y) < 9 Then
											code = "CP"
											slptr2 = slptr
											stave = stnum
											pos = 0
											Exit Sub
										End If
									End If
								Case "HP", "HQ"
									yorg = st(GetByte(cdptr, 2)) 'this is sc from debug window
									px = xorg + GetNibble(cdptr + 2, 1) ' this is player data xpos
									py = yorg - FN_reduce(stavetype(stnum), GetNibble(cdptr + 2, 0)) 'this is player data Ypos
									If Abs(px - x) < 9 And Abs(py - y) < 9 Then
										code = SS(cdptr)
										slptr2 = slptr
										stave = stnum
										pos = 0
										Exit Sub
									End If
								Case "SB"
									yorg = st(GetByte(cdptr, 2)) 'this is sc from debug window
									px = xorg + GetNibble(cdptr + 1, 1) ' this is player data xpos
									py = yorg - FN_reduce(stavetype(stnum), GetNibble(cdptr + 1, 0)) 'this is player data Ypos
									' "SB" is hit at two points, the reduced byte 0 of word
									' cdptr+2 above and below its base position.
									staveptr = FN_reduce(stavetype(stnum), GetByte(cdptr + 2, 0))
									If Abs(px - x) < 9 Then
										If Abs(py - y + staveptr) < 9 Or Abs(py - y - staveptr) < 9 Then
											code = SS(cdptr)
											slptr2 = slptr
											stave = stnum
											pos = 0
											Exit Sub
										End If
									End If
							End Select
							cdptr = NextCode(cdptr)
						Loop
						' A slot matches when x lies in (xpos, xend]; the latest matching slot
						' becomes the best.
						If x > xpos And x <= xend Then
							best = slptr
							beststave = stave
							bestpos = pos
							' Edge codes apply only for pos -1, 0 or 1; "SFH" is tested second, so
							' it replaces "SWH" when both hold.
							If pos < 2 And pos > -2 Then
								If xend - x <= 16 Then
									edgecode = "SWH"
								End If
								If CurXorg - x <= 16 And CurXorg - x >= 0 Then
									edgecode = "SFH"
								End If
								bestxorg = CurXorg
							End If
						End If
						xpos = xend
					End If
			End Select
			slptr = NextBlock(slptr)
		Loop
		' With no matching slot, slptr comes back as 0.
		slptr = best
		stave = beststave
		pos = bestpos
		code = ""
		CurXorg = bestxorg
		code = edgecode
	End Sub
	
	''' <summary>
	''' Follows the same system and lag logic as the "**SL" branch of ScanScoreForXY, returning
	''' slwptr and the table index slotnum reached when cptr arrives at slotptr.
	''' </summary>
	Public Sub ScanScoreForSlptr(ByVal fnum, ByVal slotptr, ByRef slwptr, ByRef slotnum)
		Dim cptr As Integer
		Dim byteslag As Integer
		Dim p As Integer
		cptr = 4
		Do
			cptr = NextBlock(cptr)
			If IsSystemBlock(cptr) Then
				If GetByte(cptr + 1, 2) = fnum Then
					p = ScanSlotForCode(cptr, 0, "SD")
					' The same offset as slwptr in ScanScoreForXY, with SCD(7) in place of stno.
					slwptr = p + 7 + SCD(7)
					slotnum = 1
					byteslag = GetByte(slwptr + slotnum, 2)
				End If
			End If
			If IsSlotBlock(cptr) Then
				If byteslag > 0 Then
					byteslag = byteslag - 1
				Else
					slotnum = slotnum + 1
					byteslag = GetByte(slwptr + slotnum, 2)
				End If
			End If
		Loop While cptr < slotptr
	End Sub
	
	''' <summary>
	''' On type 1 staves a value is cut to about three quarters: 8 gives 8 - 2 = 6, and 7 gives 7 -
	''' 1 = 6.
	''' </summary>
	Private Function FN_reduce(ByVal stavetype, ByVal x)
		If stavetype = 1 Then
			FN_reduce = x - (x >> 2)
		Else
			FN_reduce = x
		End If
	End Function
	''' <summary>
	''' Starts from system 0's left indent and adds the Slotwidth of each slot before cptr.
	''' </summary>
	Public Function ScanScoreForPointer(ByVal cptr) As Object
		Dim slptr, xpos As Integer
		slptr = 4
		slptr = NextSlot(slptr)
		xpos = GetCsysLhindent(0)
		Do While slptr < cptr And Not EndOfScore(slptr)
			xpos = xpos + Slotwidth(slptr)
			slptr = NextSlot(slptr)
		Loop
		ScanScoreForPointer = xpos
	End Function
	''' <summary>
	''' Resets stave st's clef and keys and the timing values, then replays every slot up to aptr; f
	''' is passed on only for slots from the start of aptr's bar.
	''' </summary>
	Public Sub ScanScoreUpto(ByVal aptr, ByVal st, ByVal f)
		Dim h, mcurbar As Integer
		h = 4
		mcurbar = StartOfBar(aptr)
		clef(st) = 257
		key(0, st) = 2056
		key(1, st) = 2056
		If f Then ResetAccshifts(st, st)
		microbeats = 384
		grouplen = 192
		barbeat = 0
		tempo = 120
		Do While (Not EndOfScore(h)) And h <= aptr
			If SSSS(h) = "**SL" Then
				' barbeat grows by one bar of microbeats at each barline.
				If IsBarline(h) Then barbeat = barbeat + microbeats
				ScanSlot(h, st, f And h >= mcurbar)
				
			End If
			h = NextSlot(h)
		Loop
	End Sub
	
	Public Sub ScanScoreForTrillDefinitions(ByRef trilldefinitions As Object)
		Dim n, ptr As Integer
		Dim i As Integer
		
		ptr = 4
		ResetTrillDefinitions(trilldefinitions)
		' The bound is the class field cptr, so a later "TD" overwrites an earlier one and the
		' last one at or before cptr is kept.
		Do While Not (EndOfScore(ptr)) And ptr <= cptr
			n = ScanSlotForCode(ptr, 0, "TD")
			If n > 0 Then
				trilldefinitions(0) = &H10004454
				For i = 1 To 14
					trilldefinitions(i) = SCD(n + i)
				Next
				' Word 15 is copied only when byte 3 of the code's first word is 16.
				If GetByte(n, 3) = 16 Then trilldefinitions(15) = SCD(n + 15)
			End If
			ptr = NextSlot(ptr)
		Loop
	End Sub
	
End Class
