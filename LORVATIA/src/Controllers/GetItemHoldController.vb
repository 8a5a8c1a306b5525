Imports System.Data
Imports System.Net
Imports System.Web.Http
Imports System.Web.Http.Results

Namespace Controllers
    <APIAuthorize>
    Public Class GetItemHoldController
        Inherits ApiController
        ''' <summary>
        ''' GetItemHold's table is counted and copied into a DataSet behind Counts. The reply is 204
        ''' when the table has no rows, so a 200 always has num of at least 1.
        ''' </summary>
        Function GetValue(ByVal id As Integer) As IHttpActionResult
            Dim cc As New Circulation
            Dim dtHold As DataTable
            Dim ds As New DataSet
            Dim dtCount As New DataTable("Counts")
            dtCount.Columns.Add("num")

            dtHold = cc.GetItemHold(id.ToString)
            dtCount.Rows.Add(dtHold.Rows.Count.ToString)

            ds.Tables.Add(dtCount)
            ' Copied because the returned table may already sit in a DataSet, which Tables.Add
            ' would reject.
            ds.Tables.Add(dtHold.Copy)

            If dtHold.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            End If

            Return Ok(ds)
        End Function
    End Class
End Namespace
