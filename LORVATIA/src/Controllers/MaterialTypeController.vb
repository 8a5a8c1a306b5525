Imports System.Net
Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class MaterialTypeController
        Inherits System.Web.Http.ApiController
        Function GetValue() As IHttpActionResult
            Dim mat As New cataloging
            Dim dt As DataTable
            ' Returns the full material type table, or 204 No Content when it holds no rows.
            dt = mat.GetMaterialType
            If dt.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function
        <HttpGet>
        <Route("api/getMaterial/{isd}")>
        Function GetMaterial(isd As Integer) As IHttpActionResult
            Dim mat As New Cataloging
            Dim dt As DataTable
            dt = mat.GetMaterialType
            If dt.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If

        End Function

    End Class
End Namespace
