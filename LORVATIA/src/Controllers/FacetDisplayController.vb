' GET endpoint at api/FacetDisplay, behind APIAuthorize, that returns the facet display table from
' SolrnetSearch.GetFacetDisplay, or 204 No Content when it has no rows.
Imports System.Web.Http

Namespace Controllers
<APIAuthorize>
Public Class FacetDisplayController
    Inherits System.Web.Http.ApiController

    ' GET: api/FacetDisplay
    <Route("api/FacetDisplay")>
    Public Function GetValue() As IHttpActionResult
        Dim solr As New SolrnetSearch
        Dim dts As DataTable = solr.GetFacetDisplay()
        If (dts.Rows.Count = 0) Then
            Return StatusCode(Net.HttpStatusCode.NoContent)
        Else
            Return Ok(dts)
        End If
    End Function
End Class
End Namespace
