Imports System.Data
Imports System.Net
Imports System.Web.Http
Imports System.Web.Http.Results

Namespace Controllers
    <APIAuthorize>
    Public Class GetRFineController
        Inherits ApiController
        Function GetValue(ByVal id As Integer) As IHttpActionResult
            Dim cc As New Circulation
            Dim dtRFine As New DataTable
            Dim ds As New DataSet
            dtRFine = cc.PatronRFine(id.ToString)
            Dim dtCount As New DataTable("Counts")
            dtCount.Columns.Add("num")
            ' Counted once here. The 204 test below reads Rows.Count again and gets the same
            ' value, since nothing changes the table in between.
            Dim countdt As Integer = dtRFine.Rows.Count
            dtCount.Rows.Add(countdt)

            ds.Tables.Add(dtCount)
            ' The reply is Counts followed by a copy of PatronRFine's rows, such as num "2" with
            ' two rows; no rows gives 204.
            ds.Tables.Add(dtRFine.Copy)
            If dtRFine.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            End If
            Return Ok(ds)
        End Function
    End Class
End Namespace
