Option Strict Off
Option Explicit On
Partial Public Class ScoreType
	
    Private Sub RepaginateScore(ByVal sptr As Object, ByVal fn As Object, ByVal pagelen As Object, ByVal tmargin As Object, ByVal bmargin As Object)
		Dim available As Integer
		Dim vpos As Integer
		Dim itemfound As Boolean
		Dim nextpage As Integer
		Dim warning As Boolean
		Dim slptr, sptr2, sptr3, sdptr, totalht, sysht, nitems, inc, itempos As Integer
		
		slptr = 4 'Ptr to first system
		slptr = NextSystemPtr(slptr, fn) 'Ptr to 1st system
		nextpage = 0
		vpos = tmargin + 200
		available = pagelen - bmargin
		itemfound = False
		
		warning = False

		' Systems up to sptr keep their positions. Only the page they end on is recomputed, so
		' placement resumes after them.
		While slptr <= sptr And SSSS(slptr) <> "****"
			My.Forms.MDIWindow.ProgressBar1.Value = 100 * slptr / SCD.Length
			sdptr = ScanSlotForCode(slptr, -1, "SD")
			' The SD word at offset 4 holds the system's vertical position, so position plus
			' height gives its page. E.g. pagelen 1000, position 1850 and height 120 give
			' vpos 1970, nextpage 1 and available 2000 minus bmargin.
			vpos = SCD(sdptr + 4) + GetSysHeight(slptr, 0)
			nextpage = vpos \ pagelen
			available = ((nextpage + 1) * pagelen) - bmargin
			itemfound = False
			slptr = NextSystemPtr(slptr, fn) 'next system
		End While
		
		'Test here for system oversize error
		If (available - vpos < GetSysHeight(slptr, 0)) Then
			' The space left below the last kept system is too small for the next one, so
			' placement starts on a fresh page.
			nextpage = nextpage + 1
			itemfound = True
			vpos = (nextpage * pagelen) + tmargin
			available = ((nextpage * pagelen) + pagelen) - bmargin
		End If
		
		Do While SSSS(slptr) <> "****"
			My.Forms.MDIWindow.ProgressBar1.Value = 100 * slptr / SCD.Length
			
			'add the system height to any other height(s)
			
			'Scan all systems on this page and stop if
			'we reach max.
			'Calculate space available
			sysht = available - vpos
			sptr2 = slptr
			totalht = 0
			nitems = 0
			Do 
				inc = GetSysHeight(sptr2, 0)
				totalht = totalht + inc
				nitems = nitems + 1
				sptr2 = NextSystemPtr(sptr2, fn)
			Loop Until totalht > sysht Or SSSS(sptr2) = "****"
			' The system that overflowed is taken back, so only systems that fit go on this page.
			If totalht > sysht Then
				totalht = totalht - inc
				nitems = nitems - 1
			End If
			' When no system fits, one is placed anyway and the final message is raised. After a
			' page break it starts at the top margin. Otherwise it is pushed up so its bottom
			' meets the bottom margin.
			If nitems < 1 Then
				nitems = 1
				totalht = sysht
				warning = True
				If itemfound Then 'thisone
					vpos = (nextpage * pagelen) + tmargin
				Else
					vpos = ((nextpage + 1) * pagelen) - bmargin - inc
				End If
				
			End If
			
			If nitems > 0 Then
				
				'Use available space for remaining systems
				inc = totalht \ nitems
				' Leftover height is shared evenly among sptr3 + 1 gaps, using the average system
				' height. E.g. sysht 900 and three systems totalling 750 give inc 250, sptr3 3 and
				' avgsys (900 - 750) \ 4 = 37 above each system. A forced oversize system gets inc
				' = sysht and avgsys 0.
				sptr3 = sysht \ inc
				totalht = sptr3 * inc
				Dim avgsys As Integer
				avgsys = (sysht - totalht) \ (sptr3 + 1) 'spare space left now
				
				For itempos = 1 To nitems
					vpos = vpos + avgsys
					
					sdptr = ScanSlotForCode(slptr, -1, "SD")
					PutInteger(sdptr + 4, vpos)
					vpos = vpos + GetSysHeight(slptr, 0)
					slptr = NextSystemPtr(slptr, fn) 'next system
				Next itempos
			End If
			nextpage = nextpage + 1
			itemfound = True
			vpos = (nextpage * pagelen) + tmargin
			available = ((nextpage * pagelen) + pagelen) - bmargin
		Loop
		
		' After a filled page nextpage has been advanced past it, so it equals the page count. When no
		' page was filled here it is still the last kept system's page index.
		If Not itemfound Then nextpage = nextpage + 1
		PutFormatNpages(fn, nextpage)
		
		ResetAllCanvases(fn)
		
		If warning Then
            MsgBox("Some systems may be too big to fit on a page. Either increase the page size or decrease the point size and reconstruct this format.")
        End If
    End Sub
	
    Private Function NextSystemPtr(ByVal slptr As Object, ByVal fn As Object) As Object
        ' 0 means the start of the data. At least one block is always skipped, so the block at
        ' slptr itself is never returned. The "****" block is returned when no further system of
        ' format fn exists.
        If slptr = 0 Then
            slptr = 4
        End If
        Dim ep As Boolean
        Do
            slptr = NextBlock(slptr)
            Dim s As String = SSSS(slptr)
            ep = (s = "****") OrElse (s = "**SY" And GetByte(slptr + 1, 2) = fn)
        Loop Until ep

        Return slptr
    End Function
	
	
    Private Sub SetNextFormatParameters()
        Dim fmt As Integer
        Dim nextsysptr, formats As Integer
        Dim bitmap As Long

        nextsysptr = 4
        'Set next format number
        formats = 0
        maxformat = -1
        bitmap = 0

        ' Format numbers are gathered from the system headers before "**HD". nextformat becomes
        ' the lowest unused number, e.g. formats 0, 1 and 3 give 2.
        Do While SSSS(nextsysptr) <> "**HD"
            If (SSSS(nextsysptr) = "**SY") Then
                fmt = GetByte(nextsysptr + 1, 2)
                If (fmt > maxformat) Then
                    maxformat = fmt
                End If
                bitmap = bitmap Or (1 << fmt)
            End If
            nextsysptr = NextBlock(nextsysptr)
        Loop
        nextformat = 0
        Do While (bitmap And (1 << nextformat))
            nextformat = nextformat + 1
        Loop
    End Sub
    Private Function InsertSystemBlock(ByVal slptr As Object, ByVal fn As Object, ByVal f_para As Object, ByVal f_sel As Object, ByVal lhindent As Object, ByVal syslen As Object, ByVal FDbklen As Object, ByVal f As Object) As Object
        Dim clefwidth, staveheight, blklen, sigwidth As Integer
        Dim i, sdptr, ptr, FDptr, nstaves, ks, KSwidth As Integer
        nstaves = SCD(7)
        ' The block is 3 header words plus an SD slot of 8 + nstaves words, followed by FDbklen
        ' words copied from Bk.
        blklen = 10 + nstaves + 1 + FDbklen

        'Make space for block
        MoveData(slptr, blklen)
        'Make the header
        PutInteger(slptr, CodeNumber("**SY"))
        PutNibble(slptr + 1, 0, blklen)
        ' An "OB" type of 4 or 6 at the end of the previous system sets bit 8 here, which widens
        ' the header by 48 below.
        If obar_type = 4 Or obar_type = 6 Then
            bar_type = bar_type Or 8
        End If
        PutNibble(slptr + 1, 1, fn Or 1792)
        PutInteger(slptr + 2, &H10S) 'width = 16
        sdptr = slptr + 3
        PutInteger(sdptr, CodeByte("SD", 0, 7 + nstaves + 1))
        PutInteger(sdptr + 1, bar_type)
        PutInteger(sdptr + 2, 0)
        PutLong(sdptr + 5, f_sel)
        clefwidth = 0
        KSwidth = 0
        staveheight = 0
        For i = 1 To nstaves
            If IsSelected(i, f_sel) Then
                ' Only selected staves add to the vertical advance, but top and bottom extents are
                ' stored for every stave.
                staveheight = staveheight + (stavetop(i) + stavebot(i))
            End If
            PutNibble(sdptr + 6 + i, 0, stavetop(i))
            PutNibble(sdptr + 6 + i, 1, stavebot(i))

            ' A clef whose high byte is not &HFF reserves 56 for all staves. The key signature
            ' reserves the widest width found across staves.
            If (clef(i) And &HFF00) <> (&HFF00) Then
                clefwidth = 56
            End If
            If (key(0, i) And &HFF00) <> (&HFF00) Then
                ks = key(0, i) And &HFF
                sigwidth = KeySigWidth(ks)
                If KSwidth < sigwidth Then KSwidth = sigwidth
            End If

        Next i

        ptr = sdptr + 7 + nstaves
        PutInteger(ptr, 0) 'no objects present
        'Adjust barline and clef widths
        Increment(slptr + 2, clefwidth + KSwidth + 16)
        If (bar_type And 8) Then
            PutByte(slptr + 2, 0, GetByte(slptr + 2, 0) + 48)
        End If

        PutByte(slptr + 2, 1, GetByte(slptr + 2, 0) - 16)
        'Calculate place to put FD block if any

        FDptr = sdptr + GetByte(sdptr, 3)
        If FDbklen > 0 Then
            For i = 0 To FDbklen - 1
                PutInteger(FDptr + i, Bk(i))
            Next i
        End If
        ' These are cleared before ReconstructSystemBlock, which sets them from the barline where
        ' this system is cut, ready for the next system's header.
        bar_type = 0
        obar_type = 0

        Dim sptr As Integer
        sptr = ReconstructSystemBlock(slptr, lhindent, syslen, f_para, f)
        ' The vertical position goes into the SD word at offset 4, which RepaginateScore later
        ' reads and rewrites.
        PutInteger(sdptr + 4, vtindent)
        vtindent = vtindent + staveheight
        SetClefKeyParameters(slptr, sptr)
        Return sptr
    End Function
	
    Private Sub SetClefKeyParameters(ByVal slptr As Object, ByVal slptr2 As Object)
        Dim t_block As Integer

        If IsBarline(slptr) Then
            bar_type = GetNibble(slptr + 1, 1) And 4095S
            obar_type = 0 ' If system begins with barline then get barline type

        End If
        ' Slots are applied in order, so the last clef, key or "OB" change before slptr2 carries
        ' into the next system.
        Do
            If SSSS(slptr) = "**SL" Then
                ' Set Clefs and key if not overridden by barline objects
                ' Apply any barline objects that may be in system

                If IsBarline(slptr) Then
                    obar_type = 0
                End If
                t_block = slptr + 3
                Do While SS(t_block) <> "**"
                    Select Case SS(t_block)
                        Case "CL"
                            clef(GetByte(t_block, 2)) = SCD(t_block + 1)
                        Case "KS"
                            key(0, GetByte(t_block, 2)) = SCD(t_block + 1)
                        Case "OB"
                            obar_type = SCD(t_block + 1)
                    End Select
                    t_block = NextCode(t_block)
                Loop
            End If
            slptr = NextBlock(slptr)
        Loop While slptr < slptr2
    End Sub
    Private Function ReconstructSystemBlock(ByVal slptr As Object, ByVal lhindent As Object, ByVal syslen As Object, ByVal f_para As Object, ByVal f As Object) As Object
        ' f = System fitting
        ' 0 = as many as possible
        ' 1 = a more or less optimal number
        ' 2 = optimal then evenly
        ' 3 = optimal then put extra systems first

        Dim optimal_length As Integer 'Minimum length optimal with good spacing
        Dim thisone, notableitem As Boolean
        Dim enbk, skip As Integer
        Dim sysfirst, leading As Integer
        Dim spos, nleading As Integer

        'Assume for the moment
        ' data is present from first to the first bar after the first staff object
        ' and from the first bar after the first staff object to the end of the system.  All other data in the system is ignored.

        optimal_length = syslen + (syslen >> 3)
        Dim complen As Integer
        complen = limit(f_para >> 16 And &HFF, 50, 150)
        optimal_length = (optimal_length * complen) \ 100
        Dim sdptr As Integer
        sdptr = ScanSlotForCode(slptr, -1, "SD")
        Dim selection As Long
        selection = GetLong(sdptr + 5)
        'FD is at root of slotcode.  Objects are indexed from this slot

        Dim sxtra As Integer
        'Accumulate widths of slots from present (slptr) to next bar.
        'Include next bar in the list.

        sxtra = 0

        Dim slot, slwidth, fright, pbarpt, lbarpt As Integer
        Dim optibar, forwardbar, cutptr, barindex As Integer
        Dim pre As Integer
        Dim obptr, bkptr, barstate As Integer
        Dim bigbar, bkidx As Integer

        slot = slptr
        barstate = 0
        pre = 0
        sysfirst = 1
        cutptr = 0
        thisone = False
        pbarpt = 0
        lbarpt = 0
        Do
            If slot = slptr Then
                fright = SCD(slot + 2) And 255S
                slwidth = GetByte(slot + 2, 1)
                sxtra = sxtra + fright
                enbk = 0
                Bk(enbk) = fright + (slwidth << 8)
            ElseIf SSSS(slot) = "**SL" Then
                fright = 0
                spos = ScanSlotForObject(slot, selection)
                If spos > 0 Then 'if selected object in slot or
                    If selection = -1 Then ' special flag -1 set in calling program to indicate
                        'an attempt to format a whole system
                        sysfirst = 0
                        fright = Slotwidth(slot)
                        slwidth = Frontspace(slot)
                    Else
                        If spos = 2 Then sysfirst = 0
                        CalculateSlotWidth(slot, selection, 0, slwidth, fright) ' check *REL* objects could affect this slot
                    End If
                    notableitem = False ' width info will be stored in bkgrd anyway in case of priority widening
                    'if this slot is empty, check that the bar is not empty, and if not
                    'treat the staff line as a line of dots for variable widths
                    If IsBarline(slot) And ((sysfirst > 0) Or (pre > 0)) Then notableitem = IsBarEmpty(slot, selection)
                    If Not notableitem Then
                        enbk = enbk + 1
                        obptr = ScanSlotForCode(slot, -1, "OB")
                        If obptr <> 0 Then obptr = SCD(obptr + 1)
                        If (obptr > 0 And obptr < 10) Or IsBarline(slot) Then
                            If f = 1 Then
                                barstate = 1
                            End If
                            If f = 2 And barstate = 1 Then
                                barstate = 2
                            End If
                            pbarpt = lbarpt
                            lbarpt = slot 'save pointer to previous barline
                            forwardbar = barindex 'save position of previous barline in table
                            barindex = enbk 'save position of this barline in table
                        End If
                        If pre > 0 Then 'add half inter-staff space here
                            ' The gap for skipped empty bars starts at 80 and grows by 16 per bar,
                            ' capped at 200. E.g. pre 3 gives 128.
                            bigbar = 80 + pre * 16
                            If bigbar > 200 Then bigbar = 200
                            fright = bigbar
                            slwidth = bigbar - 8
                        End If
                        sxtra = sxtra + fright
                        ' Each Bk entry packs the right width in byte 0 and the front width in
                        ' byte 1. Byte 2 counts the empty slots that follow, byte 3 holds pre, and
                        ' bit 31 is set when spos is 1 or 3.
                        Bk(enbk) = fright + (slwidth << 8) + (pre << 24)
                        If (spos = 3) Or (spos = 1) Then
                            Bk(enbk) = Bk(enbk) Or &H80000000
                        End If
                        pre = 0
                        If IsBarline(slot) Then
                            sysfirst = 1
                        End If
                    Else
                        ' An empty bar right after a barline counts twice.
                        pre = pre + 1 + sysfirst
                        sysfirst = 0
                        PutBkByte(enbk, 2, GetBkByte(enbk, 2) + 1) ' add another slot with no objects
                    End If
                Else
                    PutBkByte(enbk, 2, GetBkByte(enbk, 2) + 1) ' add another slot with no objects
                End If
            End If
            thisone = False
            ' Stop rules: 0 cuts at the last bar once past oldsysptr. 1 cuts after a bar once the
            ' width reaches optimal_length. 2 cuts at the bar following oldsysptr. 3 cuts one bar
            ' earlier where one exists.
            Select Case f
                Case 0
                    thisone = slot >= oldsysptr '  stop once past first bar and quit all formatting
                    If thisone Then
                        cutptr = lbarpt
                        optibar = barindex
                    End If
                Case 1
                    thisone = (barstate = 1 And sxtra >= optimal_length)
                    If thisone Then
                        cutptr = lbarpt
                        optibar = barindex
                    End If
                Case 2
                    If slot >= oldsysptr And barstate = 0 Then
                        barstate = 1
                    End If
                    thisone = (barstate = 2)
                    If thisone Then
                        cutptr = lbarpt
                        optibar = barindex
                    End If
                Case 3
                    thisone = slot >= oldsysptr
                    If thisone Then
                        If pbarpt > 0 Then
                            cutptr = pbarpt
                            optibar = forwardbar
                        Else
                            cutptr = lbarpt
                            optibar = barindex
                            FormatWarning = FormatWarning Or 4
                        End If
                    End If
            End Select
            ' The end block always stops the scan, so the loop ends even when no rule matches.
            If SSSS(slot) = "****" Then
                thisone = True
                cutptr = slot
                optibar = enbk
            End If

            If Not thisone Then
                slot = NextSlot(slot) 'Slot
            End If
        Loop Until thisone
        ' 0 means no bar was recorded.
        If cutptr = 0 Then 'next bar not found, paginate everything
            cutptr = PreviousBlock(slot) 'back up to previous slot
            optibar = enbk
        End If
        PutBkByte(optibar, 2, 0)
        ' chop data at this point
        If SSSS(cutptr) <> "****" Then
            If IsBarline(cutptr) Then
                bar_type = GetNibble(cutptr + 1, 1) And 4095S
            Else
                bar_type = 0
            End If
            obptr = ScanSlotForCode(cutptr, -1, "OB")
            If obptr > 0 Then
                obar_type = SCD(obptr + 1)
            Else
                obar_type = 0
            End If
            ' A special barline at the start of the next system copies byte 1 into byte 0 of the
            ' last entry, keeping room for it.
            If (bar_type And 7 Or obar_type) > 0 Then
                ' if the next system begins with a special barline rather than a normal bar,
                'stuff extra width into the preceding slot to make room in case of system elongation
                PutBkByte(optibar, 0, GetBkByte(optibar, 1)) ' move bar width to screen width
            End If
            cutptr = NextBlock(cutptr)
        End If
        'Fix Hindent
        sxtra = 0
        For bkidx = 0 To optibar
            sxtra = sxtra + GetBkByte(bkidx, 0)
        Next bkidx
        PutInteger(sdptr + 3, lhindent)
        leading = syslen - sxtra
        ' More than three times the content width left over is not stretched, and bit 1 of
        ' FormatWarning flags it. E.g. syslen 1000 with content 200 leaves 800, which is over 600.
        If leading > (3 * sxtra) Then
            leading = 0
            FormatWarning = FormatWarning Or 1
        End If
        'Reserve space for system header
        skip = SCD(7)
        bkptr = sdptr + 7 + skip
        ' pre now holds how many table words to add beyond the count already stored. The system
        ' length, SD length and returned pointer all move by that amount.
        pre = (optibar + 1) - GetNibble(bkptr, 0)
        MoveData(bkptr, pre)
        cutptr = cutptr + pre
        PutByte(sdptr, 3, GetByte(sdptr, 3) + pre)
        PutNibble(slptr + 1, 0, GetNibble(slptr + 1, 0) + pre)
        PutInteger(bkptr, optibar + 1)
        bkptr = bkptr + 1

        For bkidx = 0 To optibar
            PutInteger(bkptr + bkidx, Bk(bkidx))
        Next bkidx

        '*************************Leading******************************************************

        If leading = 0 Then
            ReconstructSystemBlock = cutptr
            Exit Function
        End If
        Dim rnd As New Random
        Dim fract As Integer
        fract = 1
        nleading = 100
        If leading > 0 Then
            Do While leading > 0 And (nleading > 0)
                ' Entries 1 to optibar - 1 change (entry optibar alone when that is 0 or 1),
                ' and repeated runs can differ. Each miss at the 255 limit, or at the byte 1 + 16
                ' floor when shrinking, counts toward 100 before giving up with bit 1 or 2.
                bkidx = rnd.Next(Math.Min(1, optibar), optibar)
                If GetByte(bkptr + bkidx, 0) + fract < 255 Then
                    Increment(bkptr + bkidx, fract)
                    leading = leading - fract
                Else
                    nleading = nleading - 1
                End If
            Loop
        Else
            Do While leading < 0 And (nleading > 0)
                bkidx = rnd.Next(Math.Min(1, optibar), optibar)
                If (GetByte(bkptr + bkidx, 0) - fract) > (GetByte(bkptr + bkidx, 1) + 16) Then
                    Increment(bkptr + bkidx, -fract)
                    leading = leading + fract
                Else
                    nleading = nleading - 1
                End If

            Loop
        End If
        If nleading = 0 And leading > 0 Then
            FormatWarning = FormatWarning Or 1
        End If
        If nleading = 0 And leading < 0 Then FormatWarning = FormatWarning Or 2
        ReconstructSystemBlock = cutptr
        Exit Function
    End Function
	
    Private Function IsBarEmpty(ByVal slptr As Object, ByVal selection As Object) As Boolean
        'Tests that a bar is empty of objects.  Returns true if empty otherwise false

        Dim locptr, spos As Integer
        locptr = slptr
        spos = 0
        'If a bar with cursor (time signature) something has to be
        'retained.
        If (SCD(slptr + 1) >> 16 And 7) > 1 Then
            'If barline is not empty it will be because there is a time signature
            'in it which has CC > 1 and can't be deleted
            IsBarEmpty = False 'cursor on staff.  Can't stretch it
            Exit Function
        End If
        'If we have on-bar tempo/sequence change slots,
        'stop barkptr here
        'Can't easily stretch across sequence discontinuity
        If ScanSlotForCode(slptr, -1, "OB") Then
            IsBarEmpty = False
            Exit Function
        End If
        If ScanSlotForCode(slptr, -1, "TS") Then
            IsBarEmpty = False
            Exit Function
        End If
        locptr = NextSlot(locptr)
        Do Until IsBarline(locptr)


            If (SCD(locptr + 1) And &HFFFF) = 3 Then 'if slotwidth is 3 quit
                IsBarEmpty = False
                Exit Function
            End If
            ' spos still holds the previous slot's result here.
            If spos = 1 Then
                IsBarEmpty = False
                Exit Function 'overlapped a barline
            End If
            spos = ScanSlotForObject(locptr, selection)
            If spos > 1 Then  ' if not empty
                IsBarEmpty = False
                Exit Function
            End If
            locptr = NextSlot(locptr)
        Loop
        IsBarEmpty = True
    End Function
End Class
