Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class ItemFromBibShelfController
        Inherits ApiController
        Function GetValue(bookshelfid As String, bibs As String) As IHttpActionResult
            Dim b As New BookShelf
            Dim dt As DataTable
            ' In Visual Basic a Nothing string compares equal to String.Empty, so an absent bibs
            ' value also takes this all-items branch.
            If bibs = String.Empty Then
                dt = b.getItemFromBibShelf(bookshelfid)
            Else
                ' Spaces are removed before splitting on commas, so "b1, b2" becomes the two ids
                ' "b1" and "b2"; the table is returned with 200 OK even when empty.
                dt = b.getItemFromBibShelf(bookshelfid, bibs.Replace(" ", "").Split(","))
            End If
            Return Ok(dt)
        End Function
    End Class
End Namespace
