Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http

Namespace Controllers
<APIAuthorize>
Public Class NDDMemberPointController
    Inherits System.Web.Http.ApiController
    ''' <summary>
    ''' Looks up the contact point for the string id. An empty result becomes 204 No Content instead
    ''' of an empty 200.
    ''' </summary>
    Function GetValue(id As String) As IHttpActionResult
        Dim dtResult As New DataTable
        Dim opatron As New PatronInfo
        dtResult = opatron.GetContactPointid(id)
        If dtResult.Rows.Count = 0 Then
            Return StatusCode(HttpStatusCode.NoContent)
        Else
            Return Ok(dtResult)
        End If
    End Function

    Function PostValue(id As Integer, <FromBody()> value As FormDataCollection) As IHttpActionResult
        Dim pointid = value.Get("pointid")
        Dim opatron As New PatronInfo
        ' UpdateContactPointid signals success with an empty string, so any non-empty text is
        ' reported as 500. Success answers 201 Created with no body.
        Dim sresult = opatron.UpdateContactPointid(id, pointid)
        If sresult <> "" Then

            Return StatusCode(HttpStatusCode.InternalServerError)
        Else

            Return StatusCode(HttpStatusCode.Created)
        End If
    End Function
End Class
End Namespace
