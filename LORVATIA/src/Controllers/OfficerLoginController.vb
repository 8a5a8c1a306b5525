Imports System.Data
Imports System.Net
Imports System.Web.Http
Imports System.Web.Http.Results
Imports System.Net.Http
Imports System.Net.Http.Formatting

Namespace Controllers
    ''' <summary>
    ''' Use for  check authentication login webservice
    ''' </summary>
    <APIAuthorize>
    Public Class OfficerLoginController
        Inherits System.Web.Http.ApiController
        Function PostValue(<FromBody> value As FormDataCollection) As IHttpActionResult

            ' FormDataCollection.Get returns Nothing for a missing key, so any absent field
            ' reaches Login as Nothing.
            Dim username As String = value.Get("username")
            Dim password As String = value.Get("password")
            Dim ipaddress As String = value.Get("IP")

            Dim dtUser As New DataTable
            Dim ds As New DataSet
            Dim ODB As New Officer
            dtUser = ODB.Login(username, password, ipaddress)

            ' A non-null table means Login answered. With rows, the table itself (not a copy) is
            ' renamed "officer", added, and returned as 200; with no rows the reply is 204.
            If Not IsNothing(dtUser) Then
                If dtUser.Rows.Count > 0 Then
                    dtUser.TableName = "officer"
                    ds.Tables.Add(dtUser)
                    Return Ok(ds)
                ElseIf (dtUser.Rows.Count = 0) Then
                    Return StatusCode(HttpStatusCode.NoContent)
                End If

            ElseIf (ODB.ErrMsg <> "" AndAlso ODB.ErrMsg = "500") Then
                ' A null table with ErrMsg equal to "500" is reported as a server error.
                Return StatusCode(HttpStatusCode.InternalServerError)
            Else
                ' Any other null result is a 401, with ErrMsg as the error message text.
                Return ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.Unauthorized, ODB.ErrMsg))
            End If

        End Function
    End Class
End Namespace
