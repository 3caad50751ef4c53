Option Strict Off
Option Explicit On
Partial Public Class ScoreType

    ''' <summary>
    ''' k packs the previous key in bits 8-15 and the current key in bits 0-7, as written by
    ''' ResetClefkeys. 8 counts as zero symbols, and the width is 16 per symbol plus 16, e.g. key 11
    ''' with no previous key gives 16 * (1 + 3) = 64.
    ''' </summary>
    Private Function KeySigWidth(ByVal k)
        Dim prevkey As Integer
        Dim n As Integer
        prevkey = (k >> 8 And 255)
        k = k And 255
        n = 1
        ' A previous byte of 0 or 255 means there is no earlier key, so it is treated as the same
        ' key.
        If prevkey = 0 Or prevkey = 255 Then prevkey = k
        ' A change that crosses 8 (e.g. previous 10, new 6) counts the old symbols being
        ' cancelled: n = 1 + 2 + 2 = 5, width 80.
        If prevkey > 8 And k < 8 Or k > 8 And prevkey < 8 Then
            n = n + System.Math.Abs(prevkey - 8)
        ElseIf prevkey > k And k >= 8 Then
            k = prevkey
        ElseIf prevkey < k And k <= 8 Then
            k = prevkey
        End If
        n = n + System.Math.Abs(k - 8)
        KeySigWidth = 16 * n

    End Function

    Private Function StringWidth(ByVal text)
        Dim font As String = ""
        Dim fontno As Integer
        Dim width As Integer

        ' A leading backslash and one letter choose the font and are not measured. An unlisted
        ' letter still strips two characters and falls back to font 6.
        If Left(text, 1) = "\" Then
            font = text.substring(1, 1)
            text = text.substring(2)
        End If

        Select Case font
            Case "N" : fontno = 6
            Case "n" : fontno = 7
            Case "I" : fontno = 8
            Case "i" : fontno = 9
            Case "B" : fontno = 10
            Case "b" : fontno = 11
            Case "D" : fontno = 12
            Case "d" : fontno = 13
            Case Else : fontno = 6
        End Select

        width = TextRenderer.MeasureText(text, pfont(fontno)).Width
        StringWidth = width

    End Function

    ''' <summary>
    ''' Parameters are untyped, so comparison is late-bound on whatever values the caller passes.
    ''' </summary>
    Private Function Least(ByVal a, ByVal b)

        If a > b Then Least = b Else Least = a

    End Function

    Private Function Most(ByVal a, ByVal b)

        If a < b Then Most = b Else Most = a

    End Function

    ''' <summary>
    ''' f and g can only grow and h can only shrink, so callers must seed them with starting values.
    ''' The number of heads is at most 15, and heads are read from SCD(ptr + 4) onward.
    ''' </summary>
    Private Sub CalculateFrontBackWidths(ByVal ptr, ByRef f, ByRef g, ByRef h)
        Dim noteValue As Integer            ' note value: type and dots
        Dim codeWord2 As Integer            ' head code, stem flag, highset
        Dim codeWord3 As Integer            ' first note code
        Dim rs As Integer                   ' shift of rightmost head
        Dim headCode As Integer                    ' head code
        Dim nOfHeads As Integer             ' number of noteheads
        Dim headShift As Integer            ' head shift
        Dim headNo As Integer
        Dim stemFlag As Integer
        Dim backWidth As Integer

        'This subroutine returns the width to beform notehead or after the notehead before the accidental of a notehead as a width larger than or equal to any potentially colliding barline, accidental, or head shift.

        noteValue = SCD(ptr + 1)
        codeWord2 = SCD(ptr + 2)
        codeWord3 = SCD(ptr + 3)
        ' The 4-bit field at bit 22 is scaled by 4, e.g. a field value of 3 gives a shift of 12.
        headShift = (codeWord3 >> 22 And 15) << 2
        nOfHeads = codeWord3 And 15
        headCode = (codeWord3 >> 4) And 15
        stemFlag = codeWord3 And 512 'stem flag true if stem on right
        backWidth = 0
        For headNo = 1 To nOfHeads
            rs = (SCD(ptr + 3 + headNo) >> 12) And 15       'the head shift of each note in sequence
            ' backWidth starts at 0, so a head to the left of the shift never makes it negative.
            backWidth = Most(backWidth, 4 * rs - headShift - 8)
        Next headNo
        If stemFlag <> 0 Then
            backWidth = backWidth + 16 * headCode
        Else
            backWidth = backWidth + 16 * System.Math.Sign(headCode)
        End If
        If (codeWord2 And &HF00) <> 0 Then backWidth = backWidth + 16
        Select Case noteValue And 7
            Case 3
                h = Least(h, 40 + headShift)
            Case 4
                h = Least(h, 48 + headShift)
            Case 5
                h = Least(h, 64 + headShift)
            Case 6
                h = Least(h, 80 + headShift)
            Case 7
                h = Least(h, 96 + headShift)
            Case Else
                h = Least(h, 32 + headShift)
        End Select
        If ((codeWord2 And &H10000) = 0) And ((codeWord3 And &H200000) <> 0) Then
            Select Case (noteValue >> 3) And 3
                Case 0
                    g = Most(g, 56 + headShift)
                Case 1
                    g = Most(g, 64 + headShift)
                Case 2
                    g = Most(g, 72 + headShift)
                Case 3
                    g = Most(g, 80 + headShift)
            End Select
        Else
            Select Case (noteValue >> 3) And 3
                Case 0
                    g = Most(g, 32 + headShift)
                Case 1
                    g = Most(g, 56 + headShift)
                Case 2
                    g = Most(g, 64 + headShift)
                Case 3
                    g = Most(g, 72 + headShift)
            End Select
        End If
        f = Most(f, backWidth)

    End Sub

    Private Sub ResetClefkeys()
        'This procedure resets information about clefs and keys at the beginning of each system
        Dim ptr As Integer
        Dim staveNo As Integer
        Dim codeptr As Integer

        ptr = 4
        For staveNo = 1 To SCD(7)
            ' 257 is &H0101 and 2056 is &H0808, the same byte in both halves, so the first change
            ' has a defined previous value. With no change, KeySigWidth gives 16.
            clef(staveNo) = 257
            key(0, staveNo) = 2056
        Next staveNo

        While SSSS(ptr) <> "****"
            If SSSS(ptr) = "**SL" Then ' find start of next system
                codeptr = ptr + 3       'step to first code of the slot
                While SS(codeptr) <> "**"      'look at all the slot's codes
                    staveNo = Stave(codeptr)
                    Select Case SS(codeptr)
                        ' The previous low byte moves up and the new byte goes low, so each stored
                        ' code carries the (previous, current) pair, e.g. 257 followed by clef 3
                        ' becomes &H0103.
                        Case "CL" : clef(staveNo) = ((clef(staveNo) And &HFF) << 8) Or GetByte(codeptr + 1, 0)
                            PutInteger(codeptr + 1, clef(staveNo))
                        Case "KS" : key(0, staveNo) = ((key(0, staveNo) And &HFF) << 8) Or GetByte(codeptr + 1, 0)
                            PutInteger(codeptr + 1, key(0, staveNo))
                    End Select
                    codeptr = NextCode(codeptr)
                End While
            End If
            ptr = NextBlock(ptr)
        End While

    End Sub

    Public Sub ResetScore()
        'This procedure resets information fields at the starts of systems, left and right marginal strings, stave names and abbreviations and delta time fields, resolving ties. 
        Dim ptr As Integer
        Dim staveNo As Integer
        Dim numberStaves As Integer
        Dim stBlockNo As Integer
        Dim sdptr As Integer
        Dim deltaTimes(64) As Integer

        ptr = 4                                         'Initial ptr to score type slot
        numberStaves = SCD(7)                           'get number of staves from score type slot
        stBlockNo = 0
        ReportText = ""

        Do ' store off initial values of delta times in system
            ptr = NextBlock(ptr)
            If SSSS(ptr) = "**ST" Then
                stBlockNo = stBlockNo + 1 'increase stave block count
                deltaTimes(stBlockNo) = SCD(ptr + 5)
            End If
            'Exit loop when reach first score block at top of score
        Loop While Not (IsSystemBlock(ptr) And (GetByte(ptr + 1, 2) = 0))

        sdptr = ScanSlotForCode(ptr, -1, "SD")

        For staveNo = 1 To numberStaves
            PutInteger(sdptr + 6 + staveNo, deltaTimes(staveNo))
        Next

        ptr = 4
        'initial value of time in score is unknown. It will be calculated by increasing delta time by score type value
        microbeats = 384
        Do
            ' The bar value must stay between 0 and 100, so ptr must not pass SCD(12).
            MDIWindow.ProgressBar1.Value = CInt(100 * ptr / SCD(12))
            ' ptr changes only through this call, so the loop ends only if ResetBar2 advances it.
            ResetBar2(ptr, False)
        Loop Until EndOfScore(ptr)

    End Sub

    Public Sub ResetInfoCodeFlags()
        'This subroutine traces the interpretation of codes that influence following codes by altering interpretation. It sets the flag bit for any code whose interpretation depends upon the the existence of a preceeding code, and clears the flag bit for any code whose interpretation is independent of the existence of a preceding code. The codes are those of VO, TP, EM, OB, GD, KS, CL, TS, EX and TS. The flag ztbit1z is set when the existence of a preceeding code alters the interpretation. The flag bit is cleared when the interpretation is unaffected by a preceeding code.

        Dim ptr As Integer                  ' Block pointer
        Dim codeptr As Integer              ' Code pointer within a slot
        Dim sc As String

        ptr = NextSlot(4)
        While Not EndOfScore(ptr)
            codeptr = ptr + 3 ' step to first code of a  slot
            sc = SS(codeptr) ' read next code
            ' Both flag bits are cleared first, and only bit 29 is set again. Bit 30 always ends
            ' up clear after this pass.
            ClearBits(ptr + 1, &H60000000)
            While sc <> "**"
                Select Case sc
                    Case "TS", "CL", "KS", "GD", "OB", "TP", "VO", "EX", "EM"
                        SetBits(ptr + 1, &H20000000)
                End Select
                codeptr = NextCode(codeptr) ' step to next code of slot
                sc = SS(codeptr) ' read next code
            End While
            ptr = NextSlot(ptr)
        End While

    End Sub

    Private Sub ChangeDataSlotLengths()
        'This subroutine shortens the lengths of keysig and timesignature slots which now point to the data codes for information. The timesignature slot now contains one pointer to the timesignature code for the basic time, and a second pointer to a slot containing new meaasures. The keysig slot contains the key signature information in the first stave, followed by a series of delta-time, key signature pairs showing changes in key during the system. Both slots can be contain up to 12 changes. (In the original file each delta-time was followed by a four byte time signature code or a six byte keysig change code.)

        Dim ptr As Integer
        Dim length As Integer

        'shorten length of timesignature and keysigslots which now contain new measure pointers.
        ptr = 4
        While SSSS(ptr) <> "****"
            length = GetNibble(ptr + 1, 0)
            ' Divides by 4 with no check that this has already run. A second call would shrink
            ' every length again, so the bit set below must be tested before calling.
            PutNibble(ptr + 1, 0, length >> 2)
            ptr = NextBlock(ptr)
        End While
        SetBits(5, &H10000000)
    End Sub

    Private Sub ChangeDataCodeLengths()
        'This subroutine changes the lengths of all notes. Before conversion the length was expressed in units of microbeats. After conversion it is expressed in units of division. The division of a minim is quarter of its microbeat length, changing the note length codes by a shift of two to the right.

        Dim ptr As Integer
        Dim codeptr As Integer
        Dim staveNo As Integer
        Dim numberStaves As Integer

        ptr = 4
        numberStaves = SCD(7)

        ' This skips the score type block and the numberStaves + 1 blocks after it before
        ' converting note codes.
        For staveNo = 1 To numberStaves + 1
            ptr = NextBlock(ptr)
        Next staveNo

        While SSSS(ptr) <> "****"
            codeptr = ptr + 3
            While SS(codeptr) <> "**"
                ' The shift truncates: 96 becomes 24, but a length of 6 becomes 1 and the
                ' remainder is lost.
                PutByte(codeptr, 3, GetByte(codeptr, 3) >> 2)
                codeptr = NextCode(codeptr)
            End While
            ptr = NextBlock(ptr)
        End While
        SetBits(5, &H40000000)

    End Sub

    Private Sub ChangeFontNames()
        Dim ptr As Integer          ' pointer to block
        Dim cdptr As Integer        'pointer to the code that points to this block
        Dim slptr As Integer        'pointer to the block containing this code

        ptr = 4         'start at top of score
        While SSSS(ptr) <> "**SL"
            Select Case SSSS(ptr)
                Case "**SC"
                    cdptr = 0 'the cdptr is set to zero to show it is not used here.
                    slptr = ptr + 2 ' a clef slot is always second in the system
                    'delete bit which is now redundant
                    SCD(slptr) = (SCD(slptr) >> 2)
                    ' The length word must be shifted before it is added, so the step to the next
                    ' slot uses the converted length rather than the old doubled-up value.
                    slptr = slptr + SCD(slptr)
                    SCD(slptr) = (SCD(slptr) >> 2)
                    ' ChangeFontName reads SCD(slptr) as the old length, so the shift above must
                    ' come first. The arguments go in swapped: this block pointer lands in its
                    ' slptr parameter and the slot pointer in its ptr parameter. After the call
                    ' SCD(slptr) holds the resized length, so the following step skips the new
                    ' string.
                    ChangeFontName(ptr, cdptr, slptr)
                    slptr = slptr + SCD(slptr)
                    SCD(slptr) = (SCD(slptr) >> 2)
                    ChangeFontName(ptr, cdptr, slptr)
                    slptr = slptr + SCD(slptr)
                    SCD(slptr) = (SCD(slptr) >> 2)

                Case "**ST"
                    slptr = ptr + 2 'Time and key signature slots delete the very first bit
                    SCD(slptr) = (SCD(slptr) >> 2)
                    slptr = slptr + SCD(slptr)
                    SCD(slptr) = (SCD(slptr) >> 2)
                    slptr = slptr + SCD(slptr)
                    SCD(slptr) = (SCD(slptr) >> 2)
                    slptr = slptr + SCD(slptr)
                    SCD(slptr) = (SCD(slptr) >> 2)

                Case "**SY"
                    cdptr = ptr + 3 'step to first note code in the system
                    While SS(cdptr) <> "**"
                        Select Case SS(cdptr)
                            Case "FD"
                                slptr = cdptr + 11
                                SCD(slptr) = (SCD(slptr) >> 2)
                        End Select
                        cdptr = NextCode(cdptr)
                    End While

                Case "**HD" 'parse the front and last frame in the header slot
                    'This also adjusts second slot length mod 4
                    cdptr = ptr + 3 'step to first code of the header slot
                    While SS(cdptr) <> "**"
                        Select Case SS(cdptr)
                            Case "TL", "HD", "FT", "PN", "SG"
                                ' For these header codes the word at cdptr + 2 is doubled and the
                                ' next word is cleared before their two slot lengths are
                                ' converted.
                                SCD(cdptr + 2) = SCD(cdptr + 2) << 1
                                SCD(cdptr + 3) = 0
                                slptr = cdptr + 4
                                SCD(slptr) = (SCD(slptr) >> 2)
                                ChangeFontName(ptr, cdptr, slptr)
                                slptr = slptr + SCD(slptr)
                                SCD(slptr) = (SCD(slptr) >> 2)
                                'tbit1 indicates which slot pointer the font change tells. 0 indicates that it refers to code in slot
                        End Select
                        cdptr = NextCode(cdptr)
                    End While

            End Select
            ptr = NextBlock(ptr)
        End While
        SetBits(5, &H8000000)

    End Sub

    Private Sub ChangeFontName(ByVal slptr, ByVal cdptr, ByVal ptr)
        'This subroutine replaces a single font name at the indicated position
        'Font names are stored in a slot with a pointer from a code at the top of the score.
        'The code is labelled |slptr .   , . . cdptr  ,  . . ptr 
        'Font names are changed from the old names to new names Inf v6 Trinity is changed to Times New Roman; v6 Homerton is changed to Arial
        'Other font names are replaced by <Unknown>.

        Dim fontName As String
        Dim newFontName As String

        newFontName = "<Unknown>"
        fontName = GetString(ptr + 1)
        'new font name substituted
        Select Case fontName
            Case "Trinity", "Trinity.Medium" : newFontName = "Times New Roman"
            Case "Trinity.Medium.Italic" : newFontName = "Times New Roman.Italic"
            Case "Trinity.Medium.Bold" : newFontName = "Times New Roman.Bold"
            Case "Homerton", "Homerton.medium" : newFontName = "Ariel"
            Case "Homerton.Medium.Italic" : newFontName = "Ariel.Italic"
            Case "Homerton.medium.Bold" : newFontName = "Ariel.Bold"
        End Select
        ChangeString(slptr, cdptr, ptr, newFontName)

    End Sub

    Private Sub ChangeString(ByVal slptr, ByVal cdptr, ByVal ptr, ByVal text)
        'This procedure alters the length of the string, adjusting the length of the slot which contains it, and optionally the slot of the next higher code 
        'The lptr field points to the start of the slot containing the null terminated string The slptr field points to the slot indicated by the string The cdptr field points to the next code in the first slot containing the address The cdptr will frequently be zero
        'The original slot containing string at the address ptr  has length oldLength. 
        'The new slot containing string at the address ptr has length newLength. 
        'The slot at slptr changes in length by lengthChange when the name is required to be resized. These quantitites are all increased by 8 bytes for the null terminated string's slot length, pointer code and also length. For clarity they are divded by 4. Each quantity is therefore a number of integers. The number of integers increased in length is the quantity newLength minus the quantity oldLength. It is about 0 or 1 for pointers.

        Dim oldLength As Integer
        Dim newLength As Integer
        Dim lengthChange As Integer

        oldLength = SCD(ptr)
        ' "Times New Roman" (15 characters) gives 23 \ 4 = 5 integers and "<Unknown>" gives 17 \ 4
        ' = 4.
        newLength = (Len(text) + 8) \ 4
        ' Negative when the new name is shorter. The same amount is added to the enclosing block
        ' and code lengths below.
        lengthChange = newLength - oldLength
        ' Following data is moved before the new string is written, so a longer name does not
        ' overwrite the next slot.
        MoveData(ptr, lengthChange)
        SCD(ptr) = newLength
        PutString(ptr + 1, text)
        SCD(slptr + 1) = SCD(slptr + 1) + lengthChange
        If cdptr > 0 Then
            PutByte(cdptr, 3, GetByte(cdptr, 3) + lengthChange)
        End If

    End Sub

End Class
