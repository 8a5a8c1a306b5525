Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class GetBookCaseInfoController
        Inherits System.Web.Http.ApiController

        ' GET api/GetBookCaseInfo/5
        Function GetValue(bookcaseid As String) As IHttpActionResult
            Dim c As New Inventory
            Dim bookcase As ShelfRoot = c.getBookCaseInfo(bookcaseid)
            ' An empty LocationID is the only sign that no case was found; in Visual Basic a
            ' Nothing string also equals "", so a ShelfRoot with an unset LocationID gives 204
            ' too.
            If bookcase.LocationID = "" Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            Else
                Return Ok(bookcase)
            End If
        End Function
    End Class
End Namespace
