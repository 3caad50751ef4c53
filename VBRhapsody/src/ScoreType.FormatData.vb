Imports System.DateTime
Imports System.math
Imports System.Runtime.Serialization.Formatters.Binary


Partial Public Class ScoreType

    '------------------------------------------------------------------

    Private Function ScanSlotForClefKeyTimesig(ByVal slptr) As String

        Dim p As Integer, code As String

        If slptr = 0 Then Return ""

        If Not IsSlotBlock(slptr) Then Return ""

        ' The slot header is three ints, so codes start at slptr + 3.
        p = slptr + 3
        While Not EndOfCodes(p)
            code = SS(p)
            ' Returns whichever of CL, KS or TS comes first in the slot.
            If code = "CL" Or code = "KS" Or code = "TS" Then Return code
            p = NextCode(p)
        End While

        Return ""
    End Function
    '------------------------------------------------------------------

    Private Function ScanSlotForNoteRestClefKey(ByVal slptr, ByVal sst, ByVal est)
        'scan slot for a NC, RS, CL or KS code in requested stave range
        'returns the first code found

        Dim p, st As Integer, code As String

        p = slptr + 3
        While Not EndOfCodes(p)
            st = GetByte(p, 2)
            code = SS(p)

            ' The stave range is inclusive at both ends. Codes are checked in slot order and the
            ' first match wins.
            If st >= sst And st <= est Then
                If code = "NC" Or code = "RS" Or code = "CL" Or code = "KS" Then
                    Return code
                End If
            End If

            p = NextCode(p)
        End While

        'no code found
        Return ""
    End Function
    '------------------------------------------------------------------

    Private Function ScanSlotForSpaceToAddTimesig(ByVal slptr)
        'determine whether there's space in slot to add code

        Dim code As String, p As Integer

        ' A barline slot never takes a time signature.
        If IsBarline(slptr) Then
            Return False
        End If

        'scan slot for note, rest, clef or key
        p = slptr + 3
        While Not EndOfCodes(p)
            code = SS(p)
            ' Any note, rest, clef or key on any stave blocks a time signature.
            If code = "NC" Or code = "RS" Or code = "CL" Or code = "KS" Then
                Return False
            End If
            p = NextCode(p)
        End While

        Return True
    End Function
    '------------------------------------------------------------------

    Private Function ScanSlotForSpaceToAddKeysig(ByVal slptr, ByVal st)
        'determine whether there's space in slot to place a key signature at given stave
        'inserts zero code in slot if a space is found

        Dim p, stave As Integer, code As String

        If IsBarline(slptr) Then
            InsertSlot(slptr, 0, 0)
            Return True 'space exists
        End If

        p = slptr + 3
        While Not EndOfCodes(p)
            stave = GetByte(p, 2)
            code = SS(p)
            ' Only a note, rest or clef on the same stave blocks the key signature.
            If (code = "NC" Or code = "RS" Or code = "CL") And stave = st Then
                Return False 'no space
            End If

            p = NextCode(p)
        End While
        Return True 'space exists
    End Function 'ScanSlotForSpaceToAddKeysig()
    '------------------------------------------------------------------

    Private Function ScanSlotForSpaceToAddClef(ByVal slptr, ByVal st)
        'determine whether there's space in slot to place a clef at given stave
        'inserts zero code in slot if a space is found

        Dim p, stave As Integer, code As String

        If IsBarline(slptr) Then
            InsertSlot(slptr, 0, 0)
            Return True
        Else
            p = slptr + 3
            While Not EndOfCodes(p)
                stave = GetByte(p, 2)
                code = SS(p)
                ' Only a note, rest or key signature on the same stave blocks the clef.
                If (code = "NC" Or code = "RS" Or code = "KS") And stave = st Then
                    Return False 'no space
                End If

                p = NextCode(p)
            End While
            Return True 'space exists
        End If
    End Function
    '------------------------------------------------------------------

    Private Function ScanSlotForSpaceToAddNote(ByVal slptr, ByVal st, ByVal downstalk, ByVal alt) As Boolean
        'scan for an NC note at staff st with given stalk side and accidental
        'or the absence of at least one character

        Dim p As Integer, code As String

        'if stave is unknown, assume space is available
        If st = -1 Then Return True

        'if this is the end of the score return false - need to create a new slot
        If EndOfScore(slptr) Or IsBarline(slptr) Then Return False
        'if this is a "Time Signature" return false -- cannot add a note here!

        p = slptr + 3
        While Not EndOfCodes(p)
            code = SS(p)
            If Stave(p) = st Then
                If code = "CL" Or code = "KS" Then
                    Return False
                End If
                ' A downstalk of 2 skips the duplicate check, so existing notes on the stave never
                ' block. Otherwise bit 16 of the second word must match downstalk, and bit 19 of the
                ' third word must match alt.
                If code = "NC" And downstalk <> 2 Then
                    If ((GetInt(p + 2) >> 16) And 1) = downstalk And ((GetInt(p + 3) >> 19) And 1) = alt Then
                        Return False 'note exists already
                    End If
                End If
            End If
            ' OB and TS codes block the slot whatever stave they are on.
            If code = "OB" Or code = "TS" Then Return False
            p = NextCode(p)
        End While
        Return True 'no note exists, space available

    End Function
    '------------------------------------------------------------------

    Function ScanSlotForOtherNote(ByVal slptr, ByVal st, ByVal downstalk)
        'scan slot for an NC or RS code at staff st that is not on stalk side downstalk
        'returns pointer to found note (or zero if not found)

        Dim p As Integer, code As String

        p = slptr + 3
        ' The first code is read before EndOfCodes is tested, so the slot must hold at least one
        ' code.
        Do
            code = SS(p)
            If code = "NC" Then
                If GetByte(p, 2) = st And ((GetInt(p + 2) And &H10000) <> 0) <> downstalk Then
                    Return p
                End If
            ElseIf code = "RS" Then
                ' A rest on the stave is returned whatever its duration.
                If GetByte(p, 2) = st Then
                    Return p
                End If
            End If
            p = NextCode(p)
        Loop Until EndOfCodes(p)

        Return 0
    End Function
    '------------------------------------------------------------------

    Function GetStalklength(ByVal cdptr)
        'get length of stalk in units of 3/96th of an inch

        If GetInt(cdptr + 2) And 1 << 15 Then
            Return GetByte(cdptr + 2, 3) * 3
        Else
            Return GetByte(cdptr + 2, 3) * 4
        End If
    End Function
    '-------------------------------------------------------------------

    Function GetStaveList() As ArrayList
        'returns array containing instrument name for each stave

        Dim namelist As ArrayList, namelabel As String, p, slptr As Integer

        namelist = New ArrayList

        p = 4
        ' The first block is examined before the **HD test, so at least one block must come before
        ' **HD.
        Do
            namelabel = SSSS(p)
            If namelabel = "**ST" Then
                slptr = p + 2
                ' The first int of each field holds the field's length, so adding it skips to the
                ' next field. The name string starts one int after that.
                slptr += SCD(slptr)
                namelist.Add(GetString(slptr + 1))
            End If
            p = NextBlock(p)
        Loop Until SSSS(p) = "**HD"

        Return namelist

    End Function
    '--------------------------------------------------------------

    Function GetFormats() As ArrayList
        'returns array list of all format numbers and names

        Dim formatList As ArrayList, label As String, p, slptr As Integer

        formatList = New ArrayList

        p = 4
        Do
            label = SSSS(p)
            If label = "**SY" Then
                slptr = p + 3
                Do
                    If SS(slptr) = "FD" Then
                        ' Each entry is the format number, a space and the name, for example "2 "
                        ' followed by the name stored at FD+12.
                        formatList.Add(GetByte(p + 1, 2).ToString & " " & GetString(slptr + 12))
                    End If
                    slptr = NextCode(slptr)
                Loop While SS(slptr) <> "**"
            End If
            p = NextBlock(p)
        Loop Until SSSS(p) = "**HD"

        Return formatList

    End Function
    '-------------------------------------------------------------------

    Function GetFormatDataPtr(ByVal fnum)
        'get pointer to start of FD slot for given format

        Dim slptr As Integer, blockname As String, p As Integer

        'look for format block
        p = 4
        Do Until SSSS(p) = "**HD"
            blockname = SSSS(p)
            If blockname = "**SY" And GetByte(p + 1, 2) = fnum Then
                slptr = p + 3 'ptr to start of first code
                Do Until SS(slptr) = "**"
                    If SS(slptr) = "FD" Then
                        Return slptr
                    End If
                    slptr = NextCode(slptr)
                Loop
            End If
            p = NextBlock(p)
        Loop

        'the given format data could not be found
        Return 0

    End Function
    '-------------------------------------------------------------------

    Sub GetHorizontalMargins(ByVal fnum, ByRef pw, ByRef lm, ByRef rm)
        'get page width and margins for given format

        Dim p As Integer

        p = GetFormatDataPtr(fnum)
        ' FD layout: +5 page width, +6 page length, +7 top, +8 bottom, +9 left and +10 right
        ' margin.
        pw = SCD(p + 5)
        lm = SCD(p + 9)
        rm = SCD(p + 10)

    End Sub
    '-------------------------------------------------------------------

    Sub GetAllMargins(ByVal fnum, ByRef pw, ByRef pl, ByRef tm, ByRef bm, ByRef lm, ByRef rm)
        'get page width, margins and page length for given format

        Dim p As Integer

        p = GetFormatDataPtr(fnum)
        pw = SCD(p + 5)
        pl = SCD(p + 6)
        tm = SCD(p + 7)
        bm = SCD(p + 8)
        lm = SCD(p + 9)
        rm = SCD(p + 10)

    End Sub
    '-------------------------------------------------------------------

    Function IsMarginSwap(ByVal fnum, ByVal page) As Boolean
        'returns true if the left and right margins are swapped on page
        Dim p As Integer

        p = GetFormatDataPtr(fnum)
        ' Bit 0 of the options word turns swapping on. When it is set, only even pages swap, so
        ' page 2 swaps and page 3 does not.
        If (GetInt(p + 1) And 1) = 0 Then Return False

        If (page And 1) = 0 Then
            Return True
        Else
            Return False
        End If


    End Function
    '-------------------------------------------------------------------

    Function GetFormatOpt(ByVal fnum)
        'get format options
        Dim p

        p = GetFormatDataPtr(fnum)
        ' A missing format reads as options 0.
        If p = 0 Then Return 0

        Return SCD(p + 1)

    End Function
    '--------------------------------------------------------------

    Sub PutFormatOpt(ByVal fnum, ByVal opt)
        'put format options
        Dim p

        p = GetFormatDataPtr(fnum)
        ' A missing format is left unchanged without any error.
        If p > 0 Then
            PutInteger(p + 1, opt)
        End If

    End Sub
    '--------------------------------------------------------------------

    Function GetFormatParas(ByVal fnum)
        'get interface options from score data for given format number


        Dim p

        p = GetFormatDataPtr(fnum)
        ' Callers get these default parameters when the format has no FD slot.
        If p = 0 Then
            'use default paras
            Return &H6640000C
        Else
            Return SCD(p + 2)
        End If
    End Function
    '--------------------------------------------------------------------

    Sub PutFormatNpages(ByVal fnum, ByVal npages)
        'put specified npages into give format data

        Dim p

        p = GetFormatDataPtr(fnum)
        If p = 0 Then 'nothing to do
            Exit Sub
        End If

        ' The page count is written into byte 1 of the same word that GetFormatParas returns, so
        ' changing npages also changes the value read back as the parameters.
        PutByte(p + 2, 1, npages)

    End Sub
    '--------------------------------------------------------------------

    Function FormatExists(ByVal fnum)
        'return true if format with given number is define

        Dim p As Integer

        p = 4
        Do
            If SSSS(p) = "**SY" Then
                If GetByte(p + 1, 2) = fnum Then
                    Return True
                End If
            End If
            p = NextBlock(p)
        Loop Until SSSS(p) = "**HD"

        Return False
    End Function
    '------------------------------------------------------------------------

    Function GetFormatSelection(ByVal fnum) As Long
        'goes through a format to see if any staves are turned off
        'return bitwise long of selected staves, returns -1 if none found

        Dim p, slptr As Integer

        p = 4
        Do
            If SSSS(p) = "**SY" Then
                If GetByte(p + 1, 2) = fnum Then
                    slptr = p + 3
                    Do
                        If SS(slptr) = "FD" Then
                            Return GetLong(slptr + 3)
                        End If
                        slptr = NextCode(slptr)
                    Loop Until SS(slptr) = "**"
                End If
            End If
            p = NextBlock(p)
        Loop Until SSSS(p) = "**HD"

        ' -1 is returned when the format has no **SY block or its block has no FD slot.
        Return -1 'none found

    End Function
    '--------------------------------------------------------------------

    Sub SetMinlhindent(ByVal f_para)
        'scans all staves, finds the widest instrument name
        'returns relative to left barline

        Dim p, slptr, lhflags As Integer, namelabel As String
        Dim namelength As Integer
        Dim stavename As String

        minlhindent = 0
        lhflags = 0
        p = 4
        ' Only blocks before the first **SY block are scanned, so stave blocks must come before
        ' system blocks.
        Do Until SSSS(p) = "**SY"
            namelabel = SSSS(p)
            If namelabel = "**ST" Then
                slptr = p + 2
                ' The 3-bit field at bits 22-24 is ORed across all staves, so any stave can set a
                ' bit for the whole score.
                lhflags = lhflags Or ((GetInt(slptr + 1) >> 22) And 7)
                'stave length displacement
                slptr += SCD(slptr)
                'font
                slptr += SCD(slptr)
                'instrument name
                stavename = GetString(slptr + 1)
                slptr += SCD(slptr)
                namelength = Len(stavename)
                'find widest name, use to display menu int he correct place
                If minlhindent < namelength And (f_para And &H4000000) <> 0 Then
                    minlhindent = namelength
                End If
            End If
            p = NextBlock(p)
        Loop


        'next account for OT/-T on first stave (if negative, assume -T is used)
        If lhflags And 1 Then
            lhflags = lhflags Or 2
        End If
        lhflags >>= 1
        'account for left barline at BL + 16
        minlhindent = (minlhindent << 4) + 16 * lhflags

    End Sub
    '---------------------------------------------------------------------------

    Function ScanScoreForSystemHandle(ByVal fnum, ByRef x, ByRef y, ByRef width, ByRef height, ByRef stave)
        'scan score for first available system handle in given format 
        'returns pointer to system block and sets width and height (returns 0 if none found)
        'sets x, y parameters to be ofset at handle being selected

        Dim p, sdp, slength, v, sbp, np As Integer
        Dim mask As Long

        'scan SD slots
        p = 4
        ' Unlike the other scans, this one runs to the "****" end marker rather than stopping at
        ' **HD.
        Do Until SSSS(p) = "****"
            If SSSS(p) = "**SY" And GetByte(p + 1, 2) = fnum Then
                sdp = ScanSlotForCode(p, -1, "SD")
                slength = SCD(sdp + 4)

                ' The system handle is hit only when x is strictly between 0 and 16 and y is
                ' strictly within 16 units below the top offset. On a hit, stave becomes -1 and x
                ' and y are moved onto the handle.
                If x > 0 And x < 16 And (y > slength) And y < slength + 16 Then
                    height = GetSysHeight(p, 0)
                    GetHorizontalMargins(fnum, np, sbp, v)
                    ' np, sbp and v hold page width, left and right margin, so width is the
                    ' printable width between the margins.
                    width = np - sbp - v

                    'set up for selecting staff 0
                    stave = -1
                    x = 0
                    y = slength
                    'success 
                    Return p
                End If

                'determine stave that was selected
                mask = GetLong(sdp + 5)
                ' Only staves enabled in the mask are hit-tested and advance slength. A stave hit
                ' needs y within 8 units either side of its position, and stave is left holding
                ' the matched number.
                For stave = 1 To SCD(7)
                    If (mask And 1 << stave) Then
                        slength += GetNibble(sdp + 6 + stave, 0)
                        If x > 0 And x < 16 And (y > slength - 8) And y < slength + 8 Then

                            'set up for selecting the staff
                            x = 0
                            y = slength
                            'success
                            Return p

                        End If
                        slength += GetNibble(sdp + 6 + stave, 1)
                    End If

                Next

            End If
            p = NextBlock(p)
        Loop

        'failure (stave not selected)
        Return 0
    End Function
    ''--------------------------------------------------------------------
    Sub SetVtindent(ByVal sysptr, ByVal y)

        Dim sdp As Integer

        sdp = ScanSlotForCode(sysptr, -1, "SD")

        ' SD+4 is the top offset that ScanScoreForSystemHandle and SetStaveBase start from.
        PutInteger(sdp + 4, y)

    End Sub
    '---------------------------------------------------------------------
    Sub SetStaveBase(ByVal sysptr, ByVal stave, ByVal y)
        'set the length between "y" and staff 0 to 

        Dim slengthold, i, sdp As Integer
        Dim v As Long

        sdp = ScanSlotForCode(sysptr, -1, "SD")

        slengthold = GetInt(sdp + 4)
        v = GetLong(sdp + 5)

        i = 1
        ' Only staves whose bit is set in the mask add their two nibbles. Disabled staves take up
        ' no vertical space.
        While i < stave
            If (v And (1 << i)) Then
                slengthold += GetNibble(sdp + 6 + i, 0)
                slengthold += GetNibble(sdp + 6 + i, 1)
            End If
            i += 1
        End While

        'The following code stuffs the position in a way that "first system of this format
        'in this score is now in the correct position (new staff0 pos-slength from CL, not just dist)
        PutNibble(sdp + 6 + i, 0, y - slengthold)


    End Sub

End Class
