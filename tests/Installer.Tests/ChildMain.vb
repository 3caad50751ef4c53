' Run as "mono Installer.Tests.exe [start]" by the Start and Close tests: starts the installer
' the way its own Sub Main does (My.Application with Form1 as the main form). Once the window is
' up it prints what the window shows ("start"), or clicks Close: exit code 0 when that ended the
' program, 3 when the program went on.
Module ChildMain
    Sub Main(ByVal args() As String)
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               t.Stop()
                               Dim f = CType(Application.OpenForms(0), Installer.Form1)
                               If args.Length > 0 Then
                                   Console.WriteLine(String.Join("|", f.Text, f.Label2.Text, f.TextBox1.Text, f.CheckBox1.Text, f.CheckBox2.Text))
                                   Environment.Exit(0)
                               End If
                               f.Button2.PerformClick()
                               Environment.Exit(3)
                           End Sub
        t.Start()
        Dim app As New Installer.My.MyApplication
        app.Run(args)
        Environment.Exit(3)
    End Sub
End Module
