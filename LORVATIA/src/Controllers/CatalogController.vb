Imports System.Net
Imports System.Web.Http
Imports System.Web.Http.Description

Namespace Controllers
    <APIAuthorize>
    Public Class CatalogController
        Inherits ApiController
        <HttpGet>
        <Route("api/getJMarcPage/{jmarcid}")>
        Function GetJMarcPage(jmarcid As String) As IHttpActionResult
            Dim catalog As New Cataloging
            Dim dt As DataTable
            ' Looks up one jmarcid through GetJmarcPage; no rows give 204, otherwise the table
            ' with 200 OK.
            dt = catalog.GetJmarcPage(jmarcid)
            If dt.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function
    End Class
End Namespace
