' Lists the staves of the current score as tick boxes, filled fresh each time the form loads. OK
' and Cancel set DialogResult before closing, so code that opened the dialog can tell which button
' closed it. Two further buttons tick or untick every item at once.
Option Strict On
Option Explicit On
Public Class StaveSelector
    Private Sub StaveSelector_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' One item per stave of the current score, in stave order: item i is stave i + 1.
        Me.CheckedListBox1.Items.Clear()
        ' Clearing first keeps a second load from doubling the list.
        Me.CheckedListBox1.Items.AddRange(Score(CScNo).GetStaveList().ToArray())
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim I As Integer
        ' If the list is empty, Count - 1 is -1, so the loop body never runs.
        For I = 0 To Me.CheckedListBox1.Items.Count - 1
            Me.CheckedListBox1.SetItemChecked(I, True)
        Next
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim I As Integer
        For I = 0 To Me.CheckedListBox1.Items.Count - 1
            Me.CheckedListBox1.SetItemChecked(I, False)
        Next
    End Sub
End Class
