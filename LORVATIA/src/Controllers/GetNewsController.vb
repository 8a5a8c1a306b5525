Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class GetNewsController
        Inherits System.Web.Http.ApiController


        ''' <summary>
        ''' Returns the table from GlobalVar.GetNews called with the fixed argument 1; no rows means
        ''' 204 No Content, otherwise 200 with the table.
        ''' </summary>
        Function GetValue() As IHttpActionResult
            Dim dt As DataTable
            dt = GlobalVar.GetNews(1)
            If dt.Rows.Count = 0 Then

                Return StatusCode(Net.HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function
    End Class
End Namespace
