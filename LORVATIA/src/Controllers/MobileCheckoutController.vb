Imports System.Net.Http.Formatting
Imports System.Web.Http
Namespace Controllers
    <APIAuthorize>
    Public Class MobileCheckoutController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' The route id is the user and the form field barcode is the item; the DataSet from
        ''' MobileCheckout is returned with 200 whatever it holds, so success or failure is read
        ''' from its content.
        ''' </summary>
        Function PostValue(id As String, <FromBody()> ByVal value As FormDataCollection) As IHttpActionResult
            Dim userid As String = id
            Dim barcode = value.Get("barcode")
            Dim c As New Circulation
            Dim s As DataSet = c.MobileCheckout(userid, barcode)
            Return Ok(s)
        End Function
    End Class
End Namespace
