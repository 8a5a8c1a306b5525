Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http
Namespace Controllers
    <APIAuthorize>
Public Class MemberLoginController
    Inherits System.Web.Http.ApiController

    Function PostValue(<FromBody()> value As FormDataCollection) As IHttpActionResult
        Dim username As String = value.Get("username")
        Dim password As String = value.Get("password")
        Dim dsResult As New DataSet
        Dim dtResult As New DataTable
        Dim oMember As New MemberOPAC
        dtResult = oMember.CheckMember(username, password)
        ' No row from CheckMember yields 204. On a match the response is a DataSet of two tables:
        ' the member rows, then the application table passed through CheckPriv for that member's
        ' type.
        If dtResult.Rows.Count = 0 Then
            Return StatusCode(HttpStatusCode.NoContent)
        Else
            dsResult.Tables.Add(dtResult.Copy)
            ' The application table is copied first, so whatever CheckPriv does to it acts on this
            ' request's copy rather than on the table GlobalVar returned. The type is keyed on the
            ' first row's pttypeid.
            Dim dtApp = GlobalVar.GetApplication().Copy
            GlobalVar.CheckPriv(dtApp, dtResult.Rows(0).Item("pttypeid"), False)
            dsResult.Tables.Add(dtApp)
            Return Ok(dsResult)
        End If
    End Function

End Class
End Namespace
