Public Module pelritoUtils
    Public Function GetMyDaldarixFolder() As String
        Return ""
    End Function
End Module
