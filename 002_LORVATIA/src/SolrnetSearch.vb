Public Class SolrnetSearch

    Public Sub New()
    End Sub

    Public Sub New(ByVal mode As Integer)
    End Sub

    Public Sub New(ByVal dtKeyword As DataTable, ByVal page As Integer, ByVal rows As Integer, ByVal orderby As String, Optional ByVal mode As Integer = 0)
    End Sub

    Public Function GetResult() As DataSet
        Throw New NotImplementedException("issue 8")
    End Function

    Public Function GetCountRows() As Integer
        Throw New NotImplementedException("issue 8")
    End Function

    Public Function GetResultBooks() As List(Of SearchResult)
        Throw New NotImplementedException("issue 8")
    End Function

    Public Function GetErrorMsg() As String
        Throw New NotImplementedException("issue 8")
    End Function

    Public Function GetFacetDisplay() As DataTable
        Throw New NotImplementedException("issue 8")
    End Function

    Public Function ContainUser(ByVal userId As Integer) As Boolean
        Throw New NotImplementedException("issue 8")
    End Function

    Public Function InsertRecentSearch(ByVal userId As Integer, ByVal keyword As String, ByVal max As Integer) As Boolean
        Throw New NotImplementedException("issue 8")
    End Function

    Public Function DeleteRecentSearch(ByVal userId As Integer, ByVal recentId As Integer) As Boolean
        Throw New NotImplementedException("issue 8")
    End Function

    Public Function GetRecentSearch(ByVal userId As Integer, ByVal max As Integer) As DataTable
        Throw New NotImplementedException("issue 8")
    End Function

    Public Function GetUserTag(ByVal userId As Integer) As DataTable
        Throw New NotImplementedException("issue 8")
    End Function

    Public Function DeleteUserTag(ByVal userId As Integer, ByVal listTag As String) As Boolean
        Throw New NotImplementedException("issue 8")
    End Function

    Public Function GetTagBibInfo(ByVal userId As Integer, ByVal listTag As String) As DataTable
        Throw New NotImplementedException("issue 8")
    End Function

    Public Function GetUserInfo(ByVal userId As Integer) As DataTable
        Throw New NotImplementedException("issue 8")
    End Function

    Public Function UpdateUserInfo(ByVal userId As Integer, ByVal info As RequestUserInfo) As ResponseMessage
        Throw New NotImplementedException("issue 8")
    End Function

End Class
