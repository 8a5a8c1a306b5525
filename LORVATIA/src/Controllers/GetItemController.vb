Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class GetItemController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Attribute routing binds the one-segment route here, and GetItem gets an empty string as
        ''' its user argument, while the two-segment route below passes a real user id to the same
        ''' call.
        ''' </summary>
        <System.Web.Http.HttpGet()>
        <System.Web.Http.Route("api/GetItem/{bibid}")>
        Function GetValue(bibid As String) As IHttpActionResult
            Dim c As New Cataloging
            ' The new DataTable is replaced at once by GetItem's result; only the returned table
            ' is used.
            Dim dt As New DataTable
            dt = c.GetItem(bibid, "")
            If dt.Rows.Count = 0 Then

                Return StatusCode(Net.HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function
        ''' <summary>
        ''' รายการหนังสือใหม่ตรวจสอบสถานะดาวฝากด้วย user
        ''' </summary>
        <System.Web.Http.HttpGet()>
        <System.Web.Http.Route("api/GetItem/{bibid}/{userid}")>
        Function GetItemNew(bibid As String, userid As String) As IHttpActionResult
            ' Differs from GetValue only in passing userid as the second argument to GetItem; an
            ' empty table still gives 204 No Content.
            Dim c As New Cataloging
            Dim dt As New DataTable
            dt = c.GetItem(bibid, userid)
            If dt.Rows.Count = 0 Then

                Return StatusCode(Net.HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function
    End Class
End Namespace
