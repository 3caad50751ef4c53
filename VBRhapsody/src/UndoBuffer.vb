''' <summary>
''' Keeps an undo history as a growing list of arrays, with Pointer on the current entry; Reset
''' seeds slot 0 with a {0, cptr} marker, and callers move Pointer to read entries.
''' </summary>
Public Class UndoBuffer
    Private List() As Array
    Public Pointer As Integer

    Public Sub Reset(ByVal cptr)
        ReDim List(0)
        Dim Marker() As Integer = {0, cptr}
        Pointer = 0
        List(Pointer) = Marker
    End Sub

    Public Sub AddChange(ByVal change)
        If IgnoreUNDO Then Exit Sub
        Pointer = Pointer + 1
        ' Resizing to Pointer drops any entries past it, so adding after an undo discards the redo
        ' entries.
        ReDim Preserve List(Pointer)
        List(Pointer) = change
    End Sub

    Public Sub Getchange(ByRef change)
        ' The caller must size change to at least GetChangeLength() beforehand, or CopyTo throws.
        List(Pointer).CopyTo(change, 0)
    End Sub

    Public Sub AddMarker(ByVal cptr)
        Dim Marker() As Integer = {0, cptr}
        AddChange(Marker)
    End Sub
    Public Sub IncrementPointer()
        Pointer = Pointer + 1
    End Sub
    Public Sub DecrementPointer()
        Pointer = Pointer - 1
    End Sub
    Public Function GetChangeLength()
        Return List(Pointer).Length
    End Function
    Public Function CanUndo()
        Return Pointer > 0
    End Function
    Public Function CanRedo()
        ' True while entries remain past Pointer, e.g. after DecrementPointer.
        Return Pointer < List.Length - 1
    End Function
End Class
