Imports System.Net
Imports System.Web.Http
Namespace Controllers
    <APIAuthorize>
Public Class GetPatronTypeController
    Inherits System.Web.Http.ApiController

    ' GET: api/GetPatronType
    Function Getvalue() As IHttpActionResult
        Dim oCirculation As New Circulation
        Dim dtResult As DataTable = oCirculation.GetPatronType
        ' An empty lookup is answered with 204 No Content rather than 200 with an empty table, so
        ' clients must handle both status codes.
        If dtResult.Rows.Count = 0 Then
            Return StatusCode(HttpStatusCode.NoContent)
        End If
        Return Ok(dtResult)
    End Function

End Class
End Namespace
