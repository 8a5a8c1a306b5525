Imports System.Net
Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class BookSearchController
        Inherits ApiController
        ''' <summary>
        ''' ค้นหาหนังสือ Solr
        ''' </summary>
        ''' <param name="keyword">çlass keywordSearch</param>
        ''' <returns>seirailized DataSet OrderResult และ Count</returns>
        ''' <remarks></remarks>
        <HttpPost>
        <Route("api/BookKeywordSearch")>
        Function PostSearch(<FromBody()> keyword As KeywordSerch) As IHttpActionResult
            ' Converts the Ntk, Ntt and Nto fields of the body into a keyword table that drives
            ' both the search and the history logging below.
            Dim Q As New Query
            Dim dtK As New DataTable
            dtK = Q.AddToTableNtkNttNto(keyword.Ntk, keyword.Ntt, keyword.Nto)
            ' Paging and ordering come straight from the request body's CurrentPage, RowPerPage
            ' and Orderby.
            Dim C As New SolrnetSearchForOPAC(dtK, keyword.CurrentPage, keyword.RowPerPage, keyword.Orderby)
            Dim ds As New DataSet
            ' Any exception while recording keyword history is swallowed, so a logging failure
            ' never blocks the search response.
            Try
                For Each r As DataRow In dtK.Rows
                    Dim k As New KeyWordHistory
                    ' One history entry per keyword row, from its Ntt and Ntk columns with a fixed
                    ' third argument "1".
                    k.AddKeyWord(r.Item("Ntt"), r.Item("Ntk"), "1")
                Next
            Catch ex As Exception

            End Try

            If C.GetCountRows = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                ds = C.GetResult
                ' Appends a Counts table with column Count and one row, so 42 matches add Count =
                ' 42 after the result tables.
                ds.Tables.Add("Counts")
                ds.Tables("Counts").Columns.Add("Count")
                ds.Tables("Counts").Rows.Add(C.GetCountRows)
                Return Ok(ds)
            End If

        End Function
        <HttpPost>
        <Route("api/autosuggest/{num}")>
        Function autosuggest(num As Integer, <FromBody()> keyword As autoComplete) As IHttpActionResult
            Dim F As New OpacFunction
            Dim dt As New DataTable
            ' The route's num is passed as the third argument, with keyword text and location
            ' taken from the body; the table is returned even when empty.
            dt = F.AutoSuggest(keyword.Keyword, keyword.Location, num)
            Return Ok(dt)
        End Function
    End Class
End Namespace
