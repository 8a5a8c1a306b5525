Imports System.Net.Http.Formatting
Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class DDRequestController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' The route id is the user and the form field itemid is the item; the answer is always a
        ''' 200 with a one-row result and reason table, never an HTTP error status.
        ''' </summary>
        Function PostValue(id As String, <FromBody()> ByVal value As FormDataCollection) As IHttpActionResult
            Dim userid = id
            Dim itemid = value.Get("itemid")
            Dim dt As New DataTable
            dt.Columns.Add("result")
            dt.Columns.Add("reason")
            Dim c As New Circulation
            Dim reason As String = c.DDrequestItem(userid, itemid)
            ' Only the exact string "true" counts as success and is swapped for a fixed Thai
            ' confirmation; anything else from DDrequestItem is sent back verbatim as the reason.
            If reason = "true" Then
                dt.Rows.Add("true", "ร้องขอบริการ Document Delivery เรียบร้อยแล้ว")
            Else
                dt.Rows.Add("false", reason)
            End If
            Return Ok(dt)

        End Function

    End Class
End Namespace
