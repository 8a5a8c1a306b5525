Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class InventReportController
        Inherits System.Web.Http.ApiController


        ''' <summary>
        ''' Passes the four location filters through to inventReport untouched and returns its
        ''' InvSummary with 200; no filter is validated or defaulted here.
        ''' </summary>
        Function GetValue(locationid As String, collectionid As String, bookcaseid As String, bookshelfid As String) As IHttpActionResult
            Dim c As New Inventory
            Dim s As InvSummary = c.inventReport(locationid, collectionid, bookcaseid, bookshelfid)
            Return Ok(s)
        End Function
    End Class
End Namespace
