Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class SearchBookCaseController
        Inherits ApiController
        Function GetValue(bookcase As String, query As String) As IHttpActionResult
            Dim b As New BookShelf
            Dim ds As DataSet
            ' bookcase and query come from the query string; the DataSet is returned as is, always
            ' with 200 OK.
            ds = b.searchBookCase(bookcase, query)
            Return Ok(ds)
        End Function

    End Class
End Namespace
