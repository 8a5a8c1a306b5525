Public Class MemberOPAC

    Public Function CheckMember(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function CheckMember(ByVal username As String, ByVal password As String) As DataTable
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function GetMylist(ByVal userid As String, ByVal bibid As String) As List(Of MyCollectionList)
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function SaveMylistBib(ByVal mlid As String, ByVal bibid As String, ByVal source As String) As Boolean
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function DeleteBibOnMylist(ByVal bibid As String, ByVal mlid As Integer) As Boolean
        Throw New NotImplementedException("issue 4")
    End Function

End Class
