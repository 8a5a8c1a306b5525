Imports System.Net
Imports System.Web.Hosting
Imports System.Web.Http
Imports System.Web.Http.Description

Namespace Controllers
    <APIAuthorize>
    Public Class BibInfoController
        Inherits ApiController

        ''' <summary>
        ''' Attribute route api/BibInfo/{id}, with the same b-plus-eight-digits split as the other
        ''' bib controllers and 204 No Content when no row comes back.
        ''' </summary>
        <HttpGet>
        <Route("api/BibInfo/{id}")>
        Function GetValue(id As String) As IHttpActionResult
            Dim catalog As New Cataloging
            Dim dt As DataTable
            If System.Text.RegularExpressions.Regex.IsMatch(id, "b[0-9]{8}") Then
                dt = catalog.GetBibInfo(id)
            Else
                dt = catalog.GetJIDInfo(id)
            End If

            If dt.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function
        ''' <summary>
        ''' Variant on api/GetBibInfo/{id} that returns whatever GetBibInfo2 or GetJIDInfo2 produce,
        ''' always with 200 OK and no empty check.
        ''' </summary>
        <HttpGet>
        <Route("api/GetBibInfo/{id}")>
        Function GetBibInfo(id As String) As IHttpActionResult
            Dim catalog As New Cataloging
            If System.Text.RegularExpressions.Regex.IsMatch(id, "b[0-9]{8}") Then
                Return Ok(catalog.GetBibInfo2(id))
            Else
                Return Ok(catalog.GetJIDInfo2(id))
            End If

        End Function
    End Class
End Namespace
