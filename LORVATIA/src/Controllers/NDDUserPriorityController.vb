Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class NDDUserPriorityController
        Inherits System.Web.Http.ApiController
        ''' <summary>
        ''' Returns whatever getUserPriority gives for the id, with 200; there is no empty-result
        ''' branch.
        ''' </summary>
        Function GetValue(id As Integer) As IHttpActionResult
            Dim ndd As New NDocumentDelivery
            Dim result = ndd.getUserPriority(id)
            Return Ok(result)
        End Function
    End Class
End Namespace
