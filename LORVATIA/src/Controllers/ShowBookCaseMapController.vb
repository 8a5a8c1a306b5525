Imports System.Net
Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class ShowBookCaseMapController
        Inherits ApiController
        Function GetValue(id As String) As IHttpActionResult
            Dim b As New BookShelf
            Dim dt As DataTable
            ' Looks up the bookcase map for the id; an empty table gives 204 No Content, otherwise
            ' 200 OK with the rows.
            dt = b.getBookCaseMap(id)
            If dt.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function
    End Class
End Namespace
