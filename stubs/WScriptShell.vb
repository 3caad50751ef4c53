' Stand-in for the Windows Script Host's "WScript.Shell" COM object, which Form1.Create_ShortCut
' makes with CreateObject. There is no COM here: VB's CreateObject finds this class by its ProgId.
' Only what the installer uses is here: CreateShortcut and the shortcut's Save.
<System.Runtime.InteropServices.ProgId("WScript.Shell")> _
Public Class WshShell

    Public Function CreateShortcut(ByVal PathLink As String) As WshShortcut
        Return New WshShortcut(PathLink)
    End Function

End Class

' A shortcut. Save writes it at its path as a plain text file of key=value lines.
Public Class WshShortcut

    Public Property FullName As String
    Public Property TargetPath As String = ""
    Public Property WorkingDirectory As String = ""
    Public Property WindowStyle As Integer = 1
    Public Property IconLocation As String = ""

    Public Sub New(ByVal PathLink As String)
        FullName = PathLink
    End Sub

    Public Sub Save()
        System.IO.File.WriteAllText(FullName, "TargetPath=" & TargetPath & vbCrLf & _
            "WorkingDirectory=" & WorkingDirectory & vbCrLf & _
            "WindowStyle=" & WindowStyle & vbCrLf & _
            "IconLocation=" & IconLocation & vbCrLf)
    End Sub

End Class
