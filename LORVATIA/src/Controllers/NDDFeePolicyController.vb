Imports System.Web.Http
Imports System.Web.Http.Cors
Namespace Controllers
    ''' <summary>
    ''' Serves rows from getReqtypeFeePolicy: the parameterless action passes an empty filter, and
    ''' the id overload passes the route id straight through.
    ''' </summary>
    <APIAuthorize()>
    Public Class NDDFeePolicyController
        Inherits ApiController


        ' GET api/<controller>
        Public Function GetValue() As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            Dim dt As DataTable = NDDController.getReqtypeFeePolicy("")

            If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            End If
            Return Ok(dt)
        End Function


        ' GET api/<controller>/BSC
        Public Function GetValue(ByVal id As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            ' A missing or empty result for this id gives 204 rather than an error, so an unknown
            ' id looks the same as one with no rows.
            Dim dt As DataTable = NDDController.getReqtypeFeePolicy(id)
            If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            End If
            Return Ok(dt)
        End Function

    End Class
End Namespace
