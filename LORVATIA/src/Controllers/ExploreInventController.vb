' Web API POST endpoint that passes the officer, location, collection, bookcase, bookshelf,
' barcode and explore type unchanged to Inventory.exploreInvent.
Imports System.Web.Http

Namespace Controllers
<APIAuthorize>
Public Class ExploreInventController
    Inherits System.Web.Http.ApiController

    ' POST: api/ExploreInvent
    Public Function PostValue(officerid As String,
                            locationid As String,
                            collectionid As String,
                            bookcaseid As String,
                            bookshelfid As String,
                            barcode As String,
                            exploretype As Integer) As IHttpActionResult
        Dim invent As New Inventory
        Dim expRes As ExploreResult = invent.exploreInvent(officerid, locationid, collectionid, bookcaseid, bookshelfid, barcode, exploretype)

        ' Always answers 200 OK, so callers must read the outcome from the result's ResultType and
        ' Message.
        Return Ok(expRes)

    End Function

End Class
End Namespace
