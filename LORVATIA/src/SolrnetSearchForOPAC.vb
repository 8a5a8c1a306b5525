''' <summary>
''' The OPAC's book search: the hits of SolrnetSearch without facet counts.
''' </summary>
Public Class SolrnetSearchForOPAC

    Private solr_ As SolrnetSearch

    Public Sub New(ByVal dtKeyword As DataTable, ByVal page As Integer, ByVal rows As Integer, ByVal orderby As String)
        solr_ = New SolrnetSearch(dtKeyword, page, rows, orderby, 1)
    End Sub

    Public Function GetCountRows() As Integer
        Return solr_.GetCountRows
    End Function

    Public Function GetResult() As DataSet
        Return solr_.GetResult
    End Function

End Class
