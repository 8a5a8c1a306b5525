Imports System.Net
Imports System.Web.Http
Namespace Controllers
    <APIAuthorize>
Public Class MemberDataController
    Inherits System.Web.Http.ApiController

    Function GetValue(id As Integer) As IHttpActionResult
        Dim oCirculation As New Circulation
        ' This empty table is replaced by the one GetMemberData returns. No rows gives 204, so
        ' callers see no body for an empty result.
        Dim dtResult As New DataTable
        dtResult = oCirculation.GetMemberData(id.ToString)
        If dtResult.Rows.Count = 0 Then
            Return StatusCode(HttpStatusCode.NoContent)
        Else
            Return Ok(dtResult)
        End If
    End Function

End Class
End Namespace
