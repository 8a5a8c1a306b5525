Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class RelateItemController
        Inherits ApiController
        Function GetValue(bookcase As String, barcode As String, limit As Integer) As IHttpActionResult
            Dim b As New BookShelf
            Dim ds As DataSet
            ' bookcase, barcode and limit are bound from the query string; relateItem's DataSet is
            ' returned with 200 OK without an empty check.
            ds = b.relateItem(bookcase, barcode, limit)
            Return Ok(ds)
        End Function

    End Class
End Namespace
