Imports System.Net.Http.Formatting
Imports System.Web.Http
Namespace Controllers
    <APIAuthorize>
    Public Class PrepareCheckoutController
        Inherits System.Web.Http.ApiController

        ' POST api/PrepareCheckout/username
        Function PostValue(id As String, <FromBody()> ByVal value As FormDataCollection) As IHttpActionResult
            ' The route id is the user and the form field barcode is the item; the DataSet from
            ' ableTocheckout is returned unchanged with 200, so the caller reads the outcome from
            ' its content.
            Dim userid As String = id
            Dim barcode = value.Get("barcode")
            Dim c As New Circulation
            Dim s As DataSet = c.ableTocheckout(userid, barcode)
            Return Ok(s)
        End Function
    End Class
End Namespace
