Partial Public Class MDIWindow
    ' PLACEHOLDER: to be written (issue 5)
    Private Sub InsertMIDIEvent(ByVal beat As Integer, ByVal pbx As Integer, ByVal midievent() As Byte)
        Throw New NotImplementedException()
    End Sub
    Private Sub PlayTrill(ByVal notebeat, ByVal qstring, ByVal value, ByVal nn, ByVal rpl, ByVal ld, ByVal rpt, ByVal rptd, ByVal plength)
        Throw New NotImplementedException()
    End Sub
    Private Function PlayGliss(ByVal notebeat, ByVal value, ByVal ld, ByVal rptd, ByVal plength)
        Throw New NotImplementedException()
    End Function
End Class
