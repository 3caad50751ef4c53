Partial Public Class ScoreType
    ' PLACEHOLDER: to be written (issue 4)
    Private Function Insert_cluster(ByVal action, ByVal slptr, ByVal st, ByVal cluster, ByVal f)
        Throw New NotImplementedException()
    End Function
    Private Function insert_rest(ByVal action, ByVal f, ByRef rest, ByVal slptr, ByVal st, ByVal pos, ByVal annacrucis, ByVal dontprint)
        Throw New NotImplementedException()
    End Function
    Private Function InsertBar(ByVal action, ByVal bartype, ByVal slptr)
        Throw New NotImplementedException()
    End Function
    Private Function InsertOtherBar(ByVal action, ByVal ob, ByVal slptr)
        Throw New NotImplementedException()
    End Function
    Private Sub InsertAnnacrucis(ByVal annacrucis)
        Throw New NotImplementedException()
    End Sub
    Private Function InsertDynamic(ByVal action, ByVal dyn, ByVal x, ByVal slptr, ByVal st, ByVal pos, ByVal f, ByVal g, ByVal h, ByVal k)
        Throw New NotImplementedException()
    End Function
    Private Function GetBestNoteValue(ByVal length, ByVal beat, ByVal st) As Integer
        Throw New NotImplementedException()
    End Function
    Private Function GetAnnacrucisValue(ByVal length) As Integer
        Throw New NotImplementedException()
    End Function
End Class
