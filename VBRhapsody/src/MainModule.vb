' Holds the program-wide shared state of a music notation editor: score and canvas arrays, MIDI
' device and instrument tables, printer fonts, a per-character symbol table, and lookup arrays of
' glyph codes and parameters. Helpers convert between note names and MIDI note numbers, clamp
' values, fill the guitar chord tables from an embedded resource and build the header dialog's
' radio buttons. LoadMidiSetupData scans the MIDI folder into MIDIInstrument and then calls
' LoadMIDISettings. LoadMIDISettings matches saved names against MIDIInDevice, MIDIOutDevice and
' MIDIInstrument, so the device arrays and counts must be filled before it runs or every lookup
' gives 0. FindMIDIDevice and FindMIDIInstrument then decode a stave data word through the
' resulting maps: its top four bits pick one of four ports and its low four bits one of 16
' channels.
Imports System.IO

Module MainModule

    Public IGNORE_EVENTS As Boolean

    Public Registered As Boolean = False
    Public Version As String = "Version: 5.24"
    ''' <summary>
    ''' Built when the module initialises, so it follows the folder the executable was started from.
    ''' </summary>
    Public Helpfile As String = Application.StartupPath & "\VBRhapsody Help.chm"

    Public Score() As ScoreType
    Public CScNo As Integer = 0
    Public PScNo As Integer = 0
    Public Canvas() As CanvasType
    Public Nscores, Ncanvases As Integer

    Public Maxstaves As Integer = 60
    Public Maxformats As Integer = 20

    ''' <summary>
    ''' Indices 0 to 64, so 65 entries, set independently of Maxstaves.
    ''' </summary>
    Public NewStaves(64) As StaveData

    Public AcceptMIDI As Boolean = False
    Public BlockMIDI As Boolean = False
    Public IgnoreUNDO As Boolean = False
    Public PlaySoloStave As Integer = 0

    Public MIDIInDevice() As MidiInputPort
    Public MIDIInDevices As Integer
    Public MIDIOutDevice() As MIDIOutputPort
    Public MIDIOutDevices As Integer
    ''' <summary>
    ''' One entry per port, index 0 to 3. Each value is an index into MIDIOutDevice, which the
    ''' lookups below search from 1 upward, and LoadMIDISettings writes 0 where no device label
    ''' matches.
    ''' </summary>
    Public MIDIDeviceMap() As Integer = {1, 1, 1, 1} 'Port1 - Port4 associated with output device 1, 1, 1, 1
    Public MIDIInDeviceNo As Integer = 1
    Public MIDIInstrument() As MIDIInstrumentType
    Public NumInstruments As Integer
    ''' <summary>
    ''' Four ports by 16 channels. Each value indexes MIDIInstrument, where 0 is the "No device
    ''' allocated" entry that LoadMidiSetupData creates and that unmatched names fall back to.
    ''' </summary>
    Public MIDIInstrumentMap(3, 15) As Integer
    Public StalkMode As String = "Up"

    Public MIDIfolder As String = ""
    Public VBRfolder As String = ""

    Public maxpfonts As Integer = 23
    ''' <summary>
    ''' Both arrays are sized from maxpfonts as it stands when the module initialises (24 entries, 0
    ''' to 23), and changing maxpfonts later does not resize them. setfonts fills them, each font
    ''' with a one-letter style code.
    ''' </summary>
    Public pfont(maxpfonts) As Font, pfontstyle(maxpfonts) As String
    ''' <summary>
    ''' Entries 0 to 260, filled by setsymbols: 0 to 255 by character code, 256 to 260 as extra
    ''' entries.
    ''' </summary>
    Public symbols(260) As Symbol

    Public HardcopyOffset As Integer

    Public stalktype() As Integer = {92, 92, 92, 92, 92, 92, 0, 0, 124, 124, 124, 124, 124, 124, 0, 0}
    Public tailtype() As Integer = {131, 132, 107, 106, 92, 92, 0, 0, 134, 133, 75, 74, 124, 124, 0, 0}
    Public headtype(,) As Integer = {{246, 246, 246, 246, 246, 250, 119, 87}, _
                                     {245, 245, 245, 245, 245, 249, 119, 87}, _
                                     {192, 192, 192, 192, 192, 192, 192, 192}, _
                                     {226, 226, 226, 226, 226, 225, 252, 87}, _
                                     {225, 225, 225, 225, 225, 225, 225, 225}, _
                                     {0, 0, 0, 0, 0, 0, 0, 0}, _
                                     {246, 246, 246, 246, 246, 246, 246, 246}}
    ''' <summary>
    ''' These rest codes are exactly the entries that setsymbols gives individual Y values in the
    ''' block starting with symbols(244).
    ''' </summary>
    Public resttype() As Integer = {244, 168, 197, 228, 206, 238, 183, 208, 149, 150, 151}
    Public acctype() As Integer = {0, 35, 98, 110, 220, 186, 247, 248}
    Public accenttype() As Integer = {0, 46, 174, 45, 62, 94, 83, 90, 138, 139, 190, 0, 138, 139, 190, 0, _
                                      217, 96, 109, 181, 77, 216, 84, 213, 201}
    Public dottype() As Integer = {0, 135, 136, 137}
    ''' <summary>
    ''' These codes recur in Group2Symbols, and several get individual entries in setsymbols.
    ''' </summary>
    Public [dynamic]() As Integer = {184, 185, 112, 80, 70, 102, 196, 236}

    ''' <summary>
    ''' dynamictext and dynamicoffset are parallel, 16 entries each. Entry i of one goes with entry
    ''' i of the other, so they must be edited together.
    ''' </summary>
    Public dynamictext() As String = {"Tacet", "ppp", "ppp+", "pp", "pp+", "p", "p+", _
                                  "mp", "mp+", "mf", "mf+", "f", "f+", "ff", "ff+", "fff"}
    Public dynamicoffset() As Integer = {32, 48, 48, 24, 24, 8, 8, 32, 32, 32, 32, 0, 0, 16, 16, 32}

    ''' <summary>
    ''' In directiveS and globaltypeS the letter after each backslash is one of the style codes
    ''' setfonts puts in pfontstyle (I, B, n, M). Empty entries hold their positions so the other
    ''' entries keep their indices.
    ''' </summary>
    Public directiveS() As String = {"\Icresc.", "\Idecresc.", "\Idim.", "", "\Baccel.", "\Brit.", _
                                    "\Brall.", "", "\npizz.", "\narco"}
    Public globaltypeS() As String = {"", "", "\M%", "\MÞ", "\ID.C.", "\ID.C. al fine", "\ID.S.", _
                                     "\ID.S. al fine", "\IFine", "\MÞ\I   Coda"}
    ''' <summary>
    ''' Each GroupN Symbols array has a GroupN Paras array of the same length (31, 23, 27, 18 and 20
    ''' entries), and entry i of one belongs to entry i of the other. Add or remove entries in both
    ''' at once.
    ''' </summary>
    Public Group1Symbols() As Integer = {239, 82, 88, 69, 81, 72, 119, 87, 244, 168, 197, 228, 206, 238, 183, 208, _
                                         35, 98, 110, 192, 186, 247, 248, 78, 205, 135, 136, 137, 170, 163, 219}
    Public Group1Paras() As Integer = {16976911, 16976399, 16975887, 16975887, 16975887, 16975887, 16975888, 16975890, _
                                       16908815, 16909327, 16909839, 16975887, 16974863, 16975375, 16975375, 17041426, _
                                       33688591, 33688590, 33688590, 33688591, 33688592, 50269200, 50269200, 16777236, _
                                       16777236, 33688078, 33688078, 33688082, 33556494, 33556494, 33556494}
    Public Group2Symbols() As Integer = {108, 142, 143, 144, 47, 182, 211, 93, 125, 223, 171, 34, 32, 45, 184, 185, _
                                         112, 80, 70, 102, 196, 236, 43}
    Public Group2Paras() As Integer = {17039888, 17039888, 17039888, 17039888, 17104400, 17039888, 16777744, 17039888, _
                                       16777744, 16777744, 17039888, 16973328, 16777744, 16840714, 16841240, 16841234, _
                                       16841228, 16841234, 16841234, 16841228, 16841232, 16841238, 17035790}
    Public Group3Symbols() As Integer = {46, 174, 45, 62, 94, 83, 90, 85, 117, 44, 179, 178, 111, 212, 161, 253, _
                                         254, 215, 255, 152, 153, 154, 155, 156, 157, 158, 159}
    Public Group3Paras() As Integer = {33622028, 33622028, 33556492, 50268174, 50268172, 50268178, 50268182, 50269204, _
                                       50269204, 33690638, 50268174, 33556494, 33556492, 33556502, 33556504, 50268176, _
                                       50268176, 33556498, 50268174, 33556520, 33556520, 33556520, 33556520, 33556504, _
                                       33556504, 33556492, 33556492}
    Public Group4Symbols() As Integer = {217, 96, 109, 181, 77, 216, 84, 213, 201, 59, 103, 127, 128, 235, 138, 139, _
                                         190, 230}
    Public Group4Paras() As Integer = {33622034, 33622034, 33622036, 33622040, 33622035, 33622041, 33622036, 33622036, _
                                       33556494, 33556494, 33818639, 33687567, 33687567, 33556498, 33687567, 33687567, _
                                       33687567, 16908312}
    ''' <summary>
    ''' Group5 lists names instead of codes, but pairs with Group5Paras by position in the same way.
    ''' </summary>
    Public Group5Symbols() As String = {"cresc", "decresc", "dim", "accel", "rit", "rall", "pizz", "arco", "#37", "#222", _
                                        "D.C.", "D.C. al fine", "D.S.", "D.S. al fine", "Fine", "Coda", "#145", "#146", _
                                        "#147", "#148"}
    Public Group5Paras() As Integer = {67243038, 67243048, 67243032, 84020256, 84020244, 84020252, 50465820, 50465820, _
                                       17103380, 16841232, 50465816, 50465852, 50465816, 50465852, 50465818, 50465820, _
                                       33878032, 33878032, 33615888, 33615888}

    Public Structure BalloonData
        Dim x As Integer
        Dim y As Integer
        Dim text As String
    End Structure

    Public Structure StaveData
        Dim stscno As Integer
        Dim stdata1 As Integer
        Dim stdata2 As Integer
        Dim stdata3 As Integer
        Dim stclef As Integer
        Dim stkey As Integer
        Dim stname As String
        Dim stabbreviation As String
        Dim stvoice As String
        Dim stid As String
        Dim stpitchmap() As Integer
    End Structure
    Public STD As StaveData = Nothing

    ''' <summary>
    ''' Twelve by twelve tables filled by LoadGuitarChords. The second index is the block in the
    ''' resource text and the first is the line within that block.
    ''' </summary>
    Public GuitarChords(11, 11) As Integer
    Public GuitarChordNames(11, 11) As String

    ''' <summary>
    ''' Seven tabs by seven alignment options, created by SetHeaderDialogRadioButtons.
    ''' </summary>
    Public RBC(6, 6) As RadioButton
    Public HeaderFont(8) As Font
    Public HeaderText(8) As String
    Public HeaderPos(8) As Integer

    Public PFC As New System.Drawing.Text.PrivateFontCollection
    ''' <summary>
    ''' Ascending list of preset scale factors.
    ''' </summary>
    Public ViewscaleDefaults() As Double = {0.1875, 0.25, 0.3125, 0.44, 0.5, 0.5625, 0.75, 1.0}

    ''' <summary>
    ''' Turns a MIDI note number into a name plus octave, the inverse of NoteNumber: the pitch class
    ''' is x Mod 12 and the octave is x \ 12. For 61, 61 Mod 12 = 1 gives "C#" and 61 \ 12 = 5, so
    ''' the result is "C#5". Sharps and flats follow the fixed spellings below rather than the key.
    ''' </summary>
    Public Function NoteName(ByVal x) As Object
        Dim n As Object, s As String

        s = ""
        ' Zero and negative numbers give an empty string, so note 0 has no name here.
        If x > 0 Then
            n = x Mod 12
            If n = 0 Then
                s = "C"
            ElseIf n = 1 Then
                s = "C#"
            ElseIf n = 2 Then
                s = "D"
            ElseIf n = 3 Then
                s = "Eb"
            ElseIf n = 4 Then
                s = "E"
            ElseIf n = 5 Then
                s = "F"
            ElseIf n = 6 Then
                s = "F#"
            ElseIf n = 7 Then
                s = "G"
            ElseIf n = 8 Then
                s = "G#"
            ElseIf n = 9 Then
                s = "A"
            ElseIf n = 10 Then
                s = "Bb"
            ElseIf n = 11 Then
                s = "B"
            End If
            ' Str puts a leading space before a non-negative number, which Substring(1) removes,
            ' giving "5" rather than " 5".
            s = s & Str(x \ 12).Substring(1)
        End If
        NoteName = s
    End Function

    ''' <summary>
    ''' Parses a name such as "F#4" into a MIDI note number. The letter and optional accidental give
    ''' the offset within the octave, and the trailing digits give the octave times 12, so "F#4"
    ''' gives 12 * 4 + 6 = 54. Returns -1 when the text is too short, has no octave part, has an
    ''' unknown letter or gives a result over 127.
    ''' </summary>
    Public Function NoteNumber(ByVal name) As Object
        Dim s, t As String
        Dim n As Integer

        If Len(name) < 2 Then ' note name must be at least two chars
            Return -1
        End If

        ' A lower-case "b" in second place is read as a flat, so "Bb3" and "bb3" are both B flat.
        ' A lone "b" note still works because its second character is then a digit.
        If Mid(name, 2, 1) = "#" Or Mid(name, 2, 1) = "b" Then
            s = Mid(name, 1, 2)
            t = Mid(name, 3)
        Else
            s = Mid(name, 1, 1)
            t = Mid(name, 2) ' octave digits
        End If

        If Len(t) = 0 Then
            Return -1
        End If

        ' Val reads the leading number of t and gives 0 when there is none, so text after the note
        ' letter that is not a number counts as octave 0.
        n = 12 * Val(t) ' note number to which we add offset for base note
        Select Case s
            Case "C", "c"
            Case "C#", "c#", "Db", "db"
                n = n + 1
            Case "D", "d"
                n = n + 2
            Case "D#", "d#", "Eb", "eb"
                n = n + 3
            Case "E", "e"
                n = n + 4
            Case "F", "f"
                n = n + 5
            Case "F#", "f#", "Gb", "gb"
                n = n + 6
            Case "G", "g"
                n = n + 7
            Case "G#", "g#", "Ab", "ab"
                n = n + 8
            Case "A", "a"
                n = n + 9
            Case "A#", "a#", "Bb", "bb"
                n = n + 10
            Case "B", "b"
                n = n + 11
            Case Else
                Return -1
        End Select
        ' Keeps the result within the seven-bit MIDI note range.
        If n > 127 Then
            Return -1
        End If
        NoteNumber = n
    End Function

    ''' <summary>
    ''' Clamps x into the range a to b, so limit(5, 0, 3) gives 3. If a is greater than b the result
    ''' is always b, because the upper test runs last.
    ''' </summary>
    Public Function limit(ByVal x As Integer, ByVal a As Integer, ByVal b As Integer)
        If x < a Then x = a
        If x > b Then x = b
        Return x
    End Function

    ''' <summary>
    ''' Reads the gchords resource as text into GuitarChordNames and GuitarChords. The text holds 12
    ''' blocks, each starting at a line containing "#", followed by 12 lines of the form "name,
    ''' hexvalue", one per chord. Each name is taken up to its comma, and each value is prefixed
    ''' with "&amp;H" so Val reads it as hexadecimal.
    ''' </summary>
    Public Sub LoadGuitarChords()
        Dim s As String
        Dim p, q As Integer
        '*** Using Resource file
        Dim RF As String = My.Resources.gchords.ToString()

        p = 0
        For j As Integer = 0 To 11
            ' Finds the next block marker, then moves p to the end of that line so the first chord
            ' line starts just after p.
            p = RF.IndexOf("#", p)
            p = RF.IndexOf(Chr(10), p)
            For i As Integer = 0 To 11
                q = RF.IndexOf(",", p)
                ' The text between p and the comma, with leading spaces removed.
                GuitarChordNames(i, j) = RF.Substring(p + 1, q - p - 1).TrimStart()
                p = q
                q = RF.IndexOf(Chr(10), p)
                ' The length q - p - 2 stops one character short of the line feed, which drops the
                ' carriage return of a CR LF line ending. Lines are expected to end that way, or
                ' the last hex digit would be lost.
                s = "&H" & RF.Substring(p + 1, q - p - 2).TrimStart()
                GuitarChords(i, j) = Val(s)
                p = q + 1
            Next i
        Next j
    End Sub

    ''' <summary>
    ''' Rebuilds MIDIInstrument from the subfolders of the MIDI folder next to the executable, then
    ''' resolves the saved port settings against it. Entry 0 is the "No device allocated" entry.
    ''' Each subfolder becomes entry 1, 2 and so on, in the order GetDirectories returns them, and
    ''' is named after the folder.
    ''' </summary>
    Public Sub LoadMidiSetupData()
        Dim iFileName, DirectoryName As String
        Dim instrument As String
        Dim FS As FileStream
        Dim SR As StreamReader

        Dim ImportFolder As String = Application.StartupPath & "\MIDI"

        NumInstruments = 0
        ' ReDim discards the previous list, so each reload starts again from the single default
        ' entry with NumInstruments = 0.
        ReDim MIDIInstrument(0)
        MIDIInstrument(0) = New MIDIInstrumentType
        MIDIInstrument(0).MIDIinstrumentname = "No device allocated"
        MIDIInstrument(0).tonesfile = ""
        MIDIInstrument(0).keymaps = ""

        Try
            ' Get directory list.
            Dim directories() As String = System.IO.Directory.GetDirectories(ImportFolder)
            ' ReDim Preserve grows the array by one per folder while keeping the earlier entries.
            For Each DirectoryName In directories
                NumInstruments += 1
                ReDim Preserve MIDIInstrument(NumInstruments)
                MIDIInstrument(NumInstruments) = New MIDIInstrumentType
                instrument = System.IO.Path.GetFileName(DirectoryName)
                MIDIInstrument(NumInstruments).MIDIinstrumentname = instrument
                iFileName = DirectoryName & "\Tones.txt"
                ' Tones.txt is read whole into tonesfile. Keymaps.txt is only looked for when
                ' Tones.txt exists, and keymaps stays empty when Keymaps.txt is absent.
                If System.IO.File.Exists(iFileName) Then
                    FS = New FileStream(iFileName, FileMode.Open, FileAccess.Read)
                    SR = New StreamReader(FS)
                    MIDIInstrument(NumInstruments).tonesfile = SR.ReadToEnd()
                    SR.Close()
                    SR.Dispose()
                    FS.Dispose()

                    MIDIInstrument(NumInstruments).keymaps = ""
                    iFileName = DirectoryName & "\Keymaps.txt"
                    If System.IO.File.Exists(iFileName) Then
                        FS = New FileStream(iFileName, FileMode.Open, FileAccess.Read)
                        SR = New StreamReader(FS)
                        MIDIInstrument(NumInstruments).keymaps = SR.ReadToEnd()
                        SR.Close()
                        SR.Dispose()
                        FS.Dispose()
                    End If
                Else
                    ' Without Tones.txt the folder still keeps its entry and name, but tonesfile
                    ' and keymaps are not assigned here.
                    MsgBox("The tones file for device " & instrument & "does not exist")
                End If
            Next
            ' Runs only after all folders are read, because the port settings refer to instruments
            ' by folder name.
            LoadMIDISettings()
        Catch ex As IOException
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the input device and the four output ports from My.Settings. Each port setting is a
    ''' comma-separated list: the output device name, then 16 instrument names for channels 0 to 15,
    ''' with each field followed by a comma, for example "Synth,Piano,Strings,...,". Names are
    ''' turned into indices by device label or folder name, and any name that is not found becomes
    ''' 0.
    ''' </summary>
    Public Sub LoadMIDISettings()
        Dim lastcomma As Integer, comma As Integer, port As Integer, i As Integer
        Dim portconfig As String = ""

        ' Gives 0 when no input port has the saved label.
        MIDIInDeviceNo = GetInputDeviceNumber(My.Settings.InportSettings)

        For port = 0 To 3
            Select Case port
                Case 0 : portconfig = My.Settings.Port1Settings
                Case 1 : portconfig = My.Settings.Port2Settings
                Case 2 : portconfig = My.Settings.Port3Settings
                Case 3 : portconfig = My.Settings.Port4Settings
            End Select

            ' An empty setting leaves that port's device and instrument entries unchanged.
            If portconfig <> "" Then
                ' first string is the MIDI output device name
                lastcomma = 0
                ' InStr is 1-based, so Mid from lastcomma + 1 for comma - lastcomma - 1 characters
                ' is exactly the field between the previous comma and this one. Every field needs
                ' its trailing comma: when InStr finds none it returns 0, and the length passed to
                ' Mid becomes negative, which Mid rejects.
                comma = InStr(lastcomma + 1, portconfig, ",")
                MIDIDeviceMap(port) = GetOutputDeviceNumber(Mid(portconfig, lastcomma + 1, comma - lastcomma - 1))
                lastcomma = comma
                ' next 16 strings are the MIDI instrument names
                For i = 0 To 15
                    comma = InStr(lastcomma + 1, portconfig, ",")
                    MIDIInstrumentMap(port, i) = GetInstrumentNumber(Mid(portconfig, lastcomma + 1, comma - lastcomma - 1))
                    lastcomma = comma
                Next i
            End If
        Next port
    End Sub

    ''' <summary>
    ''' Linear search by Info.Label over entries 1 to MIDIInDevices. The first match wins, 0 means
    ''' none, and entry 0 is never checked.
    ''' </summary>
    Private Function GetInputDeviceNumber(ByVal name)
        Dim i As Integer
        For i = 1 To MIDIInDevices
            If MIDIInDevice(i).Info.Label = name Then Return i
        Next i
        Return 0
    End Function

    ''' <summary>
    ''' Same search as GetInputDeviceNumber, over the output ports.
    ''' </summary>
    Private Function GetOutputDeviceNumber(ByVal name)
        Dim i As Integer
        For i = 1 To MIDIOutDevices
            If MIDIOutDevice(i).Info.Label = name Then Return i
        Next i
        Return 0
    End Function

    ''' <summary>
    ''' The top four bits of stdata select the port. With stdata = &amp;H20000005, stdata &gt;&gt;
    ''' 28 is 2, so the device mapped to port 2 is returned. Only results 0 to 3 fall inside
    ''' MIDIDeviceMap.
    ''' </summary>
    Public Function FindMIDIDevice(ByVal stdata) As MIDIOutputPort
        Return MIDIOutDevice(MIDIDeviceMap(stdata >> 28))
    End Function

    ''' <summary>
    ''' Returns the index of the instrument whose folder name equals name. It returns 0, the "No
    ''' device allocated" entry, when none matches or none were loaded.
    ''' </summary>
    Private Function GetInstrumentNumber(ByVal name)
        Dim i As Integer

        If NumInstruments = 0 Then
            Return 0
        End If
        For i = 1 To NumInstruments
            If MIDIInstrument(i).MIDIinstrumentname = name Then Return i
        Next i
        Return 0
    End Function

    ''' <summary>
    ''' The port comes from the top four bits and the channel from the low four, so stdata =
    ''' &amp;H20000005 reads MIDIInstrumentMap(2, 5).
    ''' </summary>
    Public Function FindMIDIInstrument(ByVal stdata) As MIDIInstrumentType
        Return MIDIInstrument(MIDIInstrumentMap(stdata >> 28, stdata And 15))
    End Function

    ''' <summary>
    ''' Creates the 49 radio buttons of HeadingsDialog: row j is a tab page and column i an
    ''' alignment choice, laid out in one row 64 pixels apart at y = 188. Only the seventh tab uses
    ''' the Top and Bottom choices, placing them on Panel1. On every other tab they are created but
    ''' hidden.
    ''' </summary>
    Public Sub SetHeaderDialogRadioButtons()

        For j As Integer = 0 To 6
            For i As Integer = 0 To 6
                RBC(j, i) = New RadioButton
                Select Case j
                    Case 0 : RBC(j, i).Parent = HeadingsDialog.TabPage1
                    Case 1 : RBC(j, i).Parent = HeadingsDialog.TabPage2
                    Case 2 : RBC(j, i).Parent = HeadingsDialog.TabPage3
                    Case 3 : RBC(j, i).Parent = HeadingsDialog.TabPage4
                    Case 4 : RBC(j, i).Parent = HeadingsDialog.TabPage5
                    Case 5 : RBC(j, i).Parent = HeadingsDialog.TabPage6
                    Case 6
                        ' Radio buttons in one container act as a single group, so putting Top and
                        ' Bottom in Panel1 lets them be chosen apart from the five horizontal
                        ' choices.
                        If (i = 5) Or (i = 6) Then
                            RBC(j, i).Parent = HeadingsDialog.Panel1
                        Else
                            RBC(j, i).Parent = HeadingsDialog.TabPage7
                        End If
                    Case 7 : RBC(j, i).Parent = HeadingsDialog.TabPage8
                End Select
                Select Case i
                    Case 0 : RBC(j, i).Text = "Left"
                    Case 1 : RBC(j, i).Text = "Right"
                    Case 2 : RBC(j, i).Text = "Centred"
                    Case 3 : RBC(j, i).Text = "Inside"
                    Case 4 : RBC(j, i).Text = "Outside"
                    Case 5 : RBC(j, i).Text = "Top"
                    Case 6 : RBC(j, i).Text = "Bottom"
                End Select
                RBC(j, i).Checked = False
                ' Turn on automatic sizing.
                RBC(j, i).AutoSize = True
                ' Set the check positIon.
                If (j = 6) And ((i = 5) Or (i = 6)) Then
                    ' Top lands at x = 12 and Bottom at x = 76, near the top of the panel.
                    RBC(j, i).Location = New System.Drawing.Point(12 + 64 * (i - 5), 16)
                Else
                    RBC(j, i).Location = New System.Drawing.Point(12 + 64 * i, 188)
                End If
                ' The unused Top and Bottom buttons are still created, so every RBC element refers
                ' to a control.
                If (j <> 6) And ((i = 5) Or (i = 6)) Then
                    RBC(j, i).Visible = False
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Fills pfont and pfontstyle with 24 fonts. Entries 0 to 5 and 18 to 19 use RhapsodySymbols, 6
    ''' to 13 use the body text font, and the rest use the sans-serif font. Each upper-case style
    ''' code has a lower-case partner one entry later with the same family and style at a smaller
    ''' point size, for example "N" at 28 and "n" at 20.
    ''' </summary>
    Public Sub setfonts(ByVal bodytextfont As String, ByVal sansseriffont As String)
        pfont(0) = New Font("RhapsodySymbols", 48) : pfontstyle(0) = "M" '*** Parenthesis
        pfont(1) = New Font("RhapsodySymbols", 36) : pfontstyle(1) = "m" '*** Parenthesis
        pfont(2) = New Font("RhapsodySymbols", 27) : pfontstyle(2) = "Z"
        pfont(3) = New Font("RhapsodySymbols", 20) : pfontstyle(3) = "z"
        pfont(4) = New Font("RhapsodySymbols", 16) : pfontstyle(4) = "A"
        pfont(5) = New Font("RhapsodySymbols", 12) : pfontstyle(5) = "a"

        pfont(6) = New Font(bodytextfont, 28) : pfontstyle(6) = "N"
        pfont(7) = New Font(bodytextfont, 20) : pfontstyle(7) = "n"
        pfont(8) = New Font(bodytextfont, 28, FontStyle.Italic) : pfontstyle(8) = "I"
        pfont(9) = New Font(bodytextfont, 20, FontStyle.Italic) : pfontstyle(9) = "i"
        pfont(10) = New Font(bodytextfont, 28, FontStyle.Bold) : pfontstyle(10) = "B"
        pfont(11) = New Font(bodytextfont, 20, FontStyle.Bold) : pfontstyle(11) = "b"
        pfont(12) = New Font(bodytextfont, 32, FontStyle.Bold Or FontStyle.Italic) : pfontstyle(12) = "D"
        pfont(13) = New Font(bodytextfont, 24, FontStyle.Bold Or FontStyle.Italic) : pfontstyle(13) = "d"

        pfont(14) = New Font(sansseriffont, 28) : pfontstyle(14) = "H"
        pfont(15) = New Font(sansseriffont, 20) : pfontstyle(15) = "h"
        pfont(16) = New Font(sansseriffont, 28, FontStyle.Bold) : pfontstyle(16) = "G"
        pfont(17) = New Font(sansseriffont, 20, FontStyle.Bold) : pfontstyle(17) = "g"

        ' R and r repeat the sizes of M and m as separate entries with their own codes.
        pfont(18) = New Font("RhapsodySymbols", 48) : pfontstyle(18) = "R"
        pfont(19) = New Font("RhapsodySymbols", 36) : pfontstyle(19) = "r"

        pfont(20) = New Font(sansseriffont, 18) : pfontstyle(20) = "S"
        pfont(21) = New Font(sansseriffont, 14) : pfontstyle(21) = "s"
        pfont(22) = New Font(sansseriffont, 18, FontStyle.Bold) : pfontstyle(22) = "T"
        pfont(23) = New Font(sansseriffont, 14, FontStyle.Bold) : pfontstyle(23) = "t"
    End Sub

    ''' <summary>
    ''' Builds all 261 symbols entries. Each entry first gets S = 24, X = 0, Y = 92 and C set to the
    ''' character with its own code, except entries 256 to 260, which take "B". Digit codes and a
    ''' set of accenttype codes then get shared values. The lines after the loop override single
    ''' entries, so a later line wins over the loop.
    ''' </summary>
    Public Sub setsymbols()

        For i As Integer = 0 To 260
            symbols(i) = New Symbol
            symbols(i).S = 24
            ' Codes 256 and up have no character of their own, so C falls back to "B".
            If i < 256 Then
                symbols(i).C = Chr(i)
            Else
                symbols(i).C = "B"
            End If
            symbols(i).X = 0
            symbols(i).Y = 92

            Select Case i
                ' Character codes 48 to 57 are the digits "0" to "9".
                Case 48 To 57
                    symbols(i).X = -10 : symbols(i).Y = 109
                Case 138, 139, 190, 217, 96, 109, 181, 77, 216
                    symbols(i).Y = 96
            End Select
        Next i

        symbols(33).Y = 40 '*** !
        symbols(34).X = -8 : symbols(34).Y = 74
        symbols(35).Y = 92 '*** #
        symbols(36).Y = 32 '*** $
        symbols(37).Y = 84 '*** %
        symbols(38).X = -8 : symbols(38).Y = 60 '*** &
        symbols(39).X = 8 : symbols(39).Y = 88
        symbols(40).Y = 84 '*** (
        symbols(41).Y = 84 '*** )
        symbols(42).X = -16 : symbols(42).Y = 92 '** *
        symbols(43).X = 36
        symbols(45).Y = 100 '*** - sharp
        symbols(46).X = 8 : symbols(46).Y = 92 '*** .
        symbols(47).Y = 40 '*** /
        symbols(59).Y = 93 '*** ;
        symbols(60).X = -8 : symbols(60).Y = 60 '*** <
        symbols(61).Y = 32 '*** =
        symbols(62).Y = 84  '*** >
        symbols(63).X = -8 : symbols(63).Y = 60 '*** ?
        symbols(64).Y = 40 '*** @
        symbols(66).X = -8 : symbols(66).Y = 60 '*** B
        symbols(67).X = -8 : symbols(67).Y = 84 '*** C
        symbols(68).Y = 116  '*** D
        symbols(70).X = -20 : symbols(70).Y = 84 '*** F
        symbols(76).X = -24 : symbols(76).Y = 92 '*** L
        symbols(80).X = -20 : symbols(80).Y = 84 '*** P
        symbols(83).Y = 100 '*** S pedal
        symbols(84).Y = 100 '** T pedal
        symbols(85).X = -8 '*** U stopped horn
        symbols(90).Y = 100 '** Z pedal *
        symbols(91).X = -25 : symbols(91).Y = 92 '*** [
        symbols(92).X = 1 '*** \
        symbols(93).Y = 32 '*** ]
        symbols(94).X = 8 : symbols(94).Y = 84 '*** ^
        symbols(98).Y = 92 '*** b
        symbols(99).X = -8 : symbols(99).Y = 84 '*** c
        symbols(100).Y = 116  '*** d
        symbols(102).X = -16 : symbols(102).Y = 84 '*** f
        symbols(103).X = -4 : symbols(103).Y = 80 '*** g
        symbols(108).Y = 60 '*** l
        symbols(110).Y = 92 '*** n
        symbols(111).X = 6 '*** o
        symbols(112).X = 0 : symbols(112).Y = 84 '*** p
        symbols(117).X = -8 '*** u
        symbols(118).X = 0 : symbols(118).Y = 80 '*** v
        symbols(116).Y = 80 '*** t
        symbols(123).X = -15 : symbols(123).Y = 60 '*** {
        symbols(124).X = 0 '*** |
        symbols(125).Y = 32 '*** }
        symbols(127).X = -4 : symbols(127).Y = 80 '*** Blank quaver
        symbols(128).X = -4 : symbols(128).Y = 80 '*** Blank quaver
        symbols(135).X = 30
        symbols(136).X = 30
        symbols(137).X = 30
        symbols(138).Y = 96
        symbols(139).Y = 96
        symbols(190).Y = 96
        symbols(160).Y = 56
        symbols(161).X = -8 : symbols(161).Y = 92
        symbols(167).X = -24 : symbols(167).Y = 28
        symbols(169).Y = 93
        symbols(174).X = 6 : symbols(174).Y = 86

        symbols(184).X = -48 : symbols(184).Y = 84  '*** cresc 
        symbols(185).X = -24 : symbols(185).Y = 84  '*** decresc
        symbols(186).X = 8
        symbols(194).X = -24 : symbols(194).Y = 90
        symbols(195).Y = 64
        symbols(196).X = -16 : symbols(196).Y = 84

        symbols(202).Y = 60
        symbols(201).Y = 93
        symbols(203).X = -8 : symbols(203).Y = 60
        symbols(204).Y = 44

        symbols(210).Y = 32
        symbols(211).Y = 32
        symbols(212).Y = 40
        symbols(213).Y = 100
        symbols(215).Y = 80

        symbols(221).Y = 40
        symbols(222).Y = 66

        symbols(234).X = -24 : symbols(234).Y = 156
        symbols(236).X = -32 : symbols(236).Y = 84

        ' 239 and 82 are the first two entries of Group1Symbols.
        symbols(239).Y = 112
        symbols(82).Y = 112

        ' These eleven codes are the resttype entries, in the same order.
        symbols(244).X = -12 : symbols(244).Y = 74
        symbols(168).X = -8 : symbols(168).Y = 86
        symbols(197).X = -4 : symbols(197).Y = 90
        symbols(228).Y = 102
        symbols(206).Y = 92
        symbols(238).Y = 92
        symbols(149).Y = 92
        symbols(183).Y = 92
        symbols(150).Y = 92
        symbols(208).Y = 100
        symbols(151).Y = 100
        ' 247 and 248 are the last two acctype codes.
        symbols(247).Y = 90
        symbols(248).Y = 96

        ' Five entries that share C = "B" but each have their own Y value.
        symbols(256).X = -8 : symbols(256).Y = 60  '*** [  
        symbols(257).X = -8 : symbols(257).Y = 77  '*** [  
        symbols(258).X = -8 : symbols(258).Y = 93  '*** [  
        symbols(259).X = -8 : symbols(259).Y = 45  '*** [  
        symbols(260).X = -8 : symbols(260).Y = 29  '*** [  
    End Sub

    ''' <summary>
    ''' Writes the default values into entries 0 to 15 of the caller's array, which must have at
    ''' least 16 elements. Entries past 15 are not touched.
    ''' </summary>
    Public Sub ResetTrillDefinitions(ByRef trills() As Integer)
        trills(0) = 268452948
        trills(1) = 12900
        trills(2) = 7780
        trills(3) = 20590
        trills(4) = 25730
        trills(5) = 25710
        trills(6) = 25740
        trills(7) = 2242
        trills(8) = 2274
        trills(9) = 2112
        trills(10) = 2116
        trills(11) = 2064
        trills(12) = 2072
        trills(13) = 2146
        trills(14) = 2130
        trills(15) = 4608
    End Sub

    ''' <summary>
    ''' NumericUpDown.Value throws ArgumentOutOfRangeException outside Minimum to Maximum, so the
    ''' value is clamped first. SetValue(c, 500) on a control with Maximum 100 sets 100.
    ''' </summary>
    Public Sub SetValue(ByVal control As NumericUpDown, ByVal value As Integer)
        If value < control.Minimum Then value = control.Minimum
        If value > control.Maximum Then value = control.Maximum
        control.Value = value
    End Sub

    ''' <summary>
    ''' Selects the first item whose leading number, read by Val, is at least value: with items "8",
    ''' "10", "12" and value 9 it picks "10". If no item qualifies, the selection stays as it was.
    ''' Items must be in ascending order for this to land on the nearest size.
    ''' </summary>
    Public Sub SetIndex(ByVal control As ComboBox, ByVal value As Integer)
        For i As Integer = 0 To control.Items.Count - 1
            If Val(control.Items(i).ToString()) >= value Then
                control.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub

    Public Structure SlotNoteData
        Dim p1 As Integer
        Dim p2 As Integer
        Dim p3 As Integer
        Dim p4 As Integer
        Dim p5 As Integer
        Dim q1 As Integer
        Dim q2 As Integer
        Dim q3 As Integer
        Dim q4 As Integer
        Dim q5 As Integer
        Dim notevalue As Integer
        Dim noteflags As Integer
        Dim stalklen As Integer
        Dim cloffset As Integer
        Dim tpos As Integer
        Dim bpos As Integer
        Dim apos As Integer
        Dim tpos2 As Integer
        Dim bpos2 As Integer
    End Structure
    Public Structure MEVENT
        Dim ptr As Integer
        Dim time As Integer
        Dim stave As Integer
        Dim data As Integer
    End Structure
    Public MeventData(10) As MEVENT

    Public Structure VoiceChangeData
        Dim sectionname As String
        Dim groupname As String
        Dim instrumentname As String
        Dim stylename As String
        Dim stdata2 As Integer
        Dim WithGroups As Boolean
        Dim WithStyles As Boolean
        Dim WithKeymap As Boolean
    End Structure

    ''' <summary>
    ''' Builds a Font from "Family.Style": "Times New Roman.Bold Italic" gives bold italic Times New
    ''' Roman at fontsize. Splitting at the last dot keeps any dots inside the family name. Text
    ''' with no dot is taken as a family name with Regular style.
    ''' </summary>
    Public Function GetFont(ByVal fontstring, ByVal fontsize) As Font
        Dim FS As FontStyle
        Dim name As String = fontstring
        Dim style As String = ""

        If InStr(fontstring, ".") > 0 Then
            name = fontstring.Substring(0, fontstring.LastIndexOf("."))
            style = fontstring.Substring(fontstring.LastIndexOf(".") + 1)
        End If
        FS = FontStyle.Regular
        ' Each style word is tested on its own, so any combination is allowed and unknown words
        ' are ignored.
        If style.Contains("Bold") Then FS = FS Or FontStyle.Bold
        If style.Contains("Italic") Then FS = FS Or FontStyle.Italic
        If style.Contains("Underline") Then FS = FS Or FontStyle.Underline
        Return New Font(name, fontsize, FS)
    End Function 'GetFont

    ''' <summary>
    ''' Encodes (f = True) or decodes (f = False) a user name letter by letter against key, or
    ''' returns the fixed fallback string when the name is invalid. Letters are mapped to 0 to 51 (A
    ''' to Z, then a to z), shifted modulo 52 by the code of the key character at the same position,
    ''' and mapped back. Decoding with the same key therefore restores the text. Spaces and full
    ''' stops pass through unchanged.
    ''' </summary>
    Public Function CodeString(ByVal s As String, ByVal f As Boolean) As Object
        Dim a, b, c, d As Integer
        Dim key As String = "LICENCE-KEY-PLACEHOLDER-LICENCE-KEY-PLACEHOLDER-LICENCE-KEY-PLACEHO"
        Dim r As String = ""

        ' Names under six characters are rejected at once. The letter count check after the loop
        ' also catches longer names with too few letters.
        If Len(s) < 6 Then Return "Archimedes"

        d = 0 'only count alphanumeric chars
        For i = 0 To s.Length - 1
            a = Asc(s(i))
            Select Case True
                ' Letters are A to Z (65 to 90) and a to z (97 to 122). And binds tighter than Or,
                ' so the test is one range or the other.
                Case (a > 64) And (a < 91) Or (a > 96) And (a < 123)
                    d = d + 1
                    ' A to Z give 0 to 25. The codes for a to z first give 32 to 57, and
                    ' subtracting 6 turns them into 26 to 51, closing the six-code gap between "Z"
                    ' and "a".
                    c = a - 65
                    If c > 25 Then
                        ' lower case alpha
                        c = c - 6
                    End If

                    ' The key is indexed by the character's position in s, counting spaces and
                    ' full stops, so s can be at most as long as key.
                    b = Asc(key(i))
                    If f Then
                        c = (c + b) Mod 52
                    Else
                        ' Adding 104, twice 52, keeps the sum non-negative for key codes up to
                        ' 104, so Mod gives 0 to 51. With a key code of 70, "A" (0) encodes to (0
                        ' + 70) Mod 52 = 18, which is "S", and decodes back to (18 + 104 - 70) Mod
                        ' 52 = 0.
                        c = (c + 104 - b) Mod 52
                    End If

                    ' Values 0 to 25 become A to Z. Values 26 to 51 become 91 to 116, and the
                    ' extra 6 moves them to 97 to 122, a to z.
                    c = c + 65    ' map back to printable range
                    If c > 90 Then c = c + 6
                    r = r & Chr(c)
                Case (a = 32) ' blank space
                    r = r & Chr(a)
                Case (a = 46) ' fullstop
                    r = r & Chr(a)
                Case Else
                    MsgBox("Your username may contain upper and lower case characters only (plus spaces and fullstops).")
                    Return "Archimedes"
            End Select
        Next

        ' d counted letters only, so a six-character name made partly of spaces or full stops is
        ' rejected here.
        If (d < 6) Then
            MsgBox("Your username must contain at least 6 alphabetic characters.")
            Return "Archimedes"
        End If
        Return r
    End Function
End Module
