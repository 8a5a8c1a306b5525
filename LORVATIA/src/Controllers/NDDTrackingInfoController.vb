Imports System.Web.Http

Namespace Controllers
    <APIAuthorize>
    Public Class NDDTrackingInfoController
        Inherits System.Web.Http.ApiController

        ' GET: api/NDDTrackingInfo/5
        Function GetValue(Requestcode As String) As IHttpActionResult
            Dim ndd As New NDocumentDelivery
            Dim ds As New DataSet
            Dim dtT As New DataTable
            Dim dtR As New DataTable
            ' The Requestcode is first mapped to an internal id; "" means no such request and ends
            ' with 204.
            Dim ddrecid = ndd.GetDDrecid(Requestcode)
            If ddrecid = "" Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            End If
            dtR = ndd.GetDDRequestInfo(ddrecid)
            ' Both the request row and at least one tracking row are required; a request that has
            ' no tracking yet also gives 204.
            If dtR.Rows.Count = 0 Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            Else
                dtT = ndd.GetDDTracking(ddrecid)
                If dtT.Rows.Count = 0 Then
                    Return StatusCode(Net.HttpStatusCode.NoContent)
                Else
                    ' Names are set before copying so the copies keep them; Copy is used because
                    ' DataSet.Tables.Add throws if a table already belongs to another DataSet.
                    dtR.TableName = "ddrequest"
                    dtT.TableName = "tracking"
                    ds.Tables.Add(dtR.Copy)
                    ds.Tables.Add(dtT.Copy)
                    Return Ok(ds)
                End If
            End If

        End Function
    End Class
End Namespace
