Imports System.Data
Imports System.Net
Imports System.Web.Http
Imports System.Web.Http.Results

Namespace Controllers
    <APIAuthorize>
    Public Class GetItemOnShelfController
        Inherits ApiController
        ''' <summary>
        ''' จำนวนหนังสือว่าง
        ''' </summary>
        ''' <param name="id">biblio id</param>
        Function GetValue(ByVal id As String) As IHttpActionResult
            Dim c As New Cataloging

            Dim count As Integer = 0
            Dim dtCount As New DataTable("Counts")
            ' The column name is spelled "avaliable", and that spelling is the key clients read.
            dtCount.Columns.Add("avaliable")
            ' The id is already text, so ToString leaves it unchanged.
            count = c.CountItemAvaliable(id.ToString)
            dtCount.Rows.Add(count)
            ' No available copies gives 204. Otherwise the reply is the bare one-row table, not a
            ' DataSet; for example, 3 copies gives avaliable "3".
            If count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            End If

            Return Ok(dtCount)
        End Function

    End Class
End Namespace
