Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class NDDAgreementController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' The integer id is turned back into a string for GetAgreement, and the text is returned
        ''' with 200 even when it stays empty.
        ''' </summary>
        Function GetValue(id As Integer) As IHttpActionResult
            Dim ndd As New NDocumentDelivery
            Dim text As String = ""

            text = ndd.GetAgreement(id.ToString())

            Return Ok(text)
        End Function
    End Class
End Namespace
