Public Class Form1

    ' program to install. Must change for different programs
    Dim ProgramName As String = "VBRhapsody"
    Dim Executable As String = "VBRhapsody.exe"
    Dim Help As String = "VBRhapsody Help.chm"
    Dim ResourceFolder1 As String = "MIDI"
    Dim ResourceFolder2 As String = "Blank scores"
    Dim ResourceFolder3 As String = "Example scores"
    Dim ResourceFolder4 As String = "Documents"

    Dim FontName1 As String = "RhapsodySymbols"
    Dim FontFileName1 As String = "VBRhapsody.ttf"
    Dim FontName2 As String = "Monotype Corsiva"
    Dim FontFileName2 As String = "MtCorsva.ttf"

    Dim sourceFolder As String = ""

    'folder where program will be installed to. Must change for different programs
    Dim installFolder As String = "C:\Program Files\VBRhapsody\"

    'this code added following to enable installing font. 20/3
    Public Declare Function AddFontResource Lib "gdi32" Alias "AddFontResource" (ByVal lpFileName As String) As Integer
    ' Declare WriteProfileString function.
    Declare Function WriteProfileString Lib "kernel32.dll" Alias _
    "WriteProfileString" (ByVal lpszSection As String, ByVal lpszKeyName _
     As String, ByVal lpszString As String) As Integer
    Declare Function SendMessage Lib "user32.dll" Alias "SendMessage" (ByVal hWnd As Integer, ByVal Msg As UInt32, ByVal wParam As Integer, ByVal lParam As Integer) As Integer


    Private Sub InstallFont(ByVal fontName, ByVal FontFileName)
        ' code for this does not work on XP, only on Vista. 20/3

        If FontExists(fontName) Then
            Exit Sub
        End If

        Dim fontsFolder As String = System.Environment.GetEnvironmentVariable("windir") & "\fonts\"

        Dim sTarget As String = fontsFolder & FontFileName

        ' The font file must sit beside the installer. Any copy already in the fonts folder is
        ' overwritten.
        System.IO.File.Copy(sourceFolder & FontFileName, sTarget, True)

        AddFontResource(sTarget)

        ' Broadcasts WM_FONTCHANGE (0x1D) to all top-level windows (HWND_BROADCAST, &HFFFF) so
        ' running programs reload their font lists.
        SendMessage(&HFFFF, 29, 0, 0)
        'To register font name, call WriteProfileString function. The 
        'first parameter is the font name, which you can derive from 
        'PrivateFontCollection class. The second parameter is the font 
        'file name.
        WriteProfileString("fonts", fontName & " (TrueType)", FontFileName)
        ' If using Monotype Corsiva font instead then replace fontName above with the name of the desired font
        ' e.g . "Monotype Corsiva".
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim desktopFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)

        ' The folder in the box is the one installed into, whether chosen with "..." or typed.
        installFolder = TextBox1.Text
        If Not installFolder.EndsWith("\") Then installFolder = installFolder & "\"

        ' Any failure skips the remaining steps and shows the error. Files copied before it stay
        ' in place.
        Try

            If Not System.IO.Directory.Exists(installFolder) Then
                System.IO.Directory.CreateDirectory(installFolder)
            End If
            System.IO.File.Copy(sourceFolder & Executable, installFolder & Executable, True)
            System.IO.File.Copy(sourceFolder & Help, installFolder & Help, True)

            ' With skipIfExists True, MIDI and Blank scores are skipped when they already exist, so
            ' files there survive a reinstall. The two False folders are always copied over.
            CopyDirectory(ResourceFolder1, sourceFolder, installFolder, True)
            CopyDirectory(ResourceFolder2, sourceFolder, installFolder, True)
            CopyDirectory(ResourceFolder3, sourceFolder, installFolder, False)
            CopyDirectory(ResourceFolder4, sourceFolder, installFolder, False)

            ' An empty file name skips that font.
            If Not FontFileName1 = "" Then
                InstallFont(FontName1, FontFileName1)
            End If

            If Not FontFileName2 = "" Then
                InstallFont(FontName2, FontFileName2)
            End If


            If CheckBox1.Checked Then
                ' Window style 1 opens a normal window. The icon is taken from the executable.
                Create_ShortCut(installFolder & Executable, desktopFolder, ProgramName, installFolder, 1, 0)
            End If


            TextBox2.BackColor = Color.PaleGreen
            TextBox2.ForeColor = Color.Black
            TextBox2.Text = "Installation was successful"

            ' The program is started only after the success message, so an exception there never
            ' leaves the box green.
            If CheckBox2.Checked Then
                System.Diagnostics.Process.Start(installFolder & Executable)
            End If

        Catch
            TextBox2.BackColor = Color.Red
            TextBox2.ForeColor = Color.White
            TextBox2.Text = "ERROR: " & Err.Description

        End Try


    End Sub

    Private Function FontExists(ByVal fontname)
        Dim f As FontFamily
        Dim fonts As New System.Drawing.Text.InstalledFontCollection

        ' Loop through the collection of the fonts looking for the specified
        ' font.  The loop exits as soon as the specified font is found
        For Each f In fonts.Families
            If f.Name = fontname Then
                Return True ' Match found
            End If
        Next

        Return False ' No match
    End Function

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        End
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click

        If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
            installFolder = FolderBrowserDialog1.SelectedPath & "\"

            ' Keeps every install inside a VBRhapsody subfolder of the chosen path.
            If Not (installFolder.EndsWith("VBRhapsody\")) Then
                installFolder = installFolder & "VBRhapsody\"
            End If
            TextBox1.Text = installFolder
        End If

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Label2.Text = ProgramName
        TextBox1.Text = installFolder
        ' The source files are read from the folder the installer runs from. This is empty until
        ' the form loads.
        sourceFolder = Application.StartupPath & "\"
        TextBox2.Text = ""
    End Sub

    Private Function Create_ShortCut(ByVal TargetPath As String, ByVal ShortCutPath As String, _
        ByVal ShortCutname As String, ByVal WorkPath As String, ByVal Window_Style As Integer, _
        ByVal IconNum As Integer)
        Dim WshShell, MyShortCut
        WshShell = CreateObject("WScript.Shell")
        MyShortCut = WshShell.CreateShortcut(ShortCutPath & "\" & ShortCutname & ".lnk")
        MyShortCut.TargetPath = TargetPath
        MyShortCut.WorkingDirectory = WorkPath
        MyShortCut.WindowStyle = Window_Style
        MyShortCut.IconLocation = TargetPath & "," & IconNum
        MyShortCut.Save()
        Return True
    End Function

    ''' <summary>
    ''' Names are joined without a separator, so src and dest must already end in "\". An empty
    ''' folder name copies nothing.
    ''' </summary>
    Private Sub CopyDirectory(ByVal folder, ByVal src, ByVal dest, ByVal skipIfExists)
        If folder = "" Then
            Exit Sub
        End If

        src = src & folder
        dest = dest & folder

        If skipIfExists = True Then
            If System.IO.Directory.Exists(dest) = True Then
                Exit Sub
            End If
        End If


        CopyDir(src, dest)
    End Sub

    ''' <summary>
    ''' Copies recursively and overwrites same-named files. Files already at Dest that are not in
    ''' Src are kept.
    ''' </summary>
    Sub CopyDir(ByVal Src As String, ByVal Dest As String)
        ' destination directory does not exist create it
        If Not System.IO.Directory.Exists(Dest) Then
            System.IO.Directory.CreateDirectory(Dest)
        End If
        Dim entry As String
        For Each entry In System.IO.Directory.GetFileSystemEntries(Src)
            If System.IO.Directory.Exists(entry) Then
                CopyDir(entry, Dest & "\" & System.IO.Path.GetFileName(entry))
            Else
                '  copy each file to its new directory
                System.IO.File.Copy(entry, Dest & "\" & System.IO.Path.GetFileName(entry), True)
            End If
        Next
    End Sub

End Class
