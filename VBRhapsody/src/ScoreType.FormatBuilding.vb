Partial Public Class ScoreType

    Private Function FindStave(ByVal st) 'given the stave number this returns the score table (SCD) pointer to that stave
        Dim ptr, n As Integer
        ptr = 4
        ' Stave 0 returns pointer 4 itself.
        For n = 1 To st
            ptr = NextBlock(ptr)
        Next
        Return ptr
    End Function

    Public Sub SetCursorTo(ByVal target, ByVal n) 'sets the cursor to a given system, bar or letter
        cptr = SetPointerTo(target, n)
    End Sub
    Public Function SetPointerTo(ByVal target, ByVal n) As Object 'place the score pointer in a given bar/system/rehearsal letter for starting score ***
        Dim ptr, bptr As Integer
        Dim nbar, nletter As Integer
        nbar = GetByte(15, 2)
        ' Starts one below the stored value so the first letter met reaches it.
        nletter = GetByte(15, 1) - 1
        ' With an *RS pickup in the first bar the count starts one lower, so the pickup takes no
        ' bar number of its own.
        If HasAnnacrucis() Then nbar -= 1
        ptr = 4
        Do
            bptr = ptr
            ptr = NextSlot(ptr)
            If IsBarline(ptr) Then nbar += 1
            If IsRehearsalLetter(ptr) Then nletter += 1
            Select Case target
                Case "Start"
                    If SSSS(ptr) = "**SL" Then Return ptr
                Case "End"
                    If EndOfScore(ptr) Then
                        ' Steps back one slot, since the end marker itself is not a cursor
                        ' position.
                        ptr = bptr : Return ptr
                    End If
                Case "Bar"
                    If nbar = n Then Return ptr
                Case "Letter"
                    If nletter = n Then Return ptr
            End Select
        Loop Until EndOfScore(ptr)
        ' An unmatched bar or letter, or an unknown target, leaves the pointer on the last slot
        ' before the end.
        ptr = bptr : Return ptr
    End Function
    Public Sub RepositionCursor(ByVal xptr, ByVal xst, ByVal xpos) 'reset the score cursor
        cptr = xptr ' this should have already been found by scanning the score
        cst = xst
        cpos = xpos
        ' Pointer 4 is the score start, so the cursor is moved to the first slot.
        If cptr = 4 Then cptr = NextSlot(4) 'cannot be at the start of a score
        ScanScoreUpto(cptr, cst, True)
        MDIWindow.SendPCNow(GetStaveData1(cst), GetStaveData2(cst)) ' update pc
    End Sub
    Public Function NRehearsalLetters() 'count the number of rehearsal letters in this score
        Dim slptr, ncode, flags As Integer
        slptr = 4 : ncode = 0
        Do Until EndOfScore(slptr)
            If IsSlotBlock(slptr) Then
                flags = GetInt(slptr + 1)
                If flags < 0 And (flags >> 16 And 7) = 4 Then ncode += 1
            End If
            slptr = NextSlot(slptr)
        Loop
        Return ncode
    End Function
    Public Function HasAnnacrucis() 'There is an annacrucis at the start of this score
        Dim n As Integer
        n = NextSlot(4) 'first bar
        Return ScanSlotForCode(n, 1, "RS") <> 0 'check for presence of an *RS code
    End Function
    Public Function AnnacrucisRest() 'the duration of the annacrucis rest
        Dim slptr As Integer
        Dim rsptr As Object
        slptr = NextSlot(4) 'first bar
        rsptr = ScanSlotForCode(slptr, 1, "RS") 'check for presence of an *RS code
        ' ScanSlotForCode gives 0 when the code is absent, so no *RS returns 0.
        If rsptr > 0 Then
            Return CalculateNoteLength(SCD(rsptr + 1))
        End If
        Return 0
    End Function
    ''' <summary>
    ''' nbars and time are added to, never cleared, so the caller must pass them in as zero.
    ''' </summary>
    Public Sub GetScoreInfo(ByRef nbars As Integer, ByRef time As Integer) ' get the number of bars and playing time of the score and set the tempo
        Dim zptr, zi As Integer
        tempo = 120 ' default
        zptr = 4
        Do Until EndOfScore(zptr)
            If SSSS(zptr) = "**SL" Then
                If IsBarline(zptr) Then
                    nbars += 1
                    ' Uses the tempo in force before this slot's *TP codes are read. Integer
                    ' maths, e.g. upper half 100 at tempo 120 gives 100*625\120 = 520.
                    time += (GetInt(zptr + 2) >> 16) * 625 \ tempo
                End If
                zi = zptr + 3
                Do Until SS(zi) = "**"
                    If SS(zi) = "TP" Then tempo = SCD(zi + 1) '*TP
                    zi = NextCode(zi)
                Loop
            End If
            zptr = NextSlot(zptr)
        Loop
    End Sub
    Public Sub ScanScoreForBlock(ByRef x1, ByRef x2, ByRef y1, ByRef y2) 'scans score for block boundaries for screen scrolling
        Dim n As Integer
        x1 = 0 : x2 = 0 : y1 = 0 : y2 = 0
        n = 4
        Do Until n >= ebptr
            ' x1 freezes at the width before sbptr, so x1..x2 spans the slots from sbptr to ebptr.
            If n < sbptr Then x1 = x2 'boundaries between starting bar and end bar
            n = NextSlot(n)
            x2 = x2 + Slotwidth(n) 'increment the x-width
        Loop
        SetStaveHeights()
        For n = 1 To SCD(7)
            ' y1 is the height of the staves above sbst; y2 sums through ebst.
            If n = sbst Then y1 = y2 ' boundaries between starting stave and end stave
            If n <= ebst Then
                y2 = y2 + (stavetop(n) + stavebot(n))
            End If
        Next
    End Sub

    Public Function RemoveFormat(ByVal fnum, ByVal slptr, ByVal flag, ByVal progbar) 'delete a given format block and store the bulk data
        Dim bptr, bulkdata, n As Integer
        bulkdata = 0
        If fnum = 0 Then Return 0
        If slptr = 0 Then slptr = 4  'start of score
        If progbar Then
            MDIWindow.ProgressBar1.Show()
            MDIWindow.ProgressBar1.Value = 0
            MDIWindow.Cursor = Cursors.WaitCursor
        End If
        Do Until SSSS(slptr) = "****"
            ' fnum -1 removes every format, but format 0 (linear) is never removed.
            If SSSS(slptr) = "**SY" And (GetByte(slptr + 1, 2) = fnum Or fnum = -1) And GetByte(slptr + 1, 2) <> 0 Then
                MDIWindow.ProgressBar1.Value = (100 * slptr) / (SCD.Length)
                bptr = slptr + 3
                Do Until SS(bptr) = "**"
                    If SS(bptr) = "FD" And flag Then
                        bulkdata = GetByte(bptr, 3) 'length of bulk data
                        ' Copies bulkdata+1 words, the FD word included. If several systems match,
                        ' only the last FD found is kept.
                        For n = 0 To bulkdata
                            Bk(n) = SCD(bptr + n) 'save the bulk data
                        Next n
                    End If
                    bptr = NextCode(bptr)
                Loop
                ' DeleteBlock shifts the next block down to slptr, so slptr is deliberately not
                ' advanced after a deletion.
                DeleteBlock(slptr) 'delete the format block
            Else : slptr = NextBlock(slptr)
            End If
        Loop
        If progbar Then
            MDIWindow.Cursor = Cursors.Default
            MDIWindow.ProgressBar1.Hide()
        End If
        Return bulkdata
    End Function
    Public Function RemoveSystem(ByVal sysptr, ByVal flag) 'remove a system, store the bulk data, and return the format number
        Dim bptr, bulkdata, n As Integer
        bulkdata = 0
        bptr = sysptr + 3
        Do Until SS(bptr) = "**"
            If SS(bptr) = "FD" And flag Then
                bulkdata = GetByte(bptr, 3) 'length of bulk data
                For n = 0 To bulkdata
                    Bk(n) = SCD(bptr + n) 'save the bulk data
                Next n
            End If
            bptr = NextCode(bptr)
        Loop
        DeleteBlock(sysptr) 'delete the format block
        Return bulkdata
    End Function
    Public Function CreateFormat(ByVal fn, ByVal f_opt, ByVal f_para, ByVal f_sel, ByVal pw, ByVal ph, ByVal lm, ByVal rm, ByVal tm, ByVal bm, ByVal formatname)
        FormatWarning = 0
        Dim wds As Integer 'number of words in format block
        Dim psize As Object 'paper size code

        'get bits for paper size
        psize = f_para And 255
        ' Scaled by 12 over the paper size code in the low byte of f_para, truncating. For
        ' example, 2100 with code 10 gives 2520.
        pw = pw * 12 \ psize
        ph = ph * 12 \ psize
        lm = lm * 12 \ psize
        rm = rm * 12 \ psize
        tm = tm * 12 \ psize
        bm = bm * 12 \ psize

        ' For example, a 10-character name gives (10+8)\4 = 4 words, so fsize = 15.
        wds = (Len(formatname) + 8) \ 4

        Dim fsize As Integer
        fsize = wds + 11
        ' The block length in words sits in the top byte.
        Bk(0) = 17478 + (fsize << 24)
        ' Bk is filled before f_sel is checked, so a rejected call still overwrites Bk.
        Bk(1) = f_opt
        Bk(2) = f_para
        Bk(3) = f_sel << 32 >> 32
        Bk(4) = f_sel >> 32
        Bk(5) = pw
        Bk(6) = ph
        Bk(7) = tm
        Bk(8) = bm
        Bk(9) = lm
        Bk(10) = rm
        Bk(11) = wds
        PutBkString(12, formatname)

        If f_sel = 0 Then
            MsgBox("No staves selected")
            Return -1
        End If

        SetMinlhindent(f_para) ' the minimum space for clefs keysigs and timeigs
        SetStaveHeights()
        vtindent = 0

        MDIWindow.ProgressBar1.Show()
        MDIWindow.ProgressBar1.Value = 0
        MDIWindow.Cursor = Cursors.WaitCursor
        Application.DoEvents()
        If fn < 0 Then 'create a new format
            SetNextFormatParameters() 'get the next format
            If nextformat > Maxformats Then MsgBox("Too many formats") : MDIWindow.Cursor = Cursors.Default : MDIWindow.ProgressBar1.Hide() : Return -1
            fn = nextformat
        Else 'if changing an existing format delete the current format first
            ' The old FD data is not saved here, so Bk keeps the header just built above and
            ' InsertSystemBlock gets the new format data.
            RemoveFormat(fn, 0, False, False) 'don't save bulk data
        End If
        Dim n1, st, bptr, n As Integer
        n1 = 4
        st = SCD(n1 + 3)
        Do Until SSSS(n1) = "**HD"
            n1 = NextBlock(n1)
        Loop
        bar_type = 0 : obar_type = 0
        For n = 1 To st
            ' Every format starts from the default clef and key on each stave.
            clef(n) = &HFF01 : key(0, n) = &HFF08
        Next
        oldsysptr = 0
        ' With this bit set the first system uses a fixed 256 indent instead of minlhindent.
        If f_para And &H2000000 Then
            ' Only the first system gets fsize, so the new format data is stored once. Later
            ' systems pass 0.
            n1 = InsertSystemBlock(n1, fn, f_para, f_sel, 256, pw - lm - rm - 256, fsize, 1)
        Else
            n1 = InsertSystemBlock(n1, fn, f_para, f_sel, minlhindent, pw - lm - rm - minlhindent, fsize, 1)
        End If
        Do Until SSSS(n1) = "****"
            MDIWindow.ProgressBar1.Value = (100 * n1) / (SCD.Length)
            Application.DoEvents()
            bptr = InsertSystemBlock(n1, fn, f_para, f_sel, minlhindent, pw - lm - rm - minlhindent, 0, 1)
            n1 = bptr
        Loop
        ' Pages are laid out only after every system exists.
        RepaginateScore(0, fn, ph, tm, bm)

        MDIWindow.Cursor = Cursors.Default
        MDIWindow.ProgressBar1.Hide()
        ExtendAndUpdate() 'extend slurs, ties and hairpins and update spaces
        FormatWarningMsg()

        Return fn
    End Function
    Private Sub FormatWarningMsg()
        ' 1 and 2 combine to 3 as bit flags; anything higher gets the general warning.
        Select Case FormatWarning
            Case 0
            Case 1
                MsgBox("Warning: Some systems were too short to fill this page size.")
            Case 2
                MsgBox("Warning: Some systems were too long to fit on this page size.")
            Case 3
                MsgBox("Warning: Some systems were too long and others were too short to fit comfortably on this page size.")
            Case Else
                MsgBox("Warning: Some systems were not formatted correctly.")
        End Select
    End Sub
    Public Sub ReformatSystem(ByVal sysptr, ByVal lhindent, ByVal syslen, ByVal sel, ByVal pf, ByVal f)
        ' pf : paragraph bits for the new system
        ' syslen : system length : lhindent : left hand indent
        ' sel : stave selection
        ' F= 0 replace thise system only
        'f = 1 (2,3) : replace this and all subsequent systems with the same format,  return bulk data and draw pitches and figures
        ' f = 4: repaginate only
        Dim st, fnum, fdptr, sdptr, nsel, n, nptr As Integer
        Dim bulkdata As Integer
        Dim pw, ph, tm, bm, lm, rm As Integer

        FormatWarning = 0

        If sysptr = 0 Then MsgBox("Place the sursor in the system you want to change") : Exit Sub
        st = SCD(7) ' number of staves
        fnum = GetByte(sysptr + 1, 2) 'number of the current format
        If fnum = 0 Then MsgBox("Linear format cannot be changed") : Exit Sub
        'set the initial values of the clefs and key signatures
        For n = 1 To st
            clef(n) = &HFF01 : key(0, n) = &HFF08
        Next n
        SetClefKeyParameters(4, sysptr)
        SetStaveHeights()
        fdptr = GetFormatDataPtr(fnum) 'pointer to the start of the system format
        sdptr = ScanSlotForCode(sysptr, -1, "SD") 'pointer to start of system data
        nsel = SCD(fdptr + 2) 'the current selection and paragraph bits
        ' Replaces only bits 16-23. For example, nsel &H12345678 with pf &H9A gives &H129A5678.
        If pf > 0 Then nsel = nsel And &HFF00FFFF Or pf << 16 'new paragraph bits
        pw = SCD(fdptr + 5) 'page width
        ph = SCD(fdptr + 6) 'page height
        tm = SCD(fdptr + 7) 'top margin
        bm = SCD(fdptr + 8) 'bottom margin
        lm = SCD(fdptr + 9) 'left margin
        rm = SCD(fdptr + 10) 'right margin
        vtindent = SCD(sdptr + 4) 'vertical text indent
        If sel = 0 Then sel = GetLong(sdptr + 5) ' no *HS modifier
        ' Only lengths 1 to 599 are rejected; 0 or less passes through.
        If syslen > 0 And syslen < 600 Then MsgBox("Left and right indents are too large.") : Exit Sub
        oldsysptr = NextSystemPtr(sysptr, fnum) 'establish whether this is the top system
        MDIWindow.ProgressBar1.Show()
        MDIWindow.ProgressBar1.Value = 50
        MDIWindow.Cursor = Cursors.WaitCursor
        Application.DoEvents()
        Select Case f
            Case 0 'remove current system and replace it with a new one
                bulkdata = RemoveSystem(sysptr, True)
                nptr = InsertSystemBlock(sysptr, fnum, nsel, sel, lhindent, syslen, bulkdata, 0) 'Add stored bulk data, no redraw
            Case 1, 2, 3 'insert the current and all subsequent systems with the same format number (except when blank to hide the edit fields)
                bulkdata = RemoveFormat(fnum, sysptr, True, False) 'change format block - don't remove the fields
                nptr = InsertSystemBlock(sysptr, fnum, nsel, sel, lhindent, syslen, bulkdata, f) 'Add stored bulk data;  redraw
                Do Until SSSS(nptr) = "****"
                    MDIWindow.ProgressBar1.Value = (100 * nptr) / (SCD.Length)
                    ' Each later system is treated as not the top system.
                    oldsysptr = 0
                    nptr = InsertSystemBlock(nptr, fnum, nsel, sel, lhindent, syslen, 0, 1)
                Loop
                RepaginateScore(sysptr, fnum, ph, tm, bm) ' change the systems spacing
            Case 4
                RepaginateScore(sysptr, fnum, ph, tm, bm)
        End Select
        MDIWindow.Cursor = Cursors.Default
        MDIWindow.ProgressBar1.Hide()
        FormatWarningMsg()
    End Sub

End Class
