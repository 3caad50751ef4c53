' Imports a MusicXML score into this class's staves and slots by walking the document with
' XMLReader. ReadXmlMusicElement calls itself once per element and keeps the open element name at
' each depth in Node, so start and end events are dispatched by their path. Child values are
' gathered into XML* fields and applied when the enclosing note, barline, clef or direction
' element closes. Staves are keyed by strings made of a part id, a slash and a staff number;
' GetStaveID, GetPartID, GetStaffNo and GetStaveNo build these keys and look them up in NewStaves,
' whose entry 0 holds the stave count. The Decode functions pack the gathered fields into the
' integer codes passed to Insert_cluster, insert_rest and the other insert routines.
Partial Public Class ScoreType




    ''' <summary>
    ''' Handles the element XMLReader is on, then reads its content up to the matching end tag,
    ''' calling itself for each child element. Node(d) holds the name of the open element at depth d
    ''' and is cleared when that element closes. So on an end event, an empty Node(d+1) means the
    ''' element at depth d is itself closing. The start-event tests, such as Node(2) = "", rely on
    ''' deeper entries already being empty.
    ''' </summary>
    Private Sub ReadXmlMusicElement()
        ' Node is a fixed array, so nesting deeper than its upper bound is rejected rather than
        ' indexed out of range.
        If XMLReader.Depth > Node.GetUpperBound(0) Then
            Throw New System.Exception("Badly formed XML")
        End If
        Node(XMLReader.Depth) = XMLReader.Name

        MDIWindow.ProgressBar1.Value = 100 * XMLReader.LineNumber / XMLlines

        ' Node(0) is the root element. Only children of a part are handled, so other top-level
        ' elements are read through with no effect.
        Select Case Node(1)

            Case "part"

                Select Case Node(2)

                    ' Start of a part element. Its staves are named from the id attribute,
                    ' beginning with staff 1, so id P1 gives P1/1. Slur, beat and start state are
                    ' reset so nothing carries over from the previous part.
                    Case ""

                        StaveID = XMLReader.GetAttribute("id") & "/1"
                        ' Each part starts its slot pointer from NextSlot(4), so every part walks
                        ' the same bars.
                        cptr = NextSlot(4)
                        cst = GetStaveNo(StaveID)

                        XMLslur = "stop"
                        XMLbeat = 0
                        XMLstart = True
                        Forward(0)

                    Case "measure"
                        Select Case Node(3)

                            ' Start of a measure. The first measure of a part, and any measure
                            ' marked implicit, stays on the current bar; every other measure moves
                            ' on one bar before its notes are placed.
                            Case ""
                                If ((XMLReader.GetAttribute("implicit") <> "yes") And XMLstart = False) Then
                                    ' XMLobinserted is still true only when the previous measure's
                                    ' last closing child was a barline that inserted a bar sign
                                    ' After the bar. In that case cptr already points at that
                                    ' sign, which gets the &H80000000 bit, and the slot after it
                                    ' is deleted instead of stepping to the next bar.
                                    If XMLobinserted Then
                                        SetBits(cptr + 1, &H80000000)
                                        Dim ptr2 As Integer

                                        ptr2 = NextSlot(cptr)

                                        DeleteSlot(ptr2)
                                    Else
                                        cptr = NextBar(cptr)
                                    End If

                                    ' When the walk runs past the last bar, a new bar is added, so
                                    ' the first part to reach the end extends the score for the
                                    ' parts after it.
                                    If EndOfScore(cptr) Then InsertBar("Before", 1, cptr)

                                    XMLbeat = 0
                                    Forward(0)

                                End If
                                XMLstart = False

                            Case "direction"
                                ' Placement is read only from the direction element itself and is
                                ' kept for the dynamics or words that close later inside it.
                                If (Node(4) = "") Then
                                    XMLplacement = XMLReader.GetAttribute("placement")
                                End If

                            Case "note"
                                Select Case Node(4)

                                    ' Start of a note: every per-note field is reset so values
                                    ' from the previous note are not reused. XMLslur is not reset,
                                    ' so a slur start keeps marking the following notes until a
                                    ' later slur element changes it.
                                    Case ""
                                        XMLrestflag = False 'Init note variables
                                        XMLaccidental = ""
                                        XMLchord = False
                                        XMLtype = "none"
                                        XMLaplet = 0
                                        XMLbplet = 0
                                        XMLdots = 0
                                        XMLtie = "stop"
                                        XMLaccent = ""
                                        XMLgrace = "none"
                                        XMLarpeggiate = False
                                    Case "rest"
                                        XMLrestflag = True
                                    Case "chord"
                                        XMLchord = True
                                    Case "dot"
                                        ' Each empty dot element adds one, so a double-dotted note
                                        ' ends with 2.
                                        XMLdots += 1

                                    Case "lyric"
                                        StaveID = GetStaveID(StaveID, XMLReader.GetAttribute("number"))


                                    Case "grace"
                                        ' A slashed grace note is stored as acciaccatura and any
                                        ' other as appoggiatura.
                                        If XMLReader.GetAttribute("slash") = "yes" Then
                                            XMLgrace = "acciaccatura"
                                        Else
                                            XMLgrace = "appoggiatura"
                                        End If

                                    Case "notations"
                                        Select Case Node(5)
                                            Case "arpeggiate"
                                                XMLarpeggiate = True
                                            Case "tied"
                                                ' The type is start or stop; only start sets the tie
                                                ' bit in DecodeNoteFlags.
                                                XMLtie = XMLReader.GetAttribute("type")
                                            Case "slur"
                                                XMLslur = XMLReader.GetAttribute("type")
                                        End Select

                                End Select

                            Case "barline"
                                Select Case Node(4)
                                    Case "bar-style"
                                        XMLrepeatdirection = "none"
                                    Case "repeat"
                                        XMLrepeatdirection = XMLReader.GetAttribute("direction")
                                    Case "ending"
                                        ' Only the start of a first or second ending is recorded.
                                        ' Bar type 2 or 3 is written to the bar when the barline
                                        ' closes.
                                        If XMLReader.GetAttribute("type") = "start" Then
                                            If XMLReader.GetAttribute("number") = "1" Then XMLbartype = 2
                                            If XMLReader.GetAttribute("number") = "2" Then XMLbartype = 3
                                        End If
                                End Select

                            Case "attributes"
                                Select Case Node(4)
                                    Case "clef"

                                        If Node(5) = "" Then
                                            ' The number attribute selects the staff within the
                                            ' part, so the clef value read later is stored on that
                                            ' staff.
                                            StaveID = GetStaveID(StaveID, XMLReader.GetAttribute("number"))

                                        End If
                                End Select

                        End Select

                End Select

        End Select


        ' Empty elements produce no end event. Their name is kept in XMLemptynode for the
        ' enclosing element to read, their depth entry is cleared here, and no content is read.
        ' Articulations and dynamics rely on this: an articulations element holding an empty
        ' staccato element sets XMLaccent to staccato when it closes.
        If XMLReader.IsEmptyElement Then
            XMLemptynode = XMLReader.Name
            Node(XMLReader.Depth) = ""
            Exit Sub
        End If

        ' Reads until this element's end tag. Text is kept in XMLvalue for the end handler of its
        ' element, and child elements are handled by recursion, which returns once the child
        ' closes.
        While True
            XMLReader.Read()
            Select Case XMLReader.NodeType
                Case Xml.XmlNodeType.Element
                    ReadXmlMusicElement()

                Case Xml.XmlNodeType.Text
                    XMLvalue = XMLReader.Value

                Case Xml.XmlNodeType.EndElement
                    ' The end tag must match the name opened at this depth, otherwise the document
                    ' is rejected.
                    If XMLReader.Name <> Node(XMLReader.Depth) Then
                        Throw New System.Exception("Badly formed XML")
                    ElseIf XMLReader.Name = Node(XMLReader.Depth) Then


                        Dim thiscode, barsign, dynpos, stno As Integer
                        Select Case Node(1)
                            Case "part"

                                Select Case Node(2)

                                    Case "measure"
                                        ' Each closing child of a measure clears XMLobinserted
                                        ' before the barline handler below can set it again. So
                                        ' the flag survives to the next measure only when a
                                        ' bar-sign barline is the last child to close.
                                        If Node(3) <> "" Then XMLobinserted = False



                                        Select Case Node(3)
                                            Case "note"
                                                Select Case Node(4)
                                                    ' End of a note. Every child has been read by now,
                                                    ' including staff, so the pitch is decoded against
                                                    ' the final stave. The high bit is set on the note
                                                    ' code for rests and notes alike.
                                                    Case ""

                                                        thiscode = DecodeNoteType() Or &H80000000
                                                        If XMLrestflag Then
                                                            cptr = insert_rest(XMLaction, False, thiscode, cptr, cst, 0, False, False)
                                                            ' The current beat is stamped on the new slot before
                                                            ' Forward advances it by the rest's duration.
                                                            PutNibble(cptr + 2, 1, XMLbeat)
                                                            Forward(XMLthisduration)
                                                        Else


                                                            'First set the cluster data

                                                            If XMLgrace <> "none" Then 'grace note ....
                                                                ' Grace notes take no time: they carry no note code
                                                                ' or flags, and Forward is not called for them.
                                                                cluster(0) = 0
                                                                cluster(1) = 0 'no beam 
                                                                cluster(2) = &H110    'Point, stem and grace note flags
                                                                'If the node is an acciaccatura, add the slash to the flags
                                                                If XMLgrace = "acciaccatura" Or XMLtype = "16th" Then cluster(2) = cluster(2) And (Not &H100)

                                                                ' The &H200 bit marks a grace note that is not part
                                                                ' of a chord; &H800 is set while a slur is open.
                                                                If Not XMLchord Then cluster(2) = cluster(2) Or &H200
                                                                If XMLslur = "start" Then cluster(2) = cluster(2) Or &H800

                                                                cluster(3) = DecodePitch(cst)

                                                                cptr = Insert_cluster(XMLaction, cptr, cst, cluster, False)
                                                                PutNibble(cptr + 2, 1, XMLbeat)
                                                                ' Later insertions use At mode, with cptr on the
                                                                ' grace note's slot, until the first-part barline
                                                                ' handler sets XMLaction back to After.
                                                                XMLaction = "At"

                                                            Else   'normal note..
                                                                cluster(0) = thiscode
                                                                cluster(1) = DecodeNoteFlags()
                                                                cluster(2) = 1

                                                                cluster(3) = DecodePitch(cst)

                                                                ' Chord members are inserted At xxptr, the slot of
                                                                ' the chord's first note, and they neither move cptr
                                                                ' nor advance the beat. For a C-E-G chord, C gets a
                                                                ' new slot and moves cptr, E and G are added At that
                                                                ' same slot, and Forward runs once.
                                                                If XMLchord Then
                                                                    Insert_cluster("At", xxptr, cst, cluster, False)
                                                                Else
                                                                    cptr = Insert_cluster(XMLaction, cptr, cst, cluster, False)
                                                                    xxptr = cptr

                                                                    PutNibble(cptr + 2, 1, XMLbeat)
                                                                    Forward(XMLthisduration)
                                                                End If
                                                            End If
                                                            ' Dynamics, words and lyrics gathered since the last
                                                            ' pitched note are attached at cptr and then
                                                            ' cleared. Rests do not pick them up, so they wait
                                                            ' for the next pitched note.
                                                            If XMLdynamic <> "" Then
                                                                ' Placement above gives offset 8; anything else
                                                                ' gives -10.
                                                                dynpos = -10
                                                                If XMLdynamicpos = "above" Then dynpos = 8
                                                                InsertDynamic("At", DecodeDynamic, 0, cptr, cst, dynpos, True, False, False, False)
                                                                XMLdynamic = ""
                                                            End If
                                                            If XMLtext <> "" Then
                                                                ' cpos is set before InsertText and is not passed to
                                                                ' it.
                                                                cpos = -10
                                                                If XMLtextpos = "above" Then cpos = 8
                                                                InsertText("At", XMLtext, False, False)
                                                                XMLtext = ""
                                                            End If
                                                            If XMLlyric <> "" Then
                                                                cpos = -10
                                                                ' A syllable followed by more of the same word gets
                                                                ' a trailing hyphen marker, so begin with text Hal
                                                                ' becomes Hal --.
                                                                If XMLsyllabic = "begin" Or XMLsyllabic = "middle" Then XMLlyric = XMLlyric & " --"
                                                                InsertText("At", XMLlyric, False, False)
                                                                XMLlyric = ""
                                                            End If

                                                        End If

                                                    Case "lyric"
                                                        Select Case Node(5)
                                                            Case "syllabic"
                                                                XMLsyllabic = XMLvalue
                                                            Case "text"
                                                                XMLlyric = XMLvalue
                                                        End Select
                                                    Case "staff"
                                                        ' The staff child moves the note to another staff of
                                                        ' the same part; StaveID P1/1 with value 2 becomes
                                                        ' P1/2, and cst follows it.
                                                        StaveID = GetStaveID(StaveID, Val(XMLvalue))
                                                        cst = GetStaveNo(StaveID)


                                                    Case "pitch"
                                                        Select Case Node(5)

                                                            Case "step"
                                                                XMLstep = XMLvalue
                                                            Case "octave"
                                                                XMLoctave = XMLvalue

                                                        End Select

                                                    Case "type"
                                                        XMLtype = XMLvalue 'save note value
                                                    Case "stem"
                                                        XMLstem = XMLvalue
                                                    Case "accidental"
                                                        XMLaccidental = XMLvalue

                                                    Case "time-modification"
                                                        Select Case Node(5)
                                                            Case "actual-notes"
                                                                XMLaplet = Val(XMLvalue)
                                                            Case "normal-notes"
                                                                XMLbplet = Val(XMLvalue)
                                                        End Select
                                                    Case "duration"
                                                        ' Durations are converted with MicrobeatDuration
                                                        ' before they drive Forward.
                                                        XMLthisduration = MicrobeatDuration(XMLvalue)


                                                    Case "notations"
                                                        Select Case Node(5)
                                                            Case "articulations"
                                                                ' XMLemptynode holds the last empty element closed
                                                                ' inside articulations, so only one articulation per
                                                                ' note is kept.
                                                                XMLaccent = XMLemptynode
                                                        End Select
                                                End Select

                                            Case "barline"
                                                Select Case Node(4)
                                                    Case "bar-style"
                                                        XMLbarstyle = XMLvalue


                                                    ' End of a barline element. Bar types and bar signs
                                                    ' are written only while the first part is being
                                                    ' read, because XMLfirstpart becomes false at the
                                                    ' end of each part.
                                                    Case ""
                                                        'read up bartype at start of measure
                                                        If XMLfirstpart = True Then
                                                            If XMLbartype > 0 And IsBarline3(cptr) Then
                                                                ' Bits 16 to 18 of the bar's second word take the
                                                                ' ending type, so bar type 3 writes &H30000.
                                                                PutBits(cptr + 1, &H70000, XMLbartype << 16)
                                                                XMLbartype = 0
                                                            End If
                                                            barsign = DecodeOtherBarline()
                                                            If barsign > 0 Then  'insert a repeat or other bar sign
                                                                ' If the slot already holds a bar sign or is a bar
                                                                ' line, the sign is placed At it. Otherwise it goes
                                                                ' After it, and XMLobinserted tells the next measure
                                                                ' start to use the inserted slot.
                                                                If ScanSlotForCode(cptr, -1, "OB") Or IsBarline3(cptr) Then
                                                                    XMLaction = "At"
                                                                Else

                                                                    XMLaction = "After"

                                                                    XMLobinserted = True

                                                                End If
                                                                cptr = InsertOtherBar(XMLaction, barsign, cptr)
                                                            End If

                                                            XMLaction = "After"
                                                        End If

                                                End Select
                                            Case "attributes"
                                                Select Case Node(4)
                                                    Case "clef"
                                                        Select Case Node(5)
                                                            Case "sign"
                                                                XMLclef = XMLvalue
                                                            Case "line"
                                                                ' Sign, line and octave change are joined, so G, 2
                                                                ' and -1 give G2-1, which DecodeClef maps to 3.
                                                                XMLclef = XMLclef & XMLvalue
                                                            Case "clef-octave-change"
                                                                XMLclef = XMLclef & XMLvalue
                                                            ' At the clef's own end, the code is stored for the
                                                            ' staff chosen by the number attribute at its start.
                                                            Case ""
                                                                stno = GetStaveNo(StaveID)
                                                                clef(stno) = DecodeClef(XMLclef)
                                                        End Select

                                                    Case "divisions"
                                                        XMLdivisions = Val(XMLvalue)
                                                End Select

                                            Case "direction"

                                                Select Case Node(4)

                                                    Case "direction-type"

                                                        Select Case Node(5)

                                                            Case "dynamics"
                                                                ' Dynamics hold an empty element per mark, so the
                                                                ' dynamic's name comes from XMLemptynode.
                                                                XMLdynamic = XMLemptynode
                                                                XMLdynamicpos = XMLplacement
                                                            Case "words"
                                                                XMLtext = XMLvalue
                                                                XMLtextpos = XMLplacement

                                                        End Select

                                                End Select

                                            Case "forward"

                                                If Node(4) = "duration" Then
                                                    ' Forward and backup elements only move the beat
                                                    ' position by the converted duration; nothing is
                                                    ' inserted.
                                                    Forward(MicrobeatDuration(XMLvalue))
                                                End If

                                            Case "backup"

                                                If Node(4) = "duration" Then
                                                    Backup(MicrobeatDuration(XMLvalue))

                                                End If


                                        End Select

                                    Case ""
                                        ' End of a part: from here on, bar types and bar signs are
                                        ' not written again.
                                        XMLfirstpart = False


                                End Select


                        End Select

                        ' Clearing this depth lets the parent's end handler see the child as
                        ' closed.
                        Node(XMLReader.Depth) = ""

                        Exit Sub
                    End If

            End Select
        End While

    End Sub

    ''' <summary>
    ''' Linear search of NewStaves entries 1 up to the count held in entry 0. Returns the index
    ''' whose id matches, or 0 when none does.
    ''' </summary>
    Private Function GetStaveNo(ByVal id) As Object

        Dim st As Integer
        For st = 1 To NewStaves(0).stdata1
            If NewStaves(st).stid = id Then Return st
        Next
        Return 0

    End Function

    ''' <summary>
    ''' Adds a stave at index st, or at the end when st is 0, shifting entries from st upward by
    ''' one. With 3 staves and st 2, the count becomes 4, entries 3 and 2 move to 4 and 3, and the
    ''' new stave takes 2.
    ''' </summary>
    Private Sub NewStave(ByVal st, ByVal ID, ByVal brace)

        Dim i As Integer

        NewStaves(0).stdata1 += 1 'increment stave count

        If st = 0 Then
            st = NewStaves(0).stdata1
        End If
        For i = NewStaves(0).stdata1 - 1 To st Step -1
            NewStaves(i + 1) = NewStaves(i)
        Next

        ' The two brace settings differ only in the &H1000000 bit.
        If brace Then
            NewStaves(st).stdata1 = &H9034000
        Else
            NewStaves(st).stdata1 = &H8034000
        End If
        NewStaves(st).stdata2 = &H40000000
        NewStaves(st).stdata3 = &H600060
        ' -1 marks a clef or key as not yet set; CopyFirstStaffData gives an unset key the value 8
        ' on staff 1.
        NewStaves(st).stclef = -1
        NewStaves(st).stkey = -1
        NewStaves(st).stname = ""
        NewStaves(st).stabbreviation = ""
        NewStaves(st).stvoice = ""
        NewStaves(st).stid = ID

    End Sub

    ''' <summary>
    ''' Gives each staff after staff 1 of a part the stdata1 and key of the most recent staff 1
    ''' entry, adding the &amp;H1000000 bit to stdata1. This relies on staff 1 of each part coming
    ''' before that part's other staves; entries before any staff 1 get 0 values.
    ''' </summary>
    Private Sub CopyFirstStaffData()
        Dim i, j, k As Integer
        For i = 1 To NewStaves(0).stdata1
            If GetStaffNo(NewStaves(i).stid) = 1 Then
                If NewStaves(i).stkey = -1 Then NewStaves(i).stkey = 8
                j = NewStaves(i).stdata1
                k = NewStaves(i).stkey
            Else
                NewStaves(i).stdata1 = j Or &H1000000
                NewStaves(i).stkey = k
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the text before the first slash, so P1/2 gives P1. An ID with no slash makes
    ''' Substring throw.
    ''' </summary>
    Private Function GetPartID(ByVal ID As String) As Object
        Dim pos As Integer
        pos = ID.IndexOf("/")
        Return ID.Substring(0, pos)
    End Function

    ''' <summary>
    ''' Returns the number after the first slash, so P1/2 gives 2. With no slash, the whole ID is
    ''' passed to Val.
    ''' </summary>
    Private Function GetStaffNo(ByVal ID As String) As Object
        Dim pos As Integer
        pos = ID.IndexOf("/")
        Return Val(ID.Substring(pos + 1))
    End Function
    ''' <summary>
    ''' Builds part id, slash, staff number, with a staff of 0 becoming 1. Str puts a leading space
    ''' before non-negative numbers, which Substring(1) drops, so P1/1 with 2 gives P1/2.
    ''' </summary>
    Private Function GetStaveID(ByVal ID, ByVal s) As Object


        If s = 0 Then s = 1
        Return GetPartID(ID) & "/" & Str(s).Substring(1)

    End Function

    ''' <summary>
    ''' Any sign and line combination not listed returns 0.
    ''' </summary>
    Private Function DecodeClef(ByVal sign) As Object

        Select Case sign

            Case "G2"
                Return 1
            Case "C3"
                Return 2
            Case "G2-1"
                Return 3
            Case "C4"
                Return 4
            Case "F4"
                Return 5
            Case "percussion"
                Return 6
            Case "C1"
                Return 7
            Case "C2"
                Return 8
            Case "C6"
                Return 9

        End Select

        Return 0


    End Function

    ''' <summary>
    ''' Builds the note code: bits 0 to 2 hold the note value, bits 3 and 4 the dot count, bit 5 a
    ''' tuplet flag, and actual and normal note counts start at bits 8 and 12. A dotted eighth in a
    ''' 3-in-2 tuplet gives 3, then 3 Or 8 = &amp;HB, Or &amp;H20 = &amp;H2B, Or &amp;H300 Or
    ''' &amp;H2000 = &amp;H232B.
    ''' </summary>
    Private Function DecodeNoteType() As Object ' Converts the particular note type to RhapsSpeak note code

        Dim thistype As Integer

        ' Unrecognised types, including the none set at note start, stay at 4.
        thistype = 4 ' default to crotchet (quarter note)

        Select Case XMLtype
            Case "64th"
                thistype = 0
            Case "32nd"
                thistype = 1
            Case "16th"
                thistype = 2
            Case "eighth"
                thistype = 3
            Case "quarter"
                thistype = 4
            Case "half"
                thistype = 5

            Case "whole"
                thistype = 6
            Case "breve", "long"
                thistype = 7

        End Select

        ' And 3 keeps only two bits, so a count of 4 dots stores 0.
        thistype = thistype Or ((XMLdots And 3) << 3)

        If XMLaplet > 0 Then thistype = thistype Or &H20

        thistype = thistype Or (XMLaplet << 8) Or (XMLbplet << 12)

        Return thistype

    End Function

    ''' <summary>
    ''' Packs the articulation into the low bits, then sets &amp;H800 for arpeggio, &amp;H10000 for
    ''' stem down, &amp;H20000 for a tie start and &amp;H40000 for an open slur; &amp;H40000000 is
    ''' always set. Staccato, stem down and tie start give &amp;H40030001.
    ''' </summary>
    Private Function DecodeNoteFlags() As Object
        Dim theseflags As Integer
        theseflags = 0
        Select Case XMLaccent
            Case "staccato"
                theseflags = 1
            Case "spiccato"
                theseflags = 2
            Case "tenuto"
                theseflags = 3
            Case "accent"
                theseflags = 4
            Case "stress"
                theseflags = 5
            Case "strong-accent"
                theseflags = 6
        End Select
        If XMLarpeggiate Then theseflags = theseflags Or &H800
        If XMLstem = "down" Then theseflags = theseflags Or &H10000
        If XMLtie = "start" Then theseflags = theseflags Or &H20000
        If XMLslur = "start" Then theseflags = theseflags Or &H40000
        theseflags = theseflags Or &H40000000
        Return theseflags
    End Function

    ''' <summary>
    ''' Turns step and octave into a staff position counted from C4, shifted by the offset for the
    ''' stave's clef, and stores the accidental code from bit 8 upward. Steps run from C = 0 to B =
    ''' 6; A and B come out negative and wrap by 7, so A gives -2, then 5.
    ''' </summary>
    Private Function DecodePitch(ByVal st) As Object


        Dim thispitch, pitchacc As Integer

        thispitch = Asc(XMLstep) - Asc("C")
        If thispitch < 0 Then thispitch += 7

        ' Results above 6 fall back to 0, the same as C.
        If thispitch > 6 Then thispitch = 0
        ' Each octave adds 7, and octave 4 cancels the -28, so E5 gives 2 + 35 - 28 = 9 before the
        ' clef offset. Only the low byte of the clef code selects the offset.
        thispitch = thispitch + 7 * Val(XMLoctave) - 28 + ClefOffset(clef(st) And &HFF)

        pitchacc = 0
        Select Case XMLaccidental
            Case "sharp"
                pitchacc = 1
            Case "natural"
                pitchacc = 3
            Case "flat"
                pitchacc = 2

            Case "double-sharp", "sharp-sharp"
                pitchacc = 4
            Case "flat-flat"
                pitchacc = 5
            Case "natural-sharp"
                pitchacc = 6
            Case "natural-flat"
                pitchacc = 7

        End Select

        ' Leaving aside the clef offset, B flat in octave 4 gives 6 Or &H200 = &H206.
        Return thispitch Or (pitchacc << 8)


    End Function
End Class
