Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class HomeController
        Inherits System.Web.Http.ApiController

        ' GET api/SuggestBook
        <System.Web.Http.HttpGet()>
        <System.Web.Http.Route("api/SuggestBook/{id}")>
        Function GetSuggestBook(id As String) As IHttpActionResult
            ' Returns the whole DataSet from GetSuggestAll for the route id; unlike most endpoints
            ' here there is no 204 branch, so an empty set still comes back with 200.
            Dim _su As New SuggestBook
            Dim ds As New DataSet
            ds = _su.GetSuggestAll(id)
            Return Ok(ds)
        End Function
        ''' <summary>
        ''' Returns the name from GetLocationName for the route id as a plain string body, with 200
        ''' even when the name is empty.
        ''' </summary>
        <System.Web.Http.HttpGet()>
        <System.Web.Http.Route("api/GetLocationName/{id}")>
        Function GetLocationName(id As String) As IHttpActionResult
            Dim c As New Cataloging
            Dim location As String = ""
            location = c.GetLocationName(id)
            Return Ok(location)
        End Function
        ''' <summary>
        ''' Returns GetItemStatus's table for the route id as is, with no check for an empty table.
        ''' </summary>
        <System.Web.Http.HttpGet()>
        <System.Web.Http.Route("api/GetItemStatus/{id}")>
        Function GetItemStatus(id As String) As IHttpActionResult
            Dim o As New OpacFunction
            Dim dt As New DataTable
            dt = o.GetItemStatus(id)
            Return Ok(dt)
        End Function
    End Class
End Namespace
