Imports System.Data
Imports System.Net
Imports System.Web.Http
Imports System.Web.Http.Results

Namespace Controllers
    <APIAuthorize>
    Public Class GetBorrowController
        Inherits ApiController
        ''' <summary>
        ''' Unsorted form: passes an empty sort to PatronBorrow, then returns 204 for no rows or 200
        ''' with Counts and the borrowed items.
        ''' </summary>
        <HttpGet>
        <Route("api/GetBorrow/{id}")>
        Function GetValue(ByVal id As Integer) As IHttpActionResult
            Dim cc As New Circulation
            Dim dtBorrow As New DataTable
            Dim ds As New DataSet
            Dim dtCount As New DataTable("Counts")
            dtCount.Columns.Add("num")

            dtBorrow = cc.PatronBorrow(id.ToString, "")
            ' The count is converted to text explicitly, matching the untyped num column; 4 rows
            ' gives "4".
            dtCount.Rows.Add(dtBorrow.Rows.Count.ToString)
            ds.Tables.Add(dtCount)
            ds.Tables.Add(dtBorrow.Copy)
            If dtBorrow.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            End If

            Return Ok(ds)
        End Function

        ''' <summary>
        ''' Sorted form on its own attribute route. The sort value is handed to PatronBorrow
        ''' unchanged, and the reply is built exactly as in the one-argument overload.
        ''' </summary>
        <HttpGet>
        <Route("api/GetBorrow/{id}/{sort}")>
        Function GetValue(ByVal id As Integer, ByVal sort As String) As IHttpActionResult
            Dim cc As New Circulation
            Dim dtBorrow As New DataTable
            Dim ds As New DataSet
            Dim dtCount As New DataTable("Counts")
            dtCount.Columns.Add("num")

            dtBorrow = cc.PatronBorrow(id.ToString, sort)
            dtCount.Rows.Add(dtBorrow.Rows.Count.ToString)
            ds.Tables.Add(dtCount)
            ' Copied, since Tables.Add rejects a table that already has an owning DataSet.
            ds.Tables.Add(dtBorrow.Copy)
            If dtBorrow.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            End If

            Return Ok(ds)
        End Function
    End Class
End Namespace
