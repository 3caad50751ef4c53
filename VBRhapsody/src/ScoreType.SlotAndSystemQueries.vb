' Interprets a packed score buffer addressed by word pointers, in which four-character markers tag
' the blocks: "**SL" slots, "**SY" systems, "**ST" stave headers, "**HD" the heading block, and
' "****" for the score end. The clef and key routines keep per-stave clef and key words and AccSh,
' a 64-position table of accidental shifts biased by 16. ScanSlot updates that shared state code
' by code, so its effect carries from one call to the next. The system queries locate a system
' block by fnum, find its "SD" code and read indents, selection bits, stave heights and lengths at
' fixed offsets from it. The rest decode slot header words and read stave and heading data from
' the blocks before "**HD".
Option Strict Off
Option Explicit On
Partial Public Class ScoreType
	
	'  ***** CLEF AND KEYSIGNATURE *****
	
	Private Sub ScanSlot(ByVal slptr As Object, ByVal st As Object, ByVal f As Object)
		
		' Codes begin three words after the slot marker. f selects whether note accidentals and
		' barline resets update AccSh table 1.
		Dim ptr As Integer
		Dim code As String
		
		ptr = slptr + 3
		
		If IsBarline(slptr) Then
			' Only the low 12 bits are kept. obar_type is cleared so that an OB code applies only
			' to the bar it appears in.
			bar_type = GetNibble(slptr + 1, 1) And 4095 'Bar_type signals time signature change
			obar_type = 0
		End If
		
		
		Do While Not EndOfCodes(ptr)
			
			code = SS(ptr)
			
			' A time signature is applied whatever stave it names, before the stave filter below.
			If code = "TS" Then SetMicrobeatsForTimeSig(SCD(ptr + 1))
			
			If GetByte(ptr, 2) = st Then
				Select Case code
					Case "CL"
						SetClef(st, GetByte(ptr + 1, 0))
					Case "KS"
						SetKeysig(st, GetByte(ptr + 1, 0), f)
					Case "TP"
						tempo = SCD(ptr + 1)
					Case "OB"
						obar_type = SCD(ptr + 1)
					Case "NC"
						If f = False Then GoTo nextcode
						Dim shiftidx, k, j As Integer
						' The low 4 bits give the count of following note words. In each word, the
						' low 6 bits give the position and bits 8-9 give the shift index. Index 0
						' leaves that position as it was.
						For j = 1 To SCD(ptr + 3) And 15
							k = SCD(ptr + 3 + j) And 63
							shiftidx = (SCD(ptr + 3 + j) >> 8) And 3
							If shiftidx > 0 Then AccSh(1, st, k) = AccShift(shiftidx) + 16
						Next 
				End Select
			End If
