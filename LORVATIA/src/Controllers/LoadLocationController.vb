' Returns every row of Inventory.LoadLocation's table with 200, or 204 No Content when it is
' empty; it takes no parameters and adds no filtering.
Imports System.Web.Http
Namespace Controllers
<APIAuthorize>
Public Class LoadLocationController
    Inherits System.Web.Http.ApiController

    ' GET: api/LoadLocation
    Public Function GetValue() As IHttpActionResult
        Dim invent As New Inventory
        Dim dts As DataTable = invent.LoadLocation()

        If (dts.Rows.Count = 0) Then
            Return StatusCode(Net.HttpStatusCode.NoContent)
        Else
            Return Ok(dts)
        End If
    End Function

End Class
End Namespace
