Imports System.Data
Imports System.Net
Imports System.Web.Http
Imports System.Web.Http.Results

Namespace Controllers
    <APIAuthorize>
    Public Class GetDDRequestHistoryController
        Inherits ApiController
        ''' <summary>
        ''' getDDRequestHistory's rows are returned behind a Counts table whose single num row is
        ''' their count. An empty result gives 204 instead of a zero count.
        ''' </summary>
        Function GetValue(ByVal id As Integer) As IHttpActionResult
            Dim cc As New Circulation
            Dim dt As DataTable
            Dim ds As New DataSet
            Dim count As Integer = 0
            Dim dtCount As New DataTable("Counts")
            dtCount.Columns.Add("num")

            dt = cc.getDDRequestHistory(id.ToString)
            count = dt.Rows.Count
            dtCount.Rows.Add(count)

            ds.Tables.Add(dtCount)
            ' The copy keeps the added table free of any DataSet the returned table may belong to,
            ' which Tables.Add would otherwise refuse.
            ds.Tables.Add(dt.Copy)

            If count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            End If

            Return Ok(ds)
        End Function
    End Class
End Namespace