nextcode: 
			ptr = NextCode(ptr)
		Loop 
		
		' This runs after the codes, so at a barline any accidentals just stored in table 1 are
		' replaced by the key's values.
		If IsBarline(slptr) And f Then ResetAccshift(1, st)
		
	End Sub
	
	Private Sub SetDefaultClefKeys(ByVal sst As Object, ByVal est As Object)
		
		Dim st As Integer
		
		For st = sst To est
			' Clef 1 is stored with no previous clef in the upper byte.
			clef(st) = 1
			ResetAccshift(0, st) 'Collect the 4 key information into every position, and reset old mixed shifts
			ResetAccshift(1, st)
		Next 
		
	End Sub
	
	''' <summary>
	''' The old current clef moves into the second byte and the new one takes the low byte. For
	''' example, 1 followed by 3 gives &amp;H103, and only the low byte drives ResetAccshift.
	''' </summary>
	Private Sub SetClef(ByVal st As Object, ByVal c As Object)
		
		'Store an incoming clef command.
		
		clef(st) = ((clef(st) And &HFF) << 8) + c
		
	End Sub
	
	Private Sub SetKeysig(ByVal st As Object, ByVal k As Object, ByVal f As Object)
		
		'Store an incoming keysig
		
		key(0, st) = ((key(0, st) And &HFF) << 8) + k
		' Both tables receive the same key history, so both keep the current key in the low byte.
		key(1, st) = ((key(1, st) And &HFF) << 8) + k
		If f Then
			ResetAccshift(0, st)
			ResetAccshift(1, st)
		End If
		
	End Sub
	
	Private Sub ResetAccshifts(ByVal sst As Object, ByVal est As Object)
		
		Dim st As Integer
		
		For st = sst To est
			ResetAccshift(0, st)
			ResetAccshift(1, st)
		Next 
		
	End Sub
	'First resets accshift according to current clef and key signatures
	
	Private Sub ResetAccshift(ByVal f As Object, ByVal st As Object)
		
		Dim A, i As Integer
		
		' Stave numbers below 1 are ignored.
		If st < 1 Then Exit Sub
		
		For i = 0 To 63
			
			' Adding 70 keeps the dividend non-negative for clef offsets up to 70, so A is a
			' degree from 0 to 6.
			A = (i - ClefOffset(clef(st) And &HFF) + 70) Mod 7
			
			' Shifts of -1, 0 or 1 are stored as 15, 16 or 17.
			AccSh(f, st, i) = Mastershift(key(f, st) And &HFF, A) + 16
			
		Next 
		
	End Sub
	
	Private Function Mastershift(ByVal k As Object, ByVal n As Object) As Object
		
		' The degree is mapped onto a threshold. For example, A=3 gives n=8-7=1, so key 0-1
		' returns -1, 2-8 returns 0 and 9 or more returns 1.
		n = 2 * n + 2
		If n > 6 Then n = n - 7
		Select Case k
			Case Is <= n
				Mastershift = -1
			Case Is <= n + 7
				Mastershift = 0
			Case Else
				Mastershift = 1
		End Select
		
	End Function
	
	Public Function GetCsysptr(ByVal fnum As Object) As Object
		
		Dim ptr, sysptr As Integer
		
		sysptr = 0
		
		ptr = 4
		
		' Scanning continues to the end, so when several systems share fnum the last match wins.
		' The result is 0 when none matches.
		Do While ptr < cptr And Not SSSS(ptr) = "****"
			
			If SSSS(ptr) = "**SY" And GetByte(ptr + 1, 2) = fnum Then sysptr = ptr
			
			ptr = NextBlock(ptr)
		Loop 
		
		GetCsysptr = sysptr
		
	End Function
	
	Private Sub SetStaveHeights()
		'Note that this is only set for a single system
		
		Dim sysptr, j As Integer
		
		sysptr = 4
		
		j = 1
		' Stave headers are numbered 1 upward in the order they appear before "**HD".
		Do While SSSS(sysptr) <> "**HD"
			If SSSS(sysptr) = "**ST" Then
				stavetop(j) = GetNibble(sysptr + 5, 0)
				stavebot(j) = GetNibble(sysptr + 5, 1)
				j = j + 1
			End If
			sysptr = NextBlock(sysptr)
		Loop 
		
	End Sub
	
	Private Function GetDefaultSysheight(ByVal selection As Object) As Object
		
		Dim ptr, j, height As Integer
		
		ptr = 4
		
		j = 1
		
		height = 0
		
		Do While SSSS(ptr) <> "**HD"
			If SSSS(ptr) = "**ST" Then
				If IsSelected(j, selection) Then
					' The height of a stave is its top nibble plus its bottom nibble.
					height = height + (GetNibble(ptr + 5, 0) + GetNibble(ptr + 5, 1))
				End If
				j = j + 1
			End If
			ptr = NextBlock(ptr)
		Loop 
		
		GetDefaultSysheight = height
		
	End Function
	
	Public Function GetFormat0Indent() As Object
		
		Dim ptr As Integer
		
		ptr = 4
		' The first block is skipped. There is no end check, so a system with fnum 0 must exist.
		Do
			ptr = NextBlock(ptr)
		Loop Until SSSS(ptr) = "**SY" And GetByte(ptr + 1, 2) = 0
		
		ptr = ScanSlotForCode(ptr, -1, "SD")
		
		GetFormat0Indent = SCD(ptr + 3)
		
	End Function
	
	Public Function GetCsysLhindent(ByVal fnum As Object) As Object
		GetCsysLhindent = GetSysLhindent(GetCsysptr(fnum))
		
	End Function
	
	Public Function GetCsysLmargin(ByVal fnum As Object) As Object
		GetCsysLmargin = GetSysLhindent(GetCsysptr(fnum))
		
	End Function
	
	Public Function GetCSysLength(ByVal fnum As Object) As Object
		GetCSysLength = GetSysLength(GetCsysptr(fnum))
		
	End Function
	
	
	Public Function GetCSysSelection(ByVal fnum As Object) As Long
		
		Dim ptr As Integer
		
		ptr = GetCsysptr(fnum)
		
		' -1 marks that no system matches fnum.
		If ptr = 0 Then
			GetCSysSelection = -1
		Else
			ptr = ScanSlotForCode(ptr, -1, "SD")
			
			GetCSysSelection = GetLong(ptr + 5)
		End If
	End Function
	
	Private Function GetSysHeight(ByVal slptr As Object, ByVal selection As Object) As Object
		
		Dim ptr As Integer
		Dim height As Integer
		Dim j As Integer
		
		height = 0
		
		ptr = ScanSlotForCode(slptr, -1, "SD")
		
		' A selection of 0 means the system's own stored selection is used.
		If selection = 0 Then selection = GetLong(ptr + 5)
		
		For j = 1 To SCD(7)
			If IsSelected(j, selection) Then
				' The heights of stave j are the two nibbles of word SD+6+j, and the loop count is
				' read from word 7.
				height = height + GetNibble(ptr + 6 + j, 0)
				height = height + GetNibble(ptr + 6 + j, 1)
			End If
		Next 
		
		GetSysHeight = height
		
	End Function
	
	Private Function GetSysLhindent(ByVal sysptr As Object) As Object
		
		Dim ptr As Integer
		ptr = ScanSlotForCode(sysptr, -1, "SD")
		GetSysLhindent = SCD(ptr + 3)
		
	End Function
	
	Public Function GetSysLength(ByVal sysptr As Object) As Object
		
		Dim LenSize, k, total As Integer
		
		total = 0
		GetSysLength = 0
		
		If sysptr = 0 Then Exit Function
		
		Dim j As Integer
		j = ScanSlotForCode(sysptr, -1, "SD")
		' The per-stave height words are skipped. The next word is a count of length entries, and
		' byte 0 of each entry is summed.
		j = j + (7 + SCD(7))
		
		LenSize = SCD(j)
		For k = 1 To LenSize
			j = j + 1
			total = total + GetByte(j, 0)
		Next 
		
		GetSysLength = total
		
	End Function
	
	Public Function GetFirstNotePtr() As Object
		
		Dim v, ptr As Integer
		
		' When no slot holds an "NC" code, the end pointer that stopped the walk is returned.
		ptr = NextSlot(4)
		Do Until EndOfScore(ptr)
			v = ptr + 3
			Do Until EndOfCodes(v)
				If SS(v) = "NC" Then
					GetFirstNotePtr = ptr
					Exit Function
				End If
				v = NextCode(v)
			Loop 
			ptr = NextSlot(ptr)
		Loop 
		
		GetFirstNotePtr = ptr
		
	End Function
	
	
	Public Function IsBarline(ByVal slptr As Object) As Boolean
		
		Select Case SSSS(slptr)
			Case "****", "**HD", "**SC"
				'Handle first header line as a "barline" to prevent backspace and space (this allows right-justification)
				IsBarline = True
			Case "**SL"
				' A negative slot header word, with the sign bit set, marks a barline.
				IsBarline = SCD(slptr + 1) < 0
			Case Else
				IsBarline = False
		End Select
		
	End Function
	
	Public Function IsBarline2(ByVal slptr As Object) As Boolean
		
		Select Case SSSS(slptr)
			Case "****"
				'Handle first header line as a "barline" to prevent backspace and space (this allows right-justification)
				IsBarline2 = True
			Case Else
				' Unlike IsBarline, the sign test here is applied to every block type except the
				' score end.
				IsBarline2 = SCD(slptr + 1) < 0
		End Select
		
	End Function
	
	Public Function IsBarline3(ByVal slptr As Object) As Boolean
		
		Select Case SSSS(slptr)
			Case "**SL"
				IsBarline3 = SCD(slptr + 1) < 0
			Case Else
				IsBarline3 = False
		End Select
		
	End Function
	
	
	Private Function IsEndBar(ByVal slptr As Object) As Boolean
		
		IsEndBar = GetBit(slptr + 1, 20) <> 0
		
	End Function
	
	Public Function IsRehearsalLetter(ByVal slptr As Object) As Boolean
		Select Case SSSS(slptr)
			Case "**SL"
				' This needs the sign bit set and bits 16-18 equal to 4.
				IsRehearsalLetter = (SCD(slptr + 1) And &H80070000) = &H80040000
			Case Else
				IsRehearsalLetter = False
		End Select
	End Function
	
	Public Function EndOfScore(ByVal slptr As Object) As Boolean
		
		' A null pointer counts as the end, so walks ending in pointer 0 terminate.
		If slptr = 0 Then
			EndOfScore = True
		Else
			EndOfScore = (SSSS(slptr) = "****")
		End If
		
	End Function
	
	Public Function EndOfCodes(ByVal p As Object) As Boolean
		
		EndOfCodes = (SS(p) = "**")
		
	End Function
	
	Public Function IsSlotBlock(ByVal p As Object) As Boolean
		
		IsSlotBlock = SSSS(p) = "**SL"
		
	End Function
	
	Private Function IsSystemBlock(ByVal p As Object) As Boolean
		
		IsSystemBlock = (SSSS(p) = "**SY")
		
	End Function
	
	Public Function GetFnum(ByVal slptr As Object) As Integer
		'Return fnum, which will be -1 if an HD slot is addressed.
		
		GetFnum = GetByte(slptr + 1, 2)
		
	End Function
	
	Public Function SlotIsEmpty(ByVal slptr As Object) As Object
		
		If SSSS(slptr) <> "**SL" Then
			SlotIsEmpty = False
		Else
			' The sign bit must be clear, so the slot is not a barline, and the low 16 bits must
			' equal 3.
			SlotIsEmpty = (SCD(slptr + 1) And &H8000FFFF) = &H3
		End If
		
	End Function
	
	Public Function Slotwidth(ByVal ptr As Object) As Object
		
		Slotwidth = SCD(ptr + 2) And &HFF
		
	End Function
	
	Public Function Frontspace(ByVal ptr As Object) As Object
		
		If IsSlotBlock(ptr) Then
			Frontspace = GetByte(ptr + 2, 1)
		Else
			Frontspace = 0
		End If
		
	End Function
	
	Public Function Backspace(ByVal ptr As Object) As Object
		
		If IsSlotBlock(ptr) Then
			' This is byte 0 minus byte 1. For example, 20 and 8 give a backspace of 12.
			Backspace = GetByte(ptr + 2, 0) - GetByte(ptr + 2, 1)
		Else
			Backspace = 0
		End If
		
	End Function
	
	Public Function GetStaveData1(Optional ByVal st As Object = 0) As Object
		
		Dim ptr As Integer
		Dim n As Integer
		
		' A stave of 0 means the current stave, cst.
		If st = 0 Then st = cst
		
		ptr = 4
		
		' Stave headers are assumed to be the first blocks after word 4, one block per stave.
		For n = 1 To st
			ptr = NextBlock(ptr)
		Next 
		
		GetStaveData1 = SCD(ptr + 3)
		
	End Function
	
	Public Function GetStaveData2(Optional ByVal st As Object = 0) As Object
		
		Dim ptr As Integer
		Dim n As Integer
		
		If st = 0 Then st = cst
		
		ptr = 4
		
		For n = 1 To st
			ptr = NextBlock(ptr)
		Next 
		
		GetStaveData2 = SCD(ptr + 4)
		
	End Function
	
	Public Function GetStaveData(ByRef STD As Object, ByVal st As Object) As Object
		
		'Get stave header information for current CSY
		
		Dim ptr As Integer
		Dim i, j, k As Integer
		
		ptr = 4
		
		For j = 1 To st
			ptr = NextBlock(ptr)
		Next 
		
		STD.stdata1 = SCD(ptr + 3)
		
		STD.stdata2 = SCD(ptr + 4)
		
		STD.stdata3 = SCD(ptr + 5)
		
		i = ptr + 2
		
		' Each entry starts with its own length, so adding it hops to the next entry. The first
		' hop skips the fixed header words.
		i = i + SCD(i)
		
		STD.stname = GetString(i + 1)
		
		i = i + SCD(i)
		
		STD.stabbreviation = GetString(i + 1)
		
		i = i + SCD(i)
		
		STD.stvoice = GetString(i + 1)
		
		i = i + SCD(i)
		
		STD.stclef = 0
		
		' When bit &H2000000 is set, 32 stored words are read. Otherwise an identity map is built.
		If STD.stdata1 And &H2000000 Then
			For k = 0 To 31
				STD.stpitchmap(k) = SCD(ptr + 6 + k)
			Next 
		Else
			For k = 0 To 31
				' Each word packs four consecutive bytes. For example, k=1 gives bytes 4, 5, 6 and
				' 7, which is &H07060504.
				STD.stpitchmap(k) = 4 * k Or ((4 * k + 1) << 8) Or ((4 * k + 2) << 16) Or ((4 * k + 3) << 24)
			Next 
		End If
		
		GetStaveData = STD
		
	End Function
	
	Public Function FindPCData(ByVal midichannel As Object) As Object
		
		'Return PC data given midi channel
		
		Dim ptr As Integer
		
		' Only the top 4 bits and low 4 bits take part in the channel comparison.
		midichannel = midichannel And &HF000000F
		
		ptr = 4
		
		Do
			ptr = NextBlock(ptr)
			If SSSS(ptr) = "**ST" Then
				If (SCD(ptr + 3) And &HF000000F) = midichannel Then
					' A stave whose word 4 is 0 is passed over and the search continues.
					If SCD(ptr + 4) And &HFFFFFFFF Then 'If there is PC data
						FindPCData = SCD(ptr + 4)
						Exit Function
					End If
				End If
			End If
		Loop Until SSSS(ptr) = "**HD"
		
		FindPCData = 0
		
	End Function
	
	
	Public Sub GetHeadings()
		
		Dim hptr, j As Integer
		Dim k As Integer
		Dim tptr As Integer
		Dim code As String
		
		hptr = 4
		
		For j = 1 To 8
			HeaderText(j) = ""
		Next 
		
		' Defaults from settings are loaded first and remain when the score has no heading block
		' or no matching code.
		HeaderText(7) = My.Settings.PageNoText
		
		HeaderFont(1) = My.Settings.Font1
		HeaderFont(2) = My.Settings.Font2
		HeaderFont(3) = My.Settings.Font3
		HeaderFont(4) = My.Settings.Font4
		HeaderFont(5) = My.Settings.Font5
		HeaderFont(6) = My.Settings.Font6
		HeaderFont(7) = My.Settings.Font7
		HeaderFont(8) = My.Settings.Font8
		
		HeaderPos(1) = My.Settings.Hpos1
		HeaderPos(2) = My.Settings.Hpos2
		HeaderPos(3) = My.Settings.Hpos3
		HeaderPos(4) = My.Settings.Hpos4
		HeaderPos(5) = My.Settings.Hpos5
		HeaderPos(6) = My.Settings.Hpos6
		HeaderPos(7) = My.Settings.Hpos7
		HeaderPos(8) = 0
		
		Do
			hptr = NextBlock(hptr)
		Loop Until SSSS(hptr) = "**HD" Or EndOfScore(hptr)
		
		If EndOfScore(hptr) Then Exit Sub
		
		k = hptr + 3
		Do While SS(k) <> "**"
			code = SS(k)
			Select Case code
				Case "TL"
					' TL codes use byte 2 to pick slots 1-4, and values beyond these fall back to
					' slot 1.
					j = GetByte(k, 2) + 1
					If j > 4 Then j = 1
				Case "HD"
					j = 5
				Case "FT"
					j = 6
				Case "PN"
					j = 7
				Case "SG"
					j = 8
			End Select
			' Each heading code holds its position at k+1 and a second font argument at k+2. A
			' length-prefixed font name follows at k+4, and the text comes after the name.
			HeaderPos(j) = SCD(k + 1)
			tptr = k + 4 'Address font number here
			HeaderFont(j) = GetFont(GetString(tptr + 1), SCD(k + 2))
			tptr = tptr + SCD(tptr) 'Address text here
			HeaderText(j) = GetString(tptr + 1)
			k = NextCode(k)
		Loop 
		
	End Sub
	
	Public Function GetFontByNumber(ByVal n As Object) As Object
		
		Dim hptr As Integer
		
		hptr = 4
		' Starting at word 6, the routine hops over length-prefixed entries: one hop for n of 1 or
		' less, two for 2 and three for 3 or more.
		hptr = hptr + 2
		hptr = hptr + SCD(hptr)
		If n > 1 Then hptr = hptr + SCD(hptr)
		If n > 2 Then hptr = hptr + SCD(hptr)
		GetFontByNumber = GetString(hptr + 1)
		
	End Function
	
End Class
