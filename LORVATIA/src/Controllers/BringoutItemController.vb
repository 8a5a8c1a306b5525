Imports System.Net.Http.Formatting
Imports System.Web.Http
Namespace Controllers
    <APIAuthorize>
    Public Class BringoutItemController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Reads barcode and gatename from the form body and reports the outcome of
        ''' ItemBringout.Bringout as a one-row table with result and reason columns, always with
        ''' status 200.
        ''' </summary>
        Function PostValue(<FromBody()> ByVal value As FormDataCollection) As IHttpActionResult
            Dim barcode = value.Get("barcode")
            Dim gatename As String = value.Get("gatename")
            Dim c As New ItemBringout
            Dim reason As String = c.Bringout(barcode, gatename)
            Dim dt As New DataTable
            dt.Columns.Add("result")
            dt.Columns.Add("reason")
            ' Bringout signals success with the exact string "true"; any other return, including
            ' an empty string, is passed back as the failure reason.
            If reason = "true" Then
                dt.Rows.Add("true", "Save Complete")
            Else
                dt.Rows.Add("false", reason)
            End If
            Return Ok(dt)
        End Function

    End Class
End Namespace
