Imports System.Web.Http
Imports System.Web.Http.Cors

Namespace Controllers
    ''' <summary>
    ''' Returns CalProcessFee's table with both arguments fixed at 1, taking no input from the
    ''' request, and answers 204 when the table is missing or empty.
    ''' </summary>
    <APIAuthorize()>
    Public Class NDDRealItemFeeController
        Inherits ApiController

        Public Function GetValue() As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            Dim dt As DataTable = NDDController.CalProcessFee(1, 1)
            If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            End If
            Return Ok(dt)
        End Function

    End Class
End Namespace
