Imports System.Net
Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class CountryController
        Inherits System.Web.Http.ApiController

        ' GET: api/Country
        Function GetValue() As IHttpActionResult
            Dim mat As New Cataloging
            Dim dt As DataTable
            ' Returns the full country table; an empty one becomes 204 No Content rather than an
            ' empty array.
            dt = mat.GetCountry
            If dt.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function
    End Class
End Namespace
