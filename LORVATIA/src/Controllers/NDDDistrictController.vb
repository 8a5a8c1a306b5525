Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class NDDDistrictController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' The two GetValue overloads are told apart by whether a districtid value is supplied;
        ''' without one the call passes "" for both the district and the province argument.
        ''' </summary>
        Function GetValue() As IHttpActionResult
            Dim ndd As New NDocumentDelivery
            Dim dt As New DataTable
            dt = ndd.GetDistrict("", "")
            If dt.Rows.Count = 0 Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function
        ''' <summary>
        ''' Filters by district only, leaving the province argument as "". An empty table gives 204
        ''' here and in both other actions of this file.
        ''' </summary>
        Function GetValue(districtid As String) As IHttpActionResult
            Dim ndd As New NDocumentDelivery
            Dim dt As New DataTable
            dt = ndd.GetDistrict(districtid, "")
            If dt.Rows.Count = 0 Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function

    End Class
    ''' <summary>
    ''' A separate controller gives the province lookup its own route; it calls the same GetDistrict
    ''' with the district argument empty and the province filled, the reverse of the overload above.
    ''' </summary>
    Public Class NDDDistrictbyProvinceController
        Inherits System.Web.Http.ApiController


        Function GetValue(provinceid As String) As IHttpActionResult
            Dim ndd As New NDocumentDelivery
            Dim dt As New DataTable
            dt = ndd.GetDistrict("", provinceid)
            If dt.Rows.Count = 0 Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function

    End Class
End Namespace
