Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class NDDUserPrivilegeController
        Inherits System.Web.Http.ApiController
        Function GetValue(id As Integer) As IHttpActionResult
            ' getUserPrivilege is called on the type itself, so no NDocumentDelivery instance is
            ' created; the result goes back unchanged.
            Dim result = NDocumentDelivery.getUserPrivilege(id)
            Return Ok(result)
        End Function
    End Class
End Namespace
