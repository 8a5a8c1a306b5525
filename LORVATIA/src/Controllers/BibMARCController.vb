Imports System.Net
Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class BibMARCController
        Inherits ApiController
        Function GetValue(id As String) As IHttpActionResult
            Dim catalog As New Cataloging
            Dim dt As DataTable
            ' Only ids containing b followed by eight digits get MARC data; other ids fall back to
            ' GetJIDInfo, so they receive JID information rather than MARC, and an empty table
            ' becomes 204.
            If System.Text.RegularExpressions.Regex.IsMatch(id, "b[0-9]{8}") Then
                dt = catalog.GetBibMarc(id)
            Else
                dt = catalog.GetJIDInfo(id)
            End If

            If dt.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function

    End Class
End Namespace
