Imports System.Net
Imports System.Web.Http
Namespace Controllers
    <APIAuthorize>
Public Class GetPublicDataController
    Inherits System.Web.Http.ApiController

    ' GET: api/GetPublicData/5
    Function GetValue(id As Integer) As IHttpActionResult
        Dim oCirculation As New Circulation
        ' The integer route id is passed on as a string. A lookup with no rows becomes 204 No
        ' Content; otherwise the table is returned with 200.
        Dim dtResult As DataTable = oCirculation.getPublicPatronData(id.ToString)
        If dtResult.Rows.Count = 0 Then
            Return StatusCode(HttpStatusCode.NoContent)
        Else
            Return Ok(dtResult)
        End If
    End Function

End Class
End Namespace
