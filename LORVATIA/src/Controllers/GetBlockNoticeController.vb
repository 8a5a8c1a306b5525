Imports System.Data
Imports System.Net
Imports System.Web.Http
Imports System.Web.Http.Results

Namespace Controllers
    <APIAuthorize>
    Public Class GetBlockNoticeController
        Inherits ApiController
        Function GetValue(ByVal id As Integer) As IHttpActionResult
            Dim cp As New CirPatron(id)
            Dim ds As New DataSet
            Dim countdt As Integer = 0
            Dim dtCount As New DataTable("Counts")
            dtCount.Columns.Add("num")

            ' This must run before the two tables are read, since CheckBlock is what leaves
            ' dtSoftBlock and dtHardBlock for the count and the copies below.
            cp.CheckBlock(id.ToString)
            ' One total covers both kinds: 2 soft and 1 hard gives 3. The reply is 204 only when
            ' both are empty.
            countdt = cp.dtSoftBlock.Rows.Count + cp.dtHardBlock.Rows.Count
            dtCount.Rows.Add(countdt)

            ds.Tables.Add(dtCount)
            ds.Tables.Add(cp.dtSoftBlock.Copy)
            ' Both tables are sent even when one of them is empty.
            ds.Tables.Add(cp.dtHardBlock.Copy)

            If countdt = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            End If

            Return Ok(ds)
        End Function
    End Class
End Namespace
