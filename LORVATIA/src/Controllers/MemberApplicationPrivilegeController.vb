Imports System.Data
Imports System.Net
Imports System.Web.Http
Imports System.Web.Http.Results

Namespace Controllers
    <APIAuthorize>
    Public Class MemberApplicationPrivilegeController
        Inherits ApiController
        ''' <summary>
        ''' The Post prefix makes this a POST action under Web API's naming convention.
        ''' </summary>
        Function PostValue(ByVal id As Integer) As IHttpActionResult
            Dim ds As New DataSet
            Dim opacMe As New MemberOPAC
            Dim dt As New DataTable
            ' Starts as True and is cleared only for a member with userstatus "1" whose expiry
            ' passes the check below; CheckPriv receives the final value.
            Dim notValid As Boolean = True
            dt = opacMe.CheckMember(id.ToString)

            ' An unknown member gives 204; otherwise only the first row is used.
            If dt.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                If dt.Rows(0).Item("userstatus").ToString = "1" Then
                    'ตรวจเช็คว่าหมดอายุหรือยัง
                    If dt.Rows(0).Item("expiredate").ToString = "" OrElse dt.Rows(0).Item("currentdate").ToString <= dt.Rows(0).Item("expiredate").ToString Then
                        ' An empty expiredate counts as never expiring. Otherwise the two values
                        ' are compared as strings, which matches date order only when both use the
                        ' same fixed-width, year-first format.
                        notValid = False
                    End If
                End If

                ' Copied so CheckPriv works on this request's own table and leaves
                ' GetApplication's table untouched; the copy is what the client receives. CStr
                ' needs a non-null pttypeid.
                Dim dtApp As DataTable = GetApplication.Copy
                CheckPriv(dtApp, CStr(dt.Rows(0).Item("pttypeid")), notValid)
                dt.TableName = "Member"
                ds.Tables.Add(dt.Copy)

                ds.Tables.Add(dtApp)
                Return Ok(ds)
            End If
        End Function
    End Class
End Namespace
