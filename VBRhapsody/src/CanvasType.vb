''' <summary>
''' The MDI child window that shows one score (ScNo) in one format (fnum). Drawing the score is
''' the renderer's work and is not part of this window; ResetCanvas only asks for a repaint.
''' </summary>
Public Class CanvasType
    Inherits System.Windows.Forms.Form

    Public ScNo As Integer
    Public fnum As Integer

    Public Sub ResetCanvas()
        Me.Invalidate()
    End Sub
End Class
