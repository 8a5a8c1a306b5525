Imports System.Net
Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class CollectionController
        Inherits ApiController

        ' GET: api/Collection
        Function GetValue() As IHttpActionResult
            Dim mat As New Cataloging
            Dim dt As DataTable
            ' Returns the full collection table; an empty table yields 204 No Content instead of
            ' an empty array.
            dt = mat.GetCollection
            If dt.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function
    End Class
End Namespace
