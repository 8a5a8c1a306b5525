Public Class SolrnetSearchForOPAC

    Public Sub New(ByVal dtKeyword As DataTable, ByVal page As Integer, ByVal rows As Integer, ByVal orderby As String)
    End Sub

    Public Function GetCountRows() As Integer
        Throw New NotImplementedException("issue 8")
    End Function

    Public Function GetResult() As DataSet
        Throw New NotImplementedException("issue 8")
    End Function

End Class
