Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class PinItemController
        Inherits ApiController

        'GET: api/PinItem/userid
        Function GetValue(id As String) As IHttpActionResult
            Dim b As New BookShelf
            Dim dt As DataTable
            ' Returns the pinned items for the user id with 200 OK, even when the table is empty.
            dt = b.getPinItem(id)
            Return Ok(dt)

        End Function

        'POST: api/PinItem (userid, barcode)
        Function PostValue(userid As String, barcode As String) As IHttpActionResult
            Dim b As New BookShelf
            Dim result As String
            ' userid and barcode are simple-type parameters, so Web API binds them from the query
            ' string; the string from insertPinItem is returned with 200 OK whatever it says.
            result = b.insertPinItem(userid, barcode)
            Return Ok(result)
        End Function

        'DELETE: api/PinItem (userid, barcode)
        Function DeleteValue(userid As String, barcode As String) As IHttpActionResult
            Dim b As New BookShelf
            Dim result As String
            ' Bound the same way as the post; removePinItem's result string is passed back
            ' unchanged with 200 OK.
            result = b.removePinItem(userid, barcode)
            Return Ok(result)
        End Function
    End Class
End Namespace
