Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class GetBibRelatedController
        Inherits System.Web.Http.ApiController


        ''' <summary>
        ''' Returns the table from GetBibRelated for the route id, mapping an empty result to 204 No
        ''' Content so the client gets no body instead of an empty table.
        ''' </summary>
        Function GetValue(id As String) As IHttpActionResult
            Dim c As New Cataloging
            Dim dt As DataTable
            dt = c.GetBibRelated(id)
            If dt.Rows.Count = 0 Then

                Return StatusCode(Net.HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function
    End Class
End Namespace
