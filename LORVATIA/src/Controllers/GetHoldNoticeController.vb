Imports System.Data
Imports System.Net
Imports System.Web.Http
Imports System.Web.Http.Results

Namespace Controllers
    <APIAuthorize>
    Public Class GetHoldNoticeController
        Inherits ApiController
        ''' <summary>
        ''' Counts.num carries Holdnotice's row count as text, and the notices follow it. Zero
        ''' notices gives 204 rather than a 200 with num "0".
        ''' </summary>
        Function GetValue(ByVal id As Integer) As IHttpActionResult
            Dim cc As New Circulation
            ' This new table is replaced by Holdnotice's result; only that result is counted and
            ' copied.
            Dim dtHoldNotice As New DataTable
            Dim ds As New DataSet
            Dim dtCount As New DataTable("Counts")
            dtCount.Columns.Add("num")

            dtHoldNotice = cc.Holdnotice(id.ToString)
            dtCount.Rows.Add(dtHoldNotice.Rows.Count.ToString)

            ds.Tables.Add(dtCount)
            ds.Tables.Add(dtHoldNotice.Copy)

            If dtHoldNotice.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            End If

            Return Ok(ds)
        End Function
    End Class
End Namespace
