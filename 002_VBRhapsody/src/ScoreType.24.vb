Partial Public Class ScoreType
    ' PLACEHOLDER: to be written (issue 4)
    Private Function MoveNotecluster(ByVal st, ByVal slptr, ByVal cdptr, ByVal earlier, ByVal later, ByVal align) As Integer
        Throw New NotImplementedException()
    End Function
    Private Function MoveRest(ByVal st, ByVal slptr, ByVal cdptr, ByVal earlier) As Boolean
        Throw New NotImplementedException()
    End Function
    Private Function IsSelected(ByVal st, ByVal selection) As Boolean
        Throw New NotImplementedException()
    End Function
    Private Function ScanSlotForObject(ByVal slptr, ByVal selection) As Integer
        Throw New NotImplementedException()
    End Function
    Private Function GetRestPos(ByVal slptr, ByVal st) As Integer
        Throw New NotImplementedException()
    End Function
End Class
