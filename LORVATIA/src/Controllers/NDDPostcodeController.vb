Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class NDDPostcodeController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' The parameterless overload calls GetPostcode with "", the other with the given
        ''' districtid; Web API picks between them by whether districtid is present.
        ''' </summary>
        Function GetValue() As IHttpActionResult
            Dim ndd As New NDocumentDelivery
            Dim dt As New DataTable
            dt = ndd.GetPostcode("")
            If dt.Rows.Count = 0 Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function
        Function GetValue(districtid As String) As IHttpActionResult
            Dim ndd As New NDocumentDelivery
            Dim dt As New DataTable
            dt = ndd.GetPostcode(districtid)
            ' Both actions answer an empty table with 204 No Content instead of 200.
            If dt.Rows.Count = 0 Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function

    End Class
End Namespace
