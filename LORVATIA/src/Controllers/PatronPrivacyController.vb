Imports System.Net.Http.Formatting
Imports System.Web.Http

Namespace Controllers
<APIAuthorize>
Public Class PatronPrivacyController
    Inherits System.Web.Http.ApiController

    ' GET: api/PatronPrivacy/5
    Function GetValue(id As String) As IHttpActionResult
        Dim oCirculation As New Circulation

        Dim dtResult As New DataTable
        dtResult.Columns.Add("result")

        ' Whatever checkPrivacy returns goes into the single result column unchanged. There is no
        ' empty-case status here, so the answer is always 200.
        Dim result = oCirculation.checkPrivacy(id)
        dtResult.Rows.Add(result)
        Return Ok(dtResult)
    End Function

    Function PutValue(id As Integer, <FromBody()> value As FormDataCollection) As IHttpActionResult
        Dim flag As String = value.Get("flag")

        Dim oCirculation As New Circulation
        Dim dtResult As New DataTable
        dtResult.Columns.Add("result")
        ' Only "0" or "1" reach ConfigPrivacy. Any other or missing flag leaves result at its
        ' default False, and the response is "false" without an update being attempted.
        Dim vars As New List(Of String)({"0", "1"})
        Dim result As Boolean
        If vars.Contains(flag) Then
            result = oCirculation.ConfigPrivacy(id, CInt(flag))
        End If

        If result = "true" Then
            dtResult.Rows.Add("true")
        Else
            dtResult.Rows.Add("false")
        End If
        Return Ok(dtResult)
    End Function

End Class
End Namespace
