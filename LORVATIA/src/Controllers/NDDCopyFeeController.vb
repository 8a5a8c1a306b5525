Imports System.Web.Http
Imports System.Web.Http.Cors

Namespace Controllers
    ''' <summary>
    ''' Returns CalProcessFee's table for the route's integer id, with the first argument fixed at
    ''' 2, and answers 204 when the table is missing or empty.
    ''' </summary>
    <APIAuthorize()>
    Public Class NDDCopyFeeController
        Inherits ApiController


        ' GET api/<controller>/5
        Public Function GetValue(ByVal id As Integer) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery

            Dim dt As DataTable = NDDController.CalProcessFee(2, id)
            If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            End If
            Return Ok(dt)
        End Function

    End Class
End Namespace
