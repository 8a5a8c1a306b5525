' PUT endpoint that passes officer, location, collection, bookcase and bookshelf ids to
' Inventory.resetInvent.
Imports System.Web.Http
Namespace Controllers
<APIAuthorize>
Public Class ResetInventController
    Inherits System.Web.Http.ApiController

    ' PUT: api/ResetInvent
    Public Function PutValue(officerid As String,
                            locationid As String,
                            collectionid As String,
                            bookcaseid As String,
                            bookshelfid As String) As IHttpActionResult
        Dim invent As New Inventory
        Dim upd As Boolean = invent.resetInvent(officerid, locationid, collectionid, bookcaseid, bookshelfid)

        ' Responds 200 even when resetInvent returns False, so a failed reset shows only in the
        ' Boolean body.
        Return Ok(upd)

    End Function

End Class
End Namespace
