Imports System.Net.Http.Formatting
Imports System.Web.Http

Namespace Controllers
<APIAuthorize>
Public Class UpdateUserPassController
    Inherits System.Web.Http.ApiController


    Function PutValue(id As Integer, <FromBody()> value As FormDataCollection) As IHttpActionResult
        Dim username As String = value.Get("username")
        Dim password As String = value.Get("password")

        Dim patronid As Integer = id

        Dim oCirculation As New Circulation
        Dim dtResult As New DataTable
        dtResult.Columns.Add("result")
        dtResult.Columns.Add("reason")
        ' Passes the form's username and password, with the route id, to UpdateUsernameAndPass and
        ' always answers 200.
        Dim result = oCirculation.UpdateUsernameAndPass(patronid, username, password)
        ' A return of "true" gives result "true" and an empty reason. Anything else is echoed back
        ' as the reason, with result "false".
        If result = "true" Then
            dtResult.Rows.Add("true", "")
        Else
            dtResult.Rows.Add("false", result)
        End If
        Return Ok(dtResult)
    End Function

End Class
End Namespace
