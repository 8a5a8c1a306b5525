Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class LoadBookCaseController
        Inherits System.Web.Http.ApiController

        ' GET api/LoadBookCase
        Function GetValue(locationid As String, collectionid As String) As IHttpActionResult
            ' Returns the table from loadBookCase for one location and collection pair; an empty
            ' table gives 204 No Content, otherwise the table comes back with 200.
            Dim c As New Inventory
            Dim dt As DataTable
            dt = c.loadBookCase(locationid, collectionid)
            If dt.Rows.Count = 0 Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function

    End Class
End Namespace
