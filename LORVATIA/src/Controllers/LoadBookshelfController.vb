' Returns the table that Inventory.LoadBookshelf builds for the invbcid in the URL, answering 204
' No Content instead of an empty body when it has no rows.
Imports System.Web.Http
Namespace Controllers
<APIAuthorize>
Public Class LoadBookshelfController
    Inherits System.Web.Http.ApiController

    ' GET: api/LoadBookshelf/invbcid
    Public Function GetValue(invbcid As String) As IHttpActionResult
        Dim invent As New Inventory
        Dim dts As DataTable = invent.LoadBookshelf(invbcid)

        If (dts.Rows.Count = 0) Then
            Return StatusCode(Net.HttpStatusCode.NoContent)
        Else
            Return Ok(dts)
        End If
    End Function

End Class
End Namespace
