Imports System.Net
Imports System.Net.Http.Formatting
Imports System.Web.Http

Namespace Controllers
<APIAuthorize>
Public Class PatronDetailController
    Inherits System.Web.Http.ApiController

    ' GET: api/PatronDetail/5
    Function GetValue(id As Integer) As IHttpActionResult
        Dim oCirculation As New Circulation
        ' An empty result gives 204; otherwise the patron table is returned with 200.
        Dim dtResult As DataTable = oCirculation.PatronDetail(id.ToString)
        If dtResult.Rows.Count = 0 Then
            Return StatusCode(HttpStatusCode.NoContent)
        End If
        Return Ok(dtResult)
    End Function

    ' PUT: api/PatronDetail/5
    Function PutValue(id As Integer, <FromBody()> value As FormDataCollection) As IHttpActionResult
        Dim fname As String = value.Get("fname")
        Dim lname As String = value.Get("lname")
        Dim mobile As String = value.Get("mobile")
        Dim email As String = value.Get("email")
        Dim privacy As String = value.Get("privacyflag")

        Dim patronid As Integer = id

        Dim oCirculation As New Circulation
        Dim dtResult As New DataTable
        dtResult.Columns.Add("result")
        dtResult.Columns.Add("reason")
        ' Passes the five form fields and the route id to UpdatePatronData, then always answers
        ' 200 with a one-row result/reason table.
        Dim result = oCirculation.UpdatePatronData(patronid, fname, lname, mobile, email, privacy)
        ' UpdatePatronData reports success as the string "true". Any other string is sent to the
        ' client as the reason, with result "false".
        If result = "true" Then
            dtResult.Rows.Add("true", "")
        Else
            dtResult.Rows.Add("false", result)
        End If
        Return Ok(dtResult)
    End Function

End Class
End Namespace
