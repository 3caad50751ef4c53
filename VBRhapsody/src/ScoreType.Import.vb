' Imports MIDI event data and MusicXML files into the score, starting each time from an empty
' default score. The MIDI path walks the time-ordered MeventData list twice. The first walk builds
' the shared stave-0 timeline of bars, tempos and time signatures. The second walk writes rests,
' chords, key signatures and voice changes into each stave through the per-stave slot pointers in
' aptr. The XML path copies the file from its <score root onward into a temporary file and reads
' it twice: once recursively to build the staves and their settings, then again to enter the
' music. Both paths end with TidyScore and ResetUndoBuffer.
Option Strict Off
Option Explicit On

Partial Public Class ScoreType

    'DATA ITEMS...

    'MIDI ...
    Public Sub LoadMidiData(ByVal format As Integer, ByVal nevents As Integer, ByVal firstbarsonly As Boolean, ByVal annacrucis As Integer)
        ' MeventData is used as a linked list that starts at index 0 and is chained through ptr in
        ' time order. The entry whose ptr is negative ends the list and is never processed itself.
        ' With firstbarsonly set, each pass stops after about 200 events. Event times are compared
        ' with GetThisBeat, so they share the slot beat units, in which a bar of beats/beattype
        ' spans 384*beats\beattype.
        Dim thistime, nsstime() As Integer
        Dim note, thisnote As Integer
        Dim i, j, k, n As Integer
        Dim evptr, eventcount As Integer
        Dim lasttime As Integer
        Dim output As String

        ' Undo recording stays off for every insert below and is turned back on only after
        ' ResetUndoBuffer.
        IgnoreUNDO = True
        ReadDefaultScore(My.Resources.Empty)
        AddStaves(True, False)
        InitializeScore()

        n = 0
        output = ""
        lasttime = 0
        eventcount = 0
        MDIWindow.ProgressBar1.Show()
        MDIWindow.ProgressBar1.Value = 0

        ' nsstime(j) is the time up to which stave j has been filled with notes or rests.
        ' pendingprogram(j) holds a program change waiting for stave j's next note, with zero
        ' meaning none. Both are indexed from 1 to NewStaves(0).stdata1, the same bound as the
        ' stave loop below.
        ReDim nsstime(NewStaves(0).stdata1)
        Dim pendingprogram(NewStaves(0).stdata1) As Integer
        n = 0
        ' aptr(0) walks the stave-0 timeline. barbeat is where the next bar appended by GotoBeat
        ' begins, and microbeats is the current bar length, 384 for 4/4.
        aptr(0) = NextSlot(4)
        barbeat = 0 'try this for now!
        microbeats = 384

        ' First pass: only stave-0 events are handled, so that bars, tempos and time signatures
        ' exist before any notes are placed.
        Do Until (MeventData(n).ptr < 0 Or (firstbarsonly = True And eventcount > 200))

            MDIWindow.ProgressBar1.Value = CInt((100 * eventcount) / nevents)
            eventcount = eventcount + 1

            Application.DoEvents()

            If MeventData(n).stave = 0 Then

                ' The upper nibble of the low byte selects the event kind, and the payload sits
                ' from bit 8 upward.
                Select Case (MeventData(n).data And &HF0S)
                    Case &H10S ' TEMPO
                        GotoBeat(aptr(0), MeventData(n).time)
                        InsertTempVolExp("At", "TP", aptr(0), (MeventData(n).data >> 8) And &HFFFS, 0, False, False)
                    Case &H20S ' TIMESIG
                        GotoBeat(aptr(0), MeventData(n).time)
                        Dim newtimesig(1) As Integer
                        newtimesig(0) = (MeventData(n).data >> 8) And &HFFS   ' beats per measure
                        newtimesig(1) = (MeventData(n).data >> 16) And &HFFS  ' beat type (1/2/4/8...)
                        ' If the current slot has no room for a time signature, it goes after the
                        ' slot instead.
                        If ScanSlotForSpaceToAddTimesig(aptr(0)) Then
                            InsertTimesig("At", newtimesig, aptr(0))
                        Else
                            InsertTimesig("After", newtimesig, aptr(0))
                        End If
                        ' Later bars appended by GotoBeat use this length: 3/4 gives 384*3\4 =
                        ' 288, 6/8 also gives 288, and 2/2 gives 384.
                        microbeats = (384 * newtimesig(0)) \ newtimesig(1)
                    Case Else
                End Select

            End If

            lasttime = MeventData(n).time

            n = MeventData(n).ptr  ' extract events in time order rather than data order
        Loop

        ' The timeline is extended to the last event's time and closed with bar type 3, so every
        ' note time has slots to land on.
        GotoBeat(aptr(0), lasttime)
        InsertOtherBar("At", 3, aptr(0))
        PutNibble(aptr(0) + 2, 1, microbeats)  'an excessive "slot" barbeat

        If (annacrucis > 0) Then InsertAnnacrucis(annacrucis)
        ' Each stave starts at the slot just before the first one that holds no clef, key or time
        ' signature, so notes land after the opening signatures.
        i = NextSlot(4)
        Do Until ScanSlotForClefKeyTimesig(i) = ""
            i = NextSlot(i)
        Loop
        i = PreviousSlot(i)
        For j = 1 To NewStaves(0).stdata1
            aptr(j) = i
            nsstime(j) = annacrucis
            pendingprogram(j) = 0
            ScanScoreUpto(aptr(j), j, True)
        Next

        'put all CHORD notes in order...
        n = 0
        eventcount = 0
        ' Second pass over the same list. Note-ons already merged into a chord had their stave set
        ' to 0, so they fail the cst > 0 test and are skipped.
        Do Until (MeventData(n).ptr < 0 Or (firstbarsonly = True And eventcount > 200))

            MDIWindow.ProgressBar1.Value = CInt((100 * eventcount) / nevents)
            eventcount = eventcount + 1

            Application.DoEvents()

            cst = MeventData(n).stave
            If cst > 0 Then
                Select Case (MeventData(n).data And &HF0S)

                    Case &H90S ' NOTE
                        thistime = MeventData(n).time

                        ' The gap since the stave was last filled becomes rests. A note that
                        ' starts before the previous one's recorded end gives a non-positive
                        ' length and no rest.
                        InsertRests((thistime - nsstime(cst)), aptr(cst), cst)

                        nsstime(cst) = thistime
                        ' The pitch comes from bits 8-14. The cluster stores pitches in bits
                        ' 24-30, so pitch 60 becomes 60<<24, and the largest, 127<<24, still fits
                        ' a positive Integer.
                        note = (MeventData(n).data And &H7F00S)
                        cluster(0) = 0 ' (duration)
                        cluster(1) = Integer.MinValue ' (data16) = no dynamic, rest/notehead, no dot, etc
                        cluster(2) = 1 ' (mcount) 	-	number of mnotes to follow
                        cluster(3) = (note << 16)

                        ' Gathers every other note-on at this same time on this stave into the
                        ' chord. When the loop ends, evptr points at the first event with a later
                        ' time.
                        evptr = MeventData(n).ptr
                        Do Until (MeventData(evptr).time <> thistime)
                            If MeventData(evptr).time = thistime And MeventData(evptr).stave = cst And (MeventData(evptr).data And &HF0S) = &H90S Then
                                thisnote = (MeventData(evptr).data And &H7F00S) << 16
                                MeventData(evptr).stave = 0
                                ' Insertion keeps cluster(3..) ascending. With 64 held and 60
                                ' added, 64 is swapped out at k=1 and then written to the new last
                                ' place, giving 60, 64.
                                For k = 1 To cluster(2)
                                    If cluster(k + 2) > thisnote Then
                                        j = cluster(k + 2)
                                        cluster(k + 2) = thisnote
                                        thisnote = j
                                    End If
                                Next k
                                ' After the For loop, k is cluster(2)+1, so the largest pitch goes
                                ' into the new last element.
                                cluster(k + 2) = thisnote
                                cluster(2) = cluster(2) + 1
                            End If
                            evptr = MeventData(evptr).ptr
                        Loop


                        ' note lengths SHOULD be simply differences between note on and note off ... 

                        Dim notelength, gaptonext As Integer
                        notelength = 0
                        gaptonext = 0
                        ' Scans forward until the next note-on on this stave. notelength keeps the
                        ' last matching note-off seen, and gaptonext is the gap to that next
                        ' note-on. Both stay 0 if the list ends first.
                        Do Until (MeventData(evptr).ptr < 0 Or gaptonext <> 0)
                            ' Matches a note-off (status &H80) only for the pitch of the event
                            ' that started this chord, not for the chord's other members.
                            If (MeventData(evptr).stave = cst And (MeventData(evptr).data And &H7FF0S) = (note Or &H80S)) Then
                                notelength = MeventData(evptr).time - MeventData(n).time
                            End If
                            If (MeventData(evptr).stave = cst And (MeventData(evptr).data And &HF0S) = &H90S) Then
                                gaptonext = MeventData(evptr).time - MeventData(n).time
                            End If
                            evptr = MeventData(evptr).ptr
                        Loop

                        ' Example with a gap of 96: if no note-off was found, the length becomes
                        ' 96. A note-off at 40 (at most half) keeps 40, leaving a later 56 rest.
                        ' One at 60 (up to 72, three quarters) is stretched to 96 and sets
                        ' cluster(1)'s low five bits to 1. One at 90 becomes 96. With no later
                        ' note-on, any note-off length found is kept.
                        Select Case True

                            Case gaptonext = 0
                            Case notelength = 0
                                notelength = gaptonext
                            Case notelength <= gaptonext >> 1
                            Case notelength <= (gaptonext >> 1) + (gaptonext >> 2)
                                notelength = gaptonext
                                cluster(1) = (cluster(1) And &HFFFFFFE0) Or 1
                            Case Else
                                notelength = gaptonext
                        End Select

                        ' If no length was found, cluster(0) stays 0 and nsstime stays at the
                        ' note's start, so the whole gap to the next note becomes rest.
                        If notelength > 0 Then
                            cluster(0) = notelength
                            nsstime(cst) = MeventData(n).time + notelength
                        End If

                        ' Insert_cluster returns the new slot, or 0 on failure. On 0, aptr stays
                        ' put and cluster(0) is zeroed so the loop below does nothing.
                        i = Insert_cluster("Next", aptr(cst), cst, cluster, False)
                        If i > 0 Then
                            aptr(cst) = i
                        Else
                            cluster(0) = 0
                        End If
                        ' A program change seen since the previous note is attached at this chord
                        ' and then cleared. A pending value of zero never produces a voice change.
                        If pendingprogram(cst) <> 0 Then InsertVoiceChange("At", aptr(cst), pendingprogram(cst), "")
                        pendingprogram(cst) = 0

                        ' This loop never changes cluster(0) itself, so it ends only once
                        ' Insert_cluster has brought it to zero or below.
                        Do Until cluster(0) <= 0
                            i = Insert_cluster("Next", aptr(cst), cst, cluster, False)
                        Loop

                    Case &HB0S ' CONTROL
                    Case &HC0S
                        ' Only the low byte of the pending value is replaced. Nothing is inserted
                        ' until this stave's next note.
                        pendingprogram(cst) = (pendingprogram(cst) And &HFFFFFF00) Or (MeventData(n).data >> 8)
                    Case &H30S
                        ' Searches forward from the stave's current slot for the first slot with
                        ' room for a key signature.
                        i = aptr(cst)
                        Do While ScanSlotForSpaceToAddKeysig(i, cst) = False
                            i = NextSlot(i)
                        Loop
                        InsertKeySig("At", MeventData(n).data >> 8, i, False)
                    Case Else
                End Select

            End If

            n = MeventData(n).ptr ' extract events in time order rather than data order
        Loop

        'tidy-up score ...

        TidyScore()
        ResetUndoBuffer()
        IgnoreUNDO = False
        MDIWindow.ProgressBar1.Hide()

    End Sub

    ''' <summary>
    ''' Fills restlength units with rests on stave st, moving slptr (by reference) onto each
    ''' inserted rest so the caller's stave pointer advances. The loop never lowers restlength
    ''' itself, so it ends when insert_rest lowers it or returns 0. A zero or negative length
    ''' inserts nothing.
    ''' </summary>
    Private Sub InsertRests(ByVal restlength As Object, ByRef slptr As Object, ByVal st As Object)

        Dim i As Integer

        Do While restlength > 0
            i = insert_rest("Next", False, restlength, slptr, st, 0, False, True)
            If i = 0 Then Exit Sub
            slptr = i
        Loop

    End Sub

    ''' <summary>
    ''' Moves ptr forward until GetThisBeat(ptr) exceeds beat. Past the end of the score it appends
    ''' full bars of microbeats flagged &amp;H8001 while at least a bar separates beat from barbeat.
    ''' It then appends one slot for the remainder and returns. For example, with microbeats 384,
    ''' barbeat 0 and beat 900, it adds bars ending at 384 and 768, then a 132 slot.
    ''' </summary>
    Private Sub GotoBeat(ByRef ptr As Object, ByVal beat As Object, Optional ByVal st As Object = 0)

        Dim testbeat As Integer

        testbeat = GetThisBeat(ptr)
        Do While testbeat <= beat

            ptr = NextSlot(ptr)
            If EndOfScore(ptr) Then
                If (beat - barbeat) >= microbeats Then
                    InsertSlot(ptr, &H8001, microbeats)
                    barbeat = barbeat + microbeats
                Else
                    InsertSlot(ptr, 0, beat - barbeat)
                    Exit Sub
                End If
            End If

            testbeat = GetThisBeat(ptr)
        Loop

    End Sub

    ''' <summary>
    ''' Moves the shared cursor cptr forward until EndOfScore is true.
    ''' </summary>
    Private Sub GotoEnd()

        Do Until EndOfScore(cptr)
            cptr = NextSlot(cptr)
        Loop

    End Sub

    'XML ...
    Public Sub loadXMLfile(ByVal filename As String)
        ' Only lines from the first one beginning with "<score" are copied to the temp file, so
        ' the reader starts at the root element without the lines before it.
        Dim tempfile As String
        Dim sr As System.IO.StreamReader
        Dim sw As System.IO.StreamWriter
        Dim line As String
        Dim filter As Boolean
        Dim output As String

        output = ""
        ReadDefaultScore(My.Resources.Empty)
        tempfile = System.IO.Path.GetTempFileName()

        sr = New System.IO.StreamReader(filename)
        sw = New System.IO.StreamWriter(tempfile)
        filter = False
        Do While sr.EndOfStream = False
            line = sr.ReadLine()
            If line.StartsWith("<score") = True Then filter = True
            If filter Then sw.WriteLine(line)
        Loop
        sr.Dispose()
        sw.Dispose()

        XMLReader = New Xml.XmlTextReader(tempfile)
        XMLReader.WhitespaceHandling = Xml.WhitespaceHandling.None

        ' Cleared before the first pass, which rebuilds the stave list through NewStave.
        NewStaves(0).stdata1 = 0
        XMLfirstpart = True

        ' First pass: the ReadXmlStaveElement recursion gathers staves and their settings only.
        ' The music is read in the second pass, once all staves exist.
        Do Until XMLReader.EOF
            XMLReader.Read()
            Select Case XMLReader.NodeType
                Case Xml.XmlNodeType.XmlDeclaration
                Case Xml.XmlNodeType.Element
                    ReadXmlStaveElement()
            End Select
        Loop

        ' The time signature gathered from the first part goes in before the end of the score. The
        ' reader's final line number is kept in XMLlines.
        CopyFirstStaffData()
        'copy/add staves and scan score up to insert timesig at the end...
        cst = 0
        AddStaves(True, False)
        InsertTimesig("Before", XMLts, EndOfScore())
        XMLlines = XMLReader.LineNumber
        MDIWindow.ProgressBar1.Show()
        Application.DoEvents()

        'read XML again to copy clef data stored...
        XMLReader.Close()
        ' A fresh reader is opened because XmlTextReader reads forward only. clef and the XML text
        ' buffers are reset so the music pass starts clean.
        XMLReader = New Xml.XmlTextReader(tempfile)

        For i As Integer = 1 To SCD(7)
            clef(i) = 1
        Next

        XMLfirstpart = True
        XMLdynamic = ""
        XMLtext = ""

        Do Until XMLReader.EOF
            XMLReader.Read()
            Select Case XMLReader.NodeType
                Case Xml.XmlNodeType.XmlDeclaration
                Case Xml.XmlNodeType.Element
                    ReadXmlMusicElement()
            End Select
        Loop

        'tidy-up score ...
        XMLReader.Close()
        RemoveLastBarline()

        MDIWindow.ProgressBar1.Hide()
        TidyScore()
        ResetUndoBuffer()

        System.IO.File.Delete(tempfile)

    End Sub

    ''' <summary>
    ''' Handles one element and, by recursion, everything inside it, returning after its own end
    ''' tag. Node(d) names the open element at depth d, and each call clears its own entry on exit.
    ''' At an end tag the deeper entries are therefore empty, and Node(1..d) spell the path, e.g.
    ''' part/measure/attributes/key/fifths. XMLvalue holds the last text read, which is the content
    ''' of the element just closed.
    ''' </summary>
    Private Sub ReadXmlStaveElement()

        Dim j, k, m, n As Integer
        Dim isempty As Boolean

        Node(XMLReader.Depth) = XMLReader.Name
        isempty = XMLReader.IsEmptyElement

        Select Case XMLReader.Name

            Case "score-part"
                ' A part's first stave is identified by the part id followed by "/1".
                StaveID = XMLReader.GetAttribute("id") & "/1"
                NewStave(0, StaveID, False)

            Case "part"
                StaveID = XMLReader.GetAttribute("id") & "/1"
                XMLmeasures = 0
                XMLstart = True

            Case "measure"
                ' An implicit="yes" measure is counted only when it is the first of its part. A
                ' missing attribute compares as not equal to "yes", so the measure counts.
                If ((XMLReader.GetAttribute("implicit") <> "yes") = True) Or XMLstart = True Then
                    XMLmeasures = XMLmeasures + 1
                End If
                XMLstart = False

            Case "clef"
                ' The clef's number attribute selects which stave of the part the following clef
                ' data updates.
                StaveID = GetStaveID(StaveID, XMLReader.GetAttribute("number"))

        End Select

        ' An empty element has no end tag, so the loop below would run on into the next sibling;
        ' the call returns at once instead.
        If isempty = True Then Node(XMLReader.Depth) = "" : Exit Sub

        Do
            XMLReader.Read()

            Select Case XMLReader.NodeType
                Case Xml.XmlNodeType.Element
                    ReadXmlStaveElement()
                Case Xml.XmlNodeType.Text
                    XMLvalue = XMLReader.Value
                Case Xml.XmlNodeType.EndElement
                    ' An end tag that does not match the element open at its depth stops the
                    ' import with an exception.
                    If XMLReader.Name <> Node(XMLReader.Depth) Then
                        Throw New Exception("Badly formed XML")
                    End If
                    If XMLReader.Name = Node(XMLReader.Depth) Then
                        Select Case Node(1)
                            Case "part"
                                Select Case Node(2)
                                    Case "measure"
                                        Select Case Node(3)
                                            Case "attributes"
                                                Select Case Node(4)
                                                    Case "key"
                                                        ' Only the first key per stave is kept, while stkey
                                                        ' is still -1. Fifths is stored offset by 8, so -3
                                                        ' gives 5 and 2 gives 10.
                                                        If Node(5) = "fifths" Then
                                                            m = GetStaveNo(StaveID)
                                                            If NewStaves(m).stkey = -1 Then
                                                                NewStaves(m).stkey = Val(XMLvalue) + 8
                                                            End If
                                                        End If
                                                    Case "time"
                                                        ' no staves simply set default timesig...
                                                        If XMLfirstpart Then
                                                            ' The time signature is read only in the first part;
                                                            ' XMLfirstpart is cleared when that part closes.
                                                            Select Case Node(5)
                                                                Case "beats"
                                                                    XMLts(0) = Val(XMLvalue)
                                                                Case "beat-type"
                                                                    XMLts(1) = Val(XMLvalue)
                                                            End Select
                                                        End If
                                                    Case "clef"
                                                        ' Sign, line and octave change are joined as they
                                                        ' close, so G, 2 and -1 give "G2-1". The clef's own
                                                        ' end tag, where Node(5) is empty, decodes the
                                                        ' result for the first clef of each stave only.
                                                        Select Case Node(5)
                                                            Case "sign"
                                                                XMLclef = XMLvalue
                                                            Case "line"
                                                                XMLclef = XMLclef & XMLvalue
                                                            Case "clef-octave-change"
                                                                XMLclef = XMLclef & XMLvalue
                                                            Case ""
                                                                k = GetStaveNo(StaveID)
                                                                If NewStaves(k).stclef = -1 Then
                                                                    NewStaves(k).stclef = DecodeClef(XMLclef)
                                                                End If
                                                        End Select
                                                    Case "staves"
                                                        ' A part with n staves gains n-1 more, created from
                                                        ' n down to 2 at the position after the part's
                                                        ' current stave.
                                                        n = Val(XMLvalue)
                                                        Do While n > 1
                                                            NewStave(GetStaveNo(StaveID) + 1, GetStaveID(StaveID, n), True)
                                                            n = n - 1
                                                        Loop

                                                        'includes interval and diatonic data
                                                    Case "transpose"
                                                        ' The chromatic interval is stored biased by 64 in
                                                        ' bits 8-14 of stdata1, which the mask clears first,
                                                        ' so -2 is stored as 62.
                                                        If Node(5) = "chromatic" Then
                                                            'interval
                                                            k = GetStaveNo(StaveID)
                                                            NewStaves(k).stdata1 = NewStaves(k).stdata1 And &HFFFF80FF
                                                            NewStaves(k).stdata1 = NewStaves(k).stdata1 Or ((XMLvalue + &H40S) << 8)
                                                        End If
                                                    Case "divisions"
                                                End Select
                                        End Select
                                    Case ""
                                        ' An empty Node(2) means the part element itself has
                                        ' closed, so only the first part sets the default time
                                        ' signature.
                                        XMLfirstpart = False
                                End Select
                            Case "part-list"
                                Select Case Node(2)
                                    Case "score-part"
                                        j = GetStaveNo(StaveID)
                                        Select Case Node(3)
                                            Case "part-name"
                                                NewStaves(j).stname = XMLvalue
                                            Case "midi-instrument"
                                                Select Case Node(4)
                                                    Case "midi-channel"
                                                        ' &HFFF0S is a Short equal to -16, so widened to
                                                        ' Integer it keeps every bit but the low four.
                                                        ' &HFF80S below likewise clears only the low seven
                                                        ' bits. MusicXML numbers channels 1-16; the nibble
                                                        ' is the 0-based channel SoundNote sends on.
                                                        NewStaves(j).stdata1 = (NewStaves(j).stdata1 And &HFFF0S) Or ((XMLvalue - 1) And &HF)
                                                    Case "midi-program"
                                                        ' The low seven bits of stdata2 are replaced with
                                                        ' the program number as written in the file.
                                                        NewStaves(j).stdata2 = (NewStaves(j).stdata2 And &HFF80S) Or XMLvalue
                                                End Select
                                        End Select
                                End Select
                            Case "work"
                            Case "identification"
                            Case "movement-number"
                            Case "movement-title"
                        End Select
                        Node(XMLReader.Depth) = ""
                        Exit Sub
                    End If
            End Select

        Loop
    End Sub

End Class
