''' <summary>
''' Translates between voice names and one packed integer by searching two plain-text device
''' descriptions, tonesfile and keymaps. Tones text is split into SECTION blocks holding optional
''' MSB, LSB and WITHGROUPS/WITHSTYLES/WITHKEYMAP lines, GROUP lines and "#number name:style list"
''' instrument lines, read with 1-based InStr and Mid. The list functions return section, group,
''' instrument and style names, and each first calls FindSection, which sets the VC flags they read
''' next. GetVCvalues packs chosen names into stdata2 (program in bits 0-7, LSB or style in bits
''' 8-15, MSB or style in bits 16-23), and SetVCValues unpacks it again. GetDrumName reads keymaps
''' to name a drum key for a packed voice.
''' </summary>
Public Class MIDIInstrumentType
    Public MIDIinstrumentname As String
    ''' <summary>
    ''' Whole tones text; lines are expected to end in CR LF, and every search below treats a
    ''' keyword as belonging to a section only if it lies before the next SECTION.
    ''' </summary>
    Public tonesfile As String
    ''' <summary>
    ''' Key-map text used only by GetDrumName, also divided into SECTION blocks with MSB/LSB lines
    ''' and K&lt;pitch&gt; lines.
    ''' </summary>
    Public keymaps As String



    ''' <summary>
    ''' Returns the number after the first GENERATION keyword anywhere in the text (10 is the
    ''' keyword length); GetVCvalues uses it to choose where the style number is packed.
    ''' </summary>
    Public Function Generation()
        Dim h As Integer

        h = InStr(h + 1, tonesfile, "GENERATION")
        Return Val(Mid(tonesfile, h + 10))
    End Function

    ''' <summary>
    ''' Collects, in text order, what follows each "SECTION " (8 characters) up to the next CR,
    ''' trimmed at the end.
    ''' </summary>
    Public Function GetSectionNames()
        Dim h, k As Integer
        Dim n() As String = {}
        Dim c As Integer = 0

        h = 0
        Do
            h = InStr(h + 1, tonesfile, "SECTION")
            If h > 0 Then
                k = InStr(h, tonesfile, Chr(13))
                ReDim Preserve n(c)
                n(c) = Mid(tonesfile, h + 8, k - h - 8).TrimEnd
                c += 1
            End If
        Loop Until h = 0
        Return n
    End Function

    ''' <summary>
    ''' True only if WITHKEYMAP inside the section is followed, after one separator character, by
    ''' TRUE; a missing section or flag gives False.
    ''' </summary>
    Public Function GetWithKeymapFlag(ByRef VC)
        Dim h, k As Integer

        FindSection(tonesfile, VC, h, k)
        If h = 0 Then Return False
        If k = 0 Then k = Len(tonesfile)
        h = InStr(h, tonesfile, "WITHKEYMAP")
        If h > 0 And h < k Then
            Return Mid(tonesfile, h + 11, 4) = "TRUE"
        Else
            Return False
        End If

    End Function

    Public Function GetGroupNames(ByRef VC)
        Dim h, g, e, k As Integer
        Dim n() As String = {}
        Dim c As Integer = 0

        FindSection(tonesfile, VC, h, k)
        If h = 0 Then
            ReDim n(0)
            n(0) = "<none>"
            Return n
        End If
        g = InStr(h + 1, tonesfile, "GROUP ")
        If g > 0 And g < k Then
            ' Restarts from the header so the first group is collected; the loop ends when a match
            ' lies past e, the end of the last collected line, which happens once the search
            ' leaves the section.
            g = h
            Do
                g = InStr(g + 1, tonesfile, "GROUP ")
                If g > 0 And g < k Then
                    e = InStr(g, tonesfile, Chr(13))
                    ReDim Preserve n(c)
                    n(c) = Mid(tonesfile, g + 6, e - g - 6).TrimEnd
                    c += 1
                End If
            Loop Until g = 0 Or g > e

        Else
            ReDim n(0)
            n(0) = "<None>"
        End If
        Return n
    End Function


    ''' <summary>
    ''' Collects instrument names from lines starting with "#" right after CR LF, within the section
    ''' or, when FindSection found WITHGROUPS TRUE, within the named group up to the next GROUP.
    ''' </summary>
    Public Function GetInstrumentNames(ByRef VC)
        Dim h, k, g As Integer
        Dim n() As String = {}
        Dim c As Integer = 0
        Dim Insname As String
        Dim cnt As Integer

        FindSection(tonesfile, VC, h, k)
        If h = 0 Then
            ReDim n(0)
            n(0) = "<none>"
            Return n
        End If

        If VC.withgroups Then
            h = InStr(h, tonesfile, "GROUP " & VC.groupname)
            ' With groups, the instruments end at the next GROUP or at the section end.
            g = InStr(h + 1, tonesfile, "GROUP")
            If g > 0 And g < k Then k = g
        End If

        If h = 0 Then
            ReDim n(0)
            n(0) = "<none>"
            Return n
        End If

        cnt = 0
        ' The loop stops when no line is found or the match lies past c, the end of the last
        ' collected line, meaning it fell outside the range.
        Do
            h = InStr(h + 1, tonesfile, vbCrLf & "#")
            If h > 0 And h < k Then

                ' Skips the "#number" token and the spaces after it; the name runs to the CR and
                ' is cut at the first ":", which opens the style list.
                Do : h += 1 : Loop Until Mid(tonesfile, h, 1) = " "
                Do : h += 1 : Loop Until Mid(tonesfile, h, 1) <> " "
                c = InStr(h, tonesfile, vbCr)
                Insname = Mid(tonesfile, h, c - h)
                If InStr(1, Insname, ":") > 0 Then Insname = Mid(Insname, 1, InStr(1, Insname, ":") - 1)
                ReDim Preserve n(cnt)
                n(cnt) = Insname.TrimEnd
                cnt += 1
            End If
        Loop Until h = 0 Or h > c
        Return n
    End Function

    ''' <summary>
    ''' Lists "Standard" first, then each name from the "number,name" entries after ":" on the
    ''' instrument's line; any failed lookup returns the single entry "&lt;ERROR&gt;".
    ''' </summary>
    Public Function GetStyles(ByRef VC)

        Dim c As Integer
        Dim d As Integer
        Dim e As Integer
        Dim h, k As Integer
        Dim Stylelist() As String = {}
        Dim StyleStr As String
        Dim cnt, sflag As Integer

        FindSection(tonesfile, VC, h, k)
        If h = 0 Then
            ReDim Stylelist(0)
            Stylelist(0) = "<ERROR>"
            Return Stylelist
        End If

        If VC.withgroups = True Then
            h = InStr(h, tonesfile, "GROUP " & VC.groupname)
        End If

        If h = 0 Then
            ReDim Stylelist(0)
            Stylelist(0) = "<ERROR>"
            Return Stylelist
        End If

        ' The instrument is taken from its first occurrence after the section or group header.
        d = InStr(h, tonesfile, VC.instrumentname)
        If d = 0 Then
            ReDim Stylelist(0)
            Stylelist(0) = "<ERROR>"
            Return Stylelist
        End If
        e = InStr(d, tonesfile, vbCr)

        StyleStr = Mid(tonesfile, d, e - d)

        cnt = 0
        ReDim Stylelist(cnt)
        Stylelist(cnt) = "Standard"
        sflag = InStr(1, StyleStr, ":")
        If sflag > 0 Then
            cnt += 1
            Do
                ' For "Piano:2,Bright;3,Soft" the list becomes Standard, Bright, Soft; the last
                ' entry has no ";", so c = 0 takes the rest of the line and ends the loop.
                sflag = InStr(sflag, StyleStr, ",")
                If sflag > 0 Then
                    c = InStr(sflag, StyleStr, ";")
                    ReDim Preserve Stylelist(cnt)
                    If c = 0 Then
                        Stylelist(cnt) = Mid(StyleStr, sflag + 1).TrimEnd
                    Else
                        Stylelist(cnt) = Mid(StyleStr, sflag + 1, c - sflag - 1).TrimEnd
                    End If
                    cnt += 1
                    sflag = c
                End If
            Loop Until sflag = 0

        End If
        Return Stylelist

    End Function



    ''' <summary>
    ''' Packs the names in VCD into VCD.stdata2, returning False after a message box when the
    ''' section, group or instrument is not found.
    ''' </summary>
    Public Function GetVCvalues(ByRef VCD)

        Dim p, sectionend, grp, ins As Integer
        Dim styleofs As Integer
        Dim style As Integer = 1
        Dim stylelist As String
        Dim entryname As String

        ' A zero program byte is what SetVCValues reads back as "<No change>".
        If VCD.sectionname = "<No change>" Then
            VCD.stdata2 = 0
            Return True

        End If

        p = InStr(1, tonesfile, "SECTION " & VCD.sectionname)
        If p = 0 Then
            MsgBox("Section not found")
            Return False
        End If
        sectionend = InStr(p + 1, tonesfile, "SECTION")
        If sectionend = 0 Then sectionend = Len(tonesfile)
        VCD.stdata2 = 0
        ' Bank bytes are stored plus one so zero means unset: MSB 0 becomes 1 in bits 16-23, LSB 3
        ' becomes 4 in bits 8-15.
        grp = InStr(p, tonesfile, "MSB")
        If (grp > 0 And grp < sectionend) Then _
            VCD.stdata2 = VCD.stdata2 And Not &HFF0000 Or (Val(Mid(tonesfile, grp + 4)) + 1) << 16

        grp = InStr(p, tonesfile, "LSB")
        If (grp > 0 And grp < sectionend) Then _
            VCD.stdata2 = VCD.stdata2 And Not &HFF00 Or (Val(Mid(tonesfile, grp + 4)) + 1) << 8

        If VCD.WithGroups Then
            grp = InStr(p, tonesfile, "GROUP " & VCD.groupname)
            If grp = 0 Then
                MsgBox("Make sure you have entered a valid group")
                Return False
            End If
        Else
            grp = p
            Do : grp += 1 : Loop Until Mid(tonesfile, grp, 1) = vbCr
        End If

        If (grp > 0 And grp < sectionend) Then
            'grab the instrument
            ins = InStr(grp, tonesfile, VCD.instrumentname)
            ' A match past sectionend belongs to a later section.
            If ins = 0 Or ins > sectionend Or VCD.instrumentname = "" Then
                MsgBox("Make sure you have entered a valid instrument")
                Return False
            End If
            'find program change value
            Do : ins -= 1 : Loop Until Mid(tonesfile, ins, 1) = "#"
            ' After stepping back to the "#" opening the instrument's line, Val reads the program
            ' number into bits 0-7, e.g. "#25 Guitar" gives 25.
            VCD.stdata2 = VCD.stdata2 And Not &HFF Or Val(Mid(tonesfile, ins + 1))


            'deal with style
            If VCD.WithStyles Then
                If VCD.stylename = "Standard" Then
                    style = 1
                Else
                    ins = InStr(ins, tonesfile, ":")
                    ' GetLine gives the text after ":" to the line end; the added ";" lets every
                    ' entry be cut at a ";".
                    stylelist = GetLine(tonesfile, ins) & ";"
                    style = 1
                    styleofs = 1
                    ' Each pass reads the number before "," and the name before ";": with
                    ' "2,Bright;3,Soft;" and stylename Soft, style becomes 3; no match leaves 1,
                    ' the Standard value.
                    Do While Len(stylelist) > 1
                        styleofs = Val(stylelist)
                        stylelist = stylelist.Substring(stylelist.IndexOf(",") + 1)
                        entryname = stylelist.Substring(0, stylelist.IndexOf(";"))
                        If entryname = VCD.stylename Then
                            stylelist = ""
                            style = styleofs
                        Else
                            stylelist = stylelist.Substring(stylelist.IndexOf(";") + 1)
                        End If
                    Loop
                End If
            End If
            ' Generation 1 clears both bank bytes, 2 puts the style in bits 16-23 in place of the
            ' MSB, 3 puts it in bits 8-15 in place of the LSB; other values keep the banks.
            Select Case Generation()
                Case 1
                    VCD.stdata2 = VCD.stdata2 And &HFF
                Case 2
                    VCD.stdata2 = VCD.stdata2 And Not &HFF0000 Or (style << 16)
                Case 3
                    VCD.stdata2 = VCD.stdata2 And Not &HFF00 Or (style << 8)
            End Select
        Else
            MsgBox("Group not found")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Substring is zero-based, so Substring(k) starts just after 1-based position k; the result
    ''' ends before the CR of the next CR LF, or at the text end.
    ''' </summary>
    Private Function GetLine(ByRef str, ByVal k)
        Dim c As Integer
        c = InStr(k + 1, str, vbCrLf)
        If c = 0 Then
            Return str.Substring(k)
        Else
            Return str.Substring(k, (c - k - 1))
        End If
    End Function
    ''' <summary>
    ''' Unpacks stavedata2 onto VC by scanning sections for an instrument line with the program
    ''' number whose MSB and style byte also match, stopping at the first hit.
    ''' </summary>
    Public Sub SetVCValues(ByVal stavedata2, ByRef VC)
        Dim section, ofs, smsb, slsb, sectionend, grpstart, grpend As Integer
        VC.sectionname = ""
        VC.groupname = ""
        VC.instrumentname = ""
        VC.stylename = "Standard"
        VC.stdata2 = stavedata2
        If (VC.stdata2 And &HFF) = 0 Then
            VC.sectionname = "<No change>"
            VC.instrumentname = "<No change>"
            Exit Sub
        Else
            ' Empty bank bytes become 1, the stored form of bank 0, so they match sections without
            ' MSB or LSB lines.
            If (VC.stdata2 And &HFF00) = 0 Then
                VC.stdata2 = (VC.stdata2 Or &H100)
            End If
            If (VC.stdata2 And &HFF0000) = 0 Then
                VC.stdata2 = (VC.stdata2 Or &H10000)
            End If

        End If

        If tonesfile = "" Then
            VC.sectionname = "<No device found>"
            Exit Sub
        End If

        section = 0

        ' Each pass rewrites VC's section name and flags, so on an early exit VC describes the
        ' matching section.
        Do
            section = InStr(section + 1, tonesfile, "SECTION ")
            If section = 0 Then Exit Do
            ofs = InStr(section, tonesfile, vbCr)
            VC.sectionname = Mid(tonesfile, section + 8, ofs - section - 8)

            sectionend = InStr(section + 1, tonesfile, "SECTION")
            If sectionend = 0 Then sectionend = Len(tonesfile)

            ofs = InStr(section, tonesfile, "WITHGROUPS")
            VC.WithGroups = False
            If ofs > section And ofs < sectionend Then
                VC.WithGroups = Mid(tonesfile, ofs + 11, 4) = "TRUE"
            End If
            ofs = InStr(section, tonesfile, "WITHSTYLES")
            VC.WithStyles = False
            If ofs > section And ofs < sectionend Then
                VC.WithStyles = Mid(tonesfile, ofs + 11, 4) = "TRUE"
            End If
            ofs = InStr(section, tonesfile, "WITHKEYMAP")
            VC.WithKeymap = False
            If ofs > section And ofs < sectionend Then
                VC.WithKeymap = Mid(tonesfile, ofs + 11, 4) = "TRUE"
            End If

            ofs = InStr(section, tonesfile, "MSB")
            smsb = 1
            If ofs > section And ofs < sectionend Then
                smsb = Val(Mid(tonesfile, ofs + 4)) + 1
            End If

            ofs = InStr(section, tonesfile, "LSB")
            slsb = 1
            If ofs > section And ofs < sectionend Then
                slsb = Val(Mid(tonesfile, ofs + 4)) + 1
            End If

            grpstart = section
            VC.groupname = "<None>"

            'this part of the routine gets the instrument

            If VC.WithGroups Then
                Do
                    grpstart = InStr(grpstart + 1, tonesfile, "GROUP ")
                    If grpstart > 0 Then
                        ofs = InStr(grpstart, tonesfile, Chr(13))
                        VC.groupname = Mid(tonesfile, grpstart + 6, ofs - grpstart - 6)
                        grpend = InStr(grpstart + 1, tonesfile, "GROUP ")
                        If grpend = 0 Then grpend = Len(tonesfile)
                        If grpend > sectionend Then grpend = sectionend
                        ' Mid(Str(...), 2) drops the leading space Str gives a positive number, so
                        ' program 5 searches "#5"; the hit must lie before the next GROUP or the
                        ' section end.
                        ofs = InStr(grpstart, tonesfile, "#" & Mid(Str(VC.stdata2 And 255), 2))
                        If ofs > grpstart And ofs < grpend Then
                            ' Besides the program, the section's MSB plus one must equal bits
                            ' 16-23, and FindLSB must accept bits 8-15 as a style on that line.
                            If smsb = ((VC.stdata2 >> 16) And &HFF) AndAlso _
                                FindLSB(Mid(tonesfile, ofs, InStr(ofs, tonesfile, Chr(13)) - ofs), VC) Then Exit Sub

                        End If
                    End If
                Loop Until grpstart = 0

            Else
                ofs = InStr(section + 1, tonesfile, "#" & Mid(Str(VC.stdata2 And 255), 2))
                If ofs > section And ofs < sectionend Then
                    If smsb = ((VC.stdata2 >> 16) And &HFF) AndAlso _
                        FindLSB(Mid(tonesfile, ofs, InStr(ofs, tonesfile, Chr(13)) - ofs), VC) Then Exit Sub

                End If
            End If

        Loop

        ' Reached only after every section failed; the instrument is reported as "<Not listed>".
        VC.sectionname = ""
        VC.groupname = Chr(34)
        VC.instrumentname = "<Not listed>"
        VC.stylename = ""

    End Sub
    ''' <summary>
    ''' Sets VC.instrumentname from the text between the first run of spaces and ":", then resolves
    ''' bits 8-15 as a style number where 1 means Standard.
    ''' </summary>
    Private Function FindLSB(ByVal line, ByRef VC)
        Dim l1, l2 As Integer
        l1 = 0
        Do : l1 += 1 : Loop Until Mid(line, l1, 1) = " "
        Do : l1 += 1 : Loop Until Mid(line, l1, 1) <> " "
        l2 = InStr(l1, line, ":")
        If l2 > 0 Then
            VC.instrumentname = Mid(line, l1, l2 - l1).TrimEnd
        Else
            VC.instrumentname = Mid(line, l1).TrimEnd
        End If
        If ((VC.stdata2 >> 8) And 255) = 1 Then
            VC.stylename = "Standard"
            Return True
        End If
        ' Tries the number after ":" and after each ";": for "Piano:2,Bright;3,Soft" and value 3,
        ' the second try matches and Soft is stored.
        If l2 > 0 Then
            Do While l2 > 0
                l1 = Val(Mid(line, l2 + 1))
                If l1 = ((VC.stdata2 >> 8) And &HFF) Then
                    Do : l2 += 1 : Loop Until Mid(line, l2, 1) = ","
                    l1 = InStr(l2, line, ";")
                    If l1 = 0 Then
                        VC.stylename = Mid(line, l2 + 1).TrimEnd
                    Else
                        VC.stylename = Mid(line, l2 + 1, l1 - l2 - 1).TrimEnd
                    End If
                    Return True
                End If
                l2 = InStr(l2 + 1, line, ";")
            Loop
        End If
        ' No style matched, so the name is cleared and False lets SetVCValues try the next
        ' section.
        VC.instrumentname = ""
        Return False
    End Function

    ''' <summary>
    ''' Besides h and k (h = 0 when not found), stores the section's WITHGROUPS and WITHSTYLES flags
    ''' on VC, which GetInstrumentNames and GetStyles read afterwards.
    ''' </summary>
    Private Sub FindSection(ByVal tonesfile, ByRef VC, ByRef h, ByRef k)
        'finds the section (setup) that the VC belongs to and returns its start and end offsets


        h = InStr(1, tonesfile, "SECTION " & VC.sectionname)

        If h > 0 Then
            k = InStr(h + 1, tonesfile, "SECTION")
            If k = 0 Then k = Len(tonesfile)

            Dim ofs = InStr(h, tonesfile, "WITHGROUPS")
            VC.WithGroups = False
            If ofs > h And ofs < k Then VC.WithGroups = Mid(tonesfile, ofs + 11, 4) = "TRUE"
            ofs = InStr(h, tonesfile, "WITHSTYLES")
            VC.WithStyles = False
            If ofs > h And ofs < k Then VC.WithStyles = Mid(tonesfile, ofs + 11, 4) = "TRUE"
        End If
    End Sub

    ''' <summary>
    ''' Returns a key name for pitch under the voice in stdata2, or a bracketed message when any
    ''' lookup fails.
    ''' </summary>
    Public Function GetDrumName(ByVal stdata2, ByVal pitch)

        Dim PCString As String
        Dim KeyNameString As String = ""
        Dim j, k, ch As Integer
        Dim msb, lsb As Integer

        If pitch < 0 Then Return "<-->"

        Dim PCValue As Integer = stdata2 And &HFF

        If PCValue = 0 Then Return "<invalid PC No.>"
        Dim lsbnum As Integer = (stdata2 >> 8) And &HFF
        Dim msbnum As Integer = (stdata2 >> 16) And &HFF
        ' Zero bank bytes count as bank 0 (stored 1), matching the plus-one values read from MSB
        ' and LSB lines.
        If msbnum = 0 Then msbnum = 1
        If lsbnum = 0 Then lsbnum = 1

        If keymaps = "" Then Return "<no keymaps file>"

        ch = 0
        Do
            ch = InStr(ch + 1, keymaps, "SECTION ")
            If ch = 0 Then Return "<section not mapped>"
            j = InStr(ch, keymaps, Chr(13))

            k = InStr(ch + 1, keymaps, "SECTION")
            If k = 0 Then k = Len(keymaps)

            j = InStr(ch, keymaps, "MSB")
            msb = 1
            If j > 0 And j < k Then msb = Val(Mid(keymaps, j + 4)) + 1

            j = InStr(ch, keymaps, "LSB")
            lsb = 1
            If j > 0 And j < k Then lsb = Val(Mid(keymaps, j + 4)) + 1

            ' The first section whose bank pair matches decides the result; a key missing there is
            ' not looked for in later sections.
            If (msb = msbnum And lsb = lsbnum) Then
                j = ch
                ' Pitch 36 searches "K36"; a key line holds the base name, then optionally ":" and
                ' "#program,name" variants.
                ch = InStr(j, keymaps, "K" & Mid(Str(pitch), 2))
                If ch = 0 Or ch > k Then Return "<key not listed>"
                PCString = Mid(keymaps, ch, InStr(ch, keymaps, Chr(13)) - ch)
                j = 0
                Do : j += 1 : Loop Until Mid(PCString, j, 1) = " "
                Do : j += 1 : Loop Until Mid(PCString, j, 1) <> " "
                ch = InStr(j, PCString, ":")
                If ch <> 0 Then
                    KeyNameString = Mid(PCString, j, ch - j).TrimEnd
                Else
                    KeyNameString = Mid(PCString, j).TrimEnd
                    ch = InStr(PCString, "#")
                    If ch = 0 Then Return KeyNameString
                End If
                If (stdata2 And &HFF) = 1 Then Return KeyNameString
                ch = InStr(j, PCString, "#" & Str(PCValue).Substring(1))

                If ch > 0 Then
                    ch = InStr(ch, PCString, ",")
                    If ch = 0 Then Return KeyNameString
                    ' The variant runs from after "," to before ";" or to the line end: with
                    ' "#9,Power Kick" and program 9 this returns "Power Kick".
                    k = InStr(ch, PCString, ";") - 1
                    If k < 0 Then k = Len(PCString)
                    Return Mid(PCString, ch + 1, k - ch).TrimEnd
                End If
                Return "<Invalid PC No.>"
            End If
        Loop

    End Function

End Class
