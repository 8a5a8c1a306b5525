' Lists the collections Inventory.LoadCollection returns for one location id; a table with zero
' rows maps to 204 No Content rather than 200 with an empty body.
Imports System.Web.Http
Namespace Controllers
<APIAuthorize>
Public Class LoadCollectionController
    Inherits System.Web.Http.ApiController

    ' GET: api/LoadCollection/locationid
    Public Function GetValue(locationid As String) As IHttpActionResult
        Dim invent As New Inventory
        Dim dts As DataTable = invent.LoadCollection(locationid)

        If (dts.Rows.Count = 0) Then
            Return StatusCode(Net.HttpStatusCode.NoContent)
        Else
            Return Ok(dts)
        End If
    End Function

End Class
End Namespace
