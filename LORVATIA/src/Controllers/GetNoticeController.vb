Imports System.Data
Imports System.Net
Imports System.Web.Http
Imports System.Web.Http.Results

Namespace Controllers
    <APIAuthorize>
    Public Class GetNoticeController
        Inherits ApiController
        Function GetValue(ByVal id As Integer) As IHttpActionResult
            Dim ds As New DataSet
            ' Starts as True, so the reply is 204 unless getNotice leaves it False. The DataSet
            ' that getNotice returns is sent as is, with no Counts table added here.
            Dim noNotice As Boolean = True
            Dim cp As New CirPatron(id)
            ds = cp.getNotice(id, noNotice)

            If noNotice = True Then
                Return StatusCode(HttpStatusCode.NoContent)
            End If

            Return Ok(ds)
        End Function
    End Class
End Namespace
