Imports System.Reflection
Imports Installer

' Each test drives Form1 the way a user does: shown, then its buttons clicked.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own randomly named temp folder, so no test sees another's files; Dispose
    ''' deletes it with everything in it.
    ''' </summary>
    Private ReadOnly tmp As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly f As New Form1

    Public Sub New()
        Directory.CreateDirectory(tmp)
        ' Showing the form runs its Load, which sets the source folder, so SetSource has to come
        ' after this to take effect.
        f.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        f.Dispose()
        Directory.Delete(tmp, True)
    End Sub

    ' Clicks Button3 and answers the folder dialog with OK on folder.
    Private Sub ChooseFolder(ByVal folder As String)
        ' The timer starts before the click because the click does not return until the dialog
        ' closes; its tick then takes the newest open form as the dialog and presses its accept
        ' button, answering OK.
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               t.Stop()
                               Application.OpenForms(Application.OpenForms.Count - 1).AcceptButton.PerformClick()
                           End Sub
        ' Preset so that answering OK leaves this folder as the choice.
        f.FolderBrowserDialog1.SelectedPath = folder
        t.Start()
        f.Button3.PerformClick()
    End Sub

    ' Where the installer reads its files: its own folder, set when the form loads.
    Private Sub SetSource(ByVal folder As String)
        ' The trailing backslash matches the folder the form sets, so file names are simply
        ' appended to it.
        GetType(Form1).GetField("sourceFolder", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f, folder & "\")
    End Sub

    Private Sub Put(ByVal name As String, Optional ByVal text As String = "x")
        Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(tmp, name)))
        File.WriteAllText(Path.Combine(tmp, name), text)
    End Sub

    ' Starts the program in a process of its own (ChildMain).
    Private Function RunProgram(ByVal arg As String) As Process
        ' The exe path is quoted so a folder with spaces still passes as one argument, and output
        ' is redirected so the start test can read the printed line.
        Return Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Installer.Tests.exe") & """ " & arg) _
            With {.UseShellExecute = False, .RedirectStandardOutput = True})
    End Function

    <Fact>
    Public Sub Start_ShowsProgramFolderAndChoices()
        Dim p = RunProgram("start")
        ' ReadLine waits until the child's timer fires and prints the window's texts joined by
        ' "|".
        Assert.Equal("Program Installer|VBRhapsody|C:\Program Files\VBRhapsody\|Put a shortcut onto the desktop|Run application on completion", p.StandardOutput.ReadLine())
    End Sub

    <Fact>
    Public Sub ChooseFolder_AddsProgramFolder()
        ChooseFolder(tmp)
        ' Choosing a folder appends "\VBRhapsody\", so tmp gives tmp\VBRhapsody\.
        Assert.Equal(tmp & "\VBRhapsody\", f.TextBox1.Text)
    End Sub

    <Fact>
    Public Sub Install_CopiesFilesFontsShortcutAndStartsProgram()
        Dim src = "src/", dest = tmp & "/dest/VBRhapsody/"
        ' The fake program is a shell script that creates the "started" file, so its presence
        ' proves the installer ran it; chmod makes it executable.
        Put(src & "VBRhapsody.exe", "#!/bin/sh" & vbLf & "touch """ & tmp & "/started""" & vbLf)
        Process.Start("chmod", "+x """ & tmp & "/src/VBRhapsody.exe""").WaitForExit()
        For Each name In {"VBRhapsody Help.chm", "MIDI/new.mid", "Blank scores/b.vbr", "Example scores/x/e.vbr", "Documents/d.txt", "VBRhapsody.ttf", "MtCorsva.ttf"}
            Put(src & name)
        Next
        ' An existing MIDI file in the destination checks that the MIDI folder is not overwritten
        ' (see the new.mid assertion).
        Put("dest/VBRhapsody/MIDI/old.mid")
        Put("dest/VBRhapsody/Example scores/old.vbr")
        Put("win/fonts/keep")
        ' windir and XDG_DESKTOP_DIR point the font copy, win.ini and the shortcut into tmp.
        Environment.SetEnvironmentVariable("windir", tmp & "/win")
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", tmp)
        SetSource(tmp & "/src")
        ' Comes after SetSource, because the chosen folder becomes tmp/dest\VBRhapsody\, the path
        ' the shortcut target is checked against.
        ChooseFolder(tmp & "/dest")
        f.CheckBox1.Checked = True
        f.CheckBox2.Checked = True

        f.Button1.PerformClick()

        Assert.Equal("Installation was successful", f.TextBox2.Text)
        Assert.Equal(Color.PaleGreen, f.TextBox2.BackColor)
        For Each name In {"VBRhapsody.exe", "VBRhapsody Help.chm", "Blank scores/b.vbr", "Example scores/x/e.vbr", "Documents/d.txt", "MIDI/old.mid"}
            Assert.True(File.Exists(dest & name), name)
        Next
        Assert.False(File.Exists(dest & "MIDI/new.mid"), "MIDI is kept when it exists")
        Assert.True(File.Exists(tmp & "/win/fonts/MtCorsva.ttf"))
        Assert.Contains("RhapsodySymbols (TrueType)=VBRhapsody.ttf", File.ReadAllLines(tmp & "/win/win.ini"))
        Assert.Contains("TargetPath=" & tmp & "/dest\VBRhapsody\VBRhapsody.exe", File.ReadAllLines(tmp & "/VBRhapsody.lnk"))
        ' The started program runs on its own, so this polls for up to 10 seconds before failing.
        Dim started = Stopwatch.StartNew()
        While Not File.Exists(tmp & "/started") AndAlso started.ElapsedMilliseconds < 10000
            Threading.Thread.Sleep(100)
        End While
        Assert.True(File.Exists(tmp & "/started"), "the installed program was started")
    End Sub

    <Fact>
    Public Sub Install_MissingFile_ShowsErrorInRed()
        ' Only the exe exists, so the copy fails at the help file after the exe has been copied.
        Put("src/VBRhapsody.exe")
        SetSource(tmp & "/src")
        ChooseFolder(tmp)
        ' A folder typed over the chosen one is the one installed into.
        f.TextBox1.Text = tmp & "/typed"

        f.Button1.PerformClick()

        Assert.True(File.Exists(tmp & "/typed/VBRhapsody.exe"))
        Assert.StartsWith("ERROR: ", f.TextBox2.Text)
        Assert.Contains("VBRhapsody Help.chm", f.TextBox2.Text)
        Assert.Equal(Color.Red, f.TextBox2.BackColor)
    End Sub

    <Fact>
    Public Sub Close_EndsTheProgram()
        ' An empty argument makes the child click Close: exit code 0 means the program ended, 3
        ' that it kept running.
        Dim p = RunProgram("")
        Assert.True(p.WaitForExit(60000), "the program did not end")
        Assert.Equal(0, p.ExitCode)
    End Sub

End Class
