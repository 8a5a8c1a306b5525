Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class GetBookShelfInfoController
        Inherits System.Web.Http.ApiController


        ''' <summary>
        ''' Same shape as the book-case lookup: the ShelfRoot from getBookShelfInfo is returned with
        ''' 200 unless its LocationID is "" or Nothing, which both compare equal to "" in Visual
        ''' Basic and give 204 No Content.
        ''' </summary>
        Function GetValue(bookshelfid As String) As IHttpActionResult
            Dim c As New Inventory
            Dim bookshelf As ShelfRoot = c.getBookShelfInfo(bookshelfid)
            If bookshelf.LocationID = "" Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            Else
                Return Ok(bookshelf)
            End If
        End Function
    End Class
End Namespace
