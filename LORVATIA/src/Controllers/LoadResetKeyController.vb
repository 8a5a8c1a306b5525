' Returns the Verify object from Inventory.LoadResetKey with 200; unlike the table endpoints,
' there is no 204 case.
Imports System.Web.Http
Namespace Controllers
<APIAuthorize>
Public Class LoadResetKeyController
    Inherits System.Web.Http.ApiController

    ' GET: api/LoadResetKey
    Public Function GetValue() As IHttpActionResult
        Dim ib As New Inventory
        Dim resetKey As Verify = ib.LoadResetKey()
        Return Ok(resetKey)
    End Function
End Class
End Namespace
