Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class NDDProvinceController
        Inherits System.Web.Http.ApiController


        ''' <summary>
        ''' With no id, GetProvince receives "" and its table is returned, with 204 when it has no
        ''' rows.
        ''' </summary>
        Function GetValue() As IHttpActionResult
            Dim ndd As New NDocumentDelivery
            Dim dt As New DataTable
            dt = ndd.GetProvince("")
            If dt.Rows.Count = 0 Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function
        ''' <summary>
        ''' The integer id is converted with ToString before the lookup, so 12 is sent as "12" and
        ''' the lookup always gets digits, possibly with a leading minus sign.
        ''' </summary>
        Function GetValue(id As Integer) As IHttpActionResult
            Dim ndd As New NDocumentDelivery
            Dim dt As New DataTable
            dt = ndd.GetProvince(id.ToString)
            If dt.Rows.Count = 0 Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function

    End Class
End Namespace
