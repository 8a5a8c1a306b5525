Imports System.Data
Imports System.Net
Imports System.Web.Http
Imports System.Web.Http.Results

Namespace Controllers
    <APIAuthorize>
    Public Class GetBeforeDueNoticeController
        Inherits ApiController
        ''' <summary>
        ''' Counts.num holds the row count of getBeforeDuedateNotice's table. Zero rows gives 204
        ''' with no body; otherwise the reply is 200 with Counts followed by the notices.
        ''' </summary>
        Function GetValue(ByVal id As Integer) As IHttpActionResult
            Dim cc As New Circulation
            Dim dtNoti As DataTable
            Dim ds As New DataSet
            Dim count As Integer = 0
            Dim dtCount As New DataTable("Counts")
            dtCount.Columns.Add("num")

            dtNoti = cc.getBeforeDuedateNotice(id.ToString)
            count = dtNoti.Rows.Count
            dtCount.Rows.Add(count)

            ds.Tables.Add(dtCount)
            ' Copied because Tables.Add throws when a table already belongs to another DataSet;
            ' the copy has no owner.
            ds.Tables.Add(dtNoti.Copy)

            If count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            End If

            Return Ok(ds)
        End Function
    End Class
End Namespace
