Imports System.Net
Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class LanguageController
        Inherits System.Web.Http.ApiController

        ' GET: api/getlange
        <HttpGet>
        <Route("api/getlange")>
        Function GetValue() As IHttpActionResult
            Dim mat As New Cataloging
            Dim dt As DataTable
            ' Served on the explicit route api/getlange; an empty language table becomes 204 No
            ' Content.
            dt = mat.GetLanguage
            If dt.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function

    End Class
End Namespace
