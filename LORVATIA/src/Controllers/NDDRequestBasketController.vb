Imports System.Web.Http
Imports System.Web.Http.Cors
Imports System.Collections.Generic
Imports System.Data
Imports System.Configuration

Namespace Controllers
    ''' <summary>
    ''' Handles the request side of document delivery: creating a request from a basket entry,
    ''' reading request headers, details, item lists and tracking, recording approval, rejection and
    ''' receipt, and answering yes/no checks. Each action builds its own NDocumentDelivery, makes
    ''' one call and then checks that instance's ErrorMsg. A non-empty ErrorMsg takes precedence
    ''' over the returned data, giving 500 even if rows came back. Read actions otherwise give 204
    ''' for a missing or empty table and name the table before returning it. The yes/no checks
    ''' always answer 200 and carry the verdict in a Result table.
    ''' </summary>
    <APIAuthorize()>
    Public Class NDDRequestBasketController
        Inherits ApiController
        ''' <summary>
        ''' The Result table's result column holds the strings "True" or "False". The returned
        ''' DataSet always carries both a Result and a RequestHeader table, and the latter is empty
        ''' when the add failed or produced no request id.
        ''' </summary>
        <HttpPost> <Route("api/NDDAddRequest/{id}/{ddinbasketid}")>
        Public Function AddRequest(ByVal id As String, ddinbasketid As String, <FromBody()> ByVal value As NDDRequestData) As IHttpActionResult
            Dim controller As New NDocumentDelivery
            Dim resultdt As New DataTable
            resultdt.Columns.Add("result")
            resultdt.Columns.Add("Message")
            ' ErrorMsg, not the returned id, decides success in the check below.
            Dim requestid = controller.AddRequest(id, ddinbasketid, value)
            'MemberHeader
            Dim ds As New DataSet
            ' dtheader starts as an empty, column-less table so it can always be named and added,
            ' even when no header is fetched.
            Dim dtheader As New DataTable
            If controller.ErrorMsg <> "" Then
                resultdt.Rows.Add("False", controller.ErrorMsg)

            Else
                If requestid <> "" Then
                    ' The new request's header is read with False as the third argument, the same
                    ' as the single-request read action.
                    dtheader = controller.GetRequestHeader(id, requestid, False)
                End If

                ' A success with an empty requestid still reports True, alongside an empty
                ' RequestHeader table.
                resultdt.Rows.Add("True", "")
            End If
            resultdt.TableName = "Result"
            dtheader.TableName = "RequestHeader"

            ds.Tables.Add(resultdt)
            ' Tables.Add throws if a table already belongs to another DataSet, and Copy yields a
            ' table with no owner whatever GetRequestHeader returned. As JSON the DataSet becomes
            ' an object keyed by table name, e.g. {"Result":[...],"RequestHeader":[...]}.
            ds.Tables.Add(dtheader.Copy)
            Return Ok(ds)
        End Function

        ' GET api/<controller>
        <HttpGet> <Route("api/NDDRequestHeader/{id}/{requestid}")>
        Public Function GetRequestHeader(ByVal id As String, requestid As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery

            ' ErrorMsg is checked before the rows, so a failed lookup gives 500 even if a table
            ' came back.
            Dim dt As DataTable = NDDController.GetRequestHeader(id, requestid, False)

            If NDDController.ErrorMsg <> "" Then
                Return StatusCode(Net.HttpStatusCode.InternalServerError)
            Else
                If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                    Return StatusCode(Net.HttpStatusCode.NoContent)
                Else
                    ' A DataTable must have a name to be serialized as XML, so naming it lets the
                    ' XML formatter handle the reply as well as JSON.
                    dt.TableName = "RequestHeader"
                    Return Ok(dt)
                End If


            End If


        End Function

        '(Dept and Member)
        '(Dept and CS)
        <HttpGet> <Route("api/NDDRequestHeader/{id}")>
        Public Function GetRequestHeader(ByVal id As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            ' An empty request id is passed, where the two-segment route supplies a real one.
            Dim dt As DataTable = NDDController.GetRequestHeader(id, "", False)
            If NDDController.ErrorMsg <> "" Then
                Return StatusCode(Net.HttpStatusCode.InternalServerError)
            Else
                If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                    Return StatusCode(Net.HttpStatusCode.NoContent)
                Else
                    dt.TableName = "RequestHeader"
                    Return Ok(dt)
                End If


            End If


        End Function

        '(Dept and Member)
        <HttpGet> <Route("api/NDDRequestHeaderActive/{id}")>
        Public Function GetRequestHeaderActive(ByVal id As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            Dim ds As New DataSet
            Dim dtres As New DataTable("Counts")
            dtres.Columns.Add("num")
            ' Passing True as the third argument sets this read apart from the other header reads,
            ' which pass False.
            Dim dt As DataTable = NDDController.GetRequestHeader(id, "", True)
            ' The Counts table holds one row with the header count as text; for example, three
            ' header rows give num "3".
            dtres.Rows.Add(dt.Rows.Count.ToString)
            dt.TableName = "RequestHeader"
            If NDDController.ErrorMsg <> "" Then
                Return StatusCode(Net.HttpStatusCode.InternalServerError)
            Else
                If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                    Return StatusCode(Net.HttpStatusCode.NoContent)
                Else
                    ' Counts is added first and RequestHeader second, and as JSON the DataSet
                    ' becomes an object with those two keys.
                    ds.Tables.Add(dtres)
                    ds.Tables.Add(dt)
                    Return Ok(ds)
                End If


            End If


        End Function

        '(Dept and Member)
        '(Dept and CS)
        <HttpGet> <Route("api/NDDRequestDetails/{id}")>
        Public Function GetRequestDetails(ByVal id As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            ' Details, both item-list reads and tracking share one shape: 500 on ErrorMsg, 204
            ' when empty, otherwise the named table.
            Dim dt As DataTable = NDDController.GetRequestDetails(id)
            If NDDController.ErrorMsg <> "" Then
                Return StatusCode(Net.HttpStatusCode.InternalServerError)
            Else
                If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                    Return StatusCode(Net.HttpStatusCode.NoContent)
                Else
                    dt.TableName = "RequestDetails"
                    Return Ok(dt)
                End If

            End If

        End Function
        <HttpGet> <Route("api/NDDItemList/{id}")>
        Public Function GetItemList(ByVal id As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            Dim dt As DataTable = NDDController.GetItemList(id)
            If NDDController.ErrorMsg <> "" Then
                Return StatusCode(Net.HttpStatusCode.InternalServerError)
            Else
                If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                    Return StatusCode(Net.HttpStatusCode.NoContent)
                Else
                    dt.TableName = "ItemList"
                    Return Ok(dt)
                End If
            End If
        End Function
        <HttpGet> <Route("api/NDDItemListBycode/{requestCode}")>
        Public Function GetItemListBycode(ByVal requestCode As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            ' The route segment is passed as a request code rather than the id used by
            ' GetItemList, yet the reply reuses the ItemList table name.
            Dim dt As DataTable = NDDController.GetItemListByRequestCode(requestCode)
            If NDDController.ErrorMsg <> "" Then
                Return StatusCode(Net.HttpStatusCode.InternalServerError)
            Else
                If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                    Return StatusCode(Net.HttpStatusCode.NoContent)
                Else
                    dt.TableName = "ItemList"
                    Return Ok(dt)
                End If
            End If
        End Function

        <HttpGet> <Route("api/NDDTracking/{id}")>
        Public Function NDDTracking(ByVal id As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            ' Tracking rows come back under the table name Tracking, and no rows means 204.
            Dim dt As DataTable = NDDController.GetNDDTracking(id)
            If NDDController.ErrorMsg <> "" Then
                Return StatusCode(Net.HttpStatusCode.InternalServerError)
            Else
                If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                    Return StatusCode(Net.HttpStatusCode.NoContent)
                Else
                    dt.TableName = "Tracking"
                    Return Ok(dt)
                End If

            End If

        End Function


        <HttpPut> <Route("api/NDDApproveChange/{id}")>
        Public Function NDDApproveChange(ByVal id As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            ' The call's return value is not used; success is judged only by ErrorMsg. Ok(200)
            ' sends the number 200 as the body along with status 200.
            NDDController.MemberApproveChange(id)
            If NDDController.ErrorMsg <> "" Then
                Return StatusCode(Net.HttpStatusCode.InternalServerError)
            Else
                Return Ok(200)
            End If

        End Function
        <HttpPut> <Route("api/NDDRejectChange/{id}")>
        Public Function NDDRejectChange(ByVal id As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            ' Mirrors the approve action: an empty ErrorMsg means success, and a failure gives 500
            ' without the message text.
            NDDController.MemberRejectChange(id)
            If NDDController.ErrorMsg <> "" Then
                Return StatusCode(Net.HttpStatusCode.InternalServerError)
            Else
                Return Ok(200)
            End If
        End Function

        <HttpGet> <Route("api/NDDRequestTypeOpen/")>
        Public Function NDDRequestTypeOpen() As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            ' Without an id, GetrequestTypeRequestAllowJ is used; the overload below calls
            ' GetRequestTypeRequestAllow with the id. Both reply under the table name
            ' RequestTypeOpen.
            Dim dt As DataTable = NDDController.GetrequestTypeRequestAllowJ()
            If NDDController.ErrorMsg <> "" Then
                Return StatusCode(Net.HttpStatusCode.InternalServerError)
            Else
                If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                    Return StatusCode(Net.HttpStatusCode.NoContent)
                Else
                    dt.TableName = "RequestTypeOpen"
                    Return Ok(dt)
                End If

            End If

        End Function

        <HttpGet> <Route("api/NDDRequestTypeOpen/{id}")>
        Public Function NDDRequestTypeOpen(ByVal id As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            Dim dt As DataTable = NDDController.GetRequestTypeRequestAllow(id)
            If NDDController.ErrorMsg <> "" Then
                Return StatusCode(Net.HttpStatusCode.InternalServerError)
            Else
                If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                    Return StatusCode(Net.HttpStatusCode.NoContent)
                Else
                    dt.TableName = "RequestTypeOpen"
                    Return Ok(dt)
                End If

            End If

        End Function


        <HttpGet> <Route("api/NDDTypeOpen/{id}")>
        Public Function NDDTypeOpen(ByVal id As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            Dim ds As New DataSet
            Dim items As List(Of String)
            ' The id is read as a comma-separated list, so "A,B,C" gives three items. Spaces are
            ' kept, so "A, B" yields "A" and " B", and "A,,B" keeps an empty middle item.
            items = id.Split(",").ToList
            If items.Count = 0 Then
                Return StatusCode(Net.HttpStatusCode.InternalServerError)
            Else


                Dim dt As DataTable = NDDController.GetNDDTypeOpen(items)
                If NDDController.ErrorMsg <> "" Then
                    Return StatusCode(Net.HttpStatusCode.InternalServerError)
                Else
                    If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                        Return StatusCode(Net.HttpStatusCode.NoContent)
                    Else
                        dt.TableName = "NDDtypeOpen"

                        ' The table is copied into a new DataSet, so the reply is an object keyed
                        ' NDDtypeOpen rather than a bare table.
                        ds.Tables.Add(dt.Copy)
                        Return Ok(ds)
                    End If

                End If
            End If

        End Function

        <HttpPost> <Route("api/NDDUserReceived/{id}/{requestid}")>
        Public Function NDDUserReceived(ByVal id As String, ByVal requestid As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            NDDController.UserReceived(id, requestid)
            If NDDController.ErrorMsg <> "" Then
                ' Unlike the approve and reject-change actions, a failure here sends ErrorMsg in
                ' the error body through CreateErrorResponse.
                Return ResponseMessage(Request.CreateErrorResponse(Net.HttpStatusCode.InternalServerError, NDDController.ErrorMsg))
            Else
                Return Ok(200)
            End If

        End Function
        <HttpGet> <Route("api/NDDPayslipURL/")>
        Public Function NDDPayslipURL() As IHttpActionResult
            Dim dt As New DataTable
            dt.Columns.Add("url")
            ' Joins two appSettings with a slash, e.g. "X" and "Y" give "X/Y". Nothing is trimmed,
            ' so a trailing slash on ImageUrl doubles up.
            Dim url = ConfigurationManager.AppSettings("ImageUrl") & "/" & ConfigurationManager.AppSettings("ImageDir")
            dt.Rows.Add(url)
            Return Ok(dt)
        End Function

        <HttpPost> <Route("api/NDDRejectRquest/{id}/{requestid}")>
        Public Function NDDRejectRquest(ByVal id As String, ByVal requestid As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            ' Same contract as NDDUserReceived: 200 with body 200 on success, or 500 with ErrorMsg
            ' otherwise.
            NDDController.RejectRequest(id, requestid)
            If NDDController.ErrorMsg <> "" Then
                Return ResponseMessage(Request.CreateErrorResponse(Net.HttpStatusCode.InternalServerError, NDDController.ErrorMsg))
            Else
                Return Ok(200)
            End If

        End Function

        <HttpGet> <Route("api/NDDAllowIfNotPaid/{id}")>
        Public Function NDDAllowIfNotPaid(ByVal id As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery

            Dim resultdt As New DataTable
            resultdt.Columns.Add("result")
            resultdt.Columns.Add("Message")

            ' A False from checkNotPay blocks the user with a fixed Thai notice about outstanding
            ' charges, and any other result allows. The reply is always 200, so the verdict lives
            ' only in the result column.
            If NDDController.checkNotPay(id) = False Then
                resultdt.Rows.Add("False", "มีค่าบริการค้างชำระ")
            Else
                resultdt.Rows.Add("True", "")
            End If
            Dim ds As New DataSet
            resultdt.TableName = "Result"

            ds.Tables.Add(resultdt)
            Return Ok(ds)
        End Function

        <HttpGet> <Route("api/NDDAllowIfNotReceived/{id}")>
        Public Function NDDAllowIfNotReceived(ByVal id As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery

            Dim resultdt As New DataTable
            resultdt.Columns.Add("result")
            resultdt.Columns.Add("Message")

            ' A False from checkContinueRequest blocks the user with a Thai notice asking them to
            ' confirm receipt of pending items first.
            If NDDController.checkContinueRequest(id) = False Then
                resultdt.Rows.Add("False", "มีรายการค้างรับ โปรดกดรับรายการก่อนดำเนินการ")
            Else
                resultdt.Rows.Add("True", "")
            End If
            Dim ds As New DataSet
            resultdt.TableName = "Result"

            ds.Tables.Add(resultdt)
            Return Ok(ds)
        End Function

        <HttpGet> <Route("api/NDDRDQuota/{id}/{ddbasketid}")>
        Public Function NDDRDQuota(ByVal id As String, ddbasketid As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery

            Dim resultdt As New DataTable
            resultdt.Columns.Add("result")
            resultdt.Columns.Add("Message")
            ' The verdict comes from text: an empty string from CheckMaxRequest allows, and any
            ' other string is itself the refusal message.
            Dim msg = NDDController.CheckMaxRequest(id, ddbasketid)
            If msg <> "" Then
                resultdt.Rows.Add("False", msg)

            Else
                resultdt.Rows.Add("True", "")
            End If
            Dim ds As New DataSet
            resultdt.TableName = "Result"

            ds.Tables.Add(resultdt)
            Return Ok(ds)
        End Function

        <HttpGet> <Route("api/RDRequestAlert/")>
        Public Function RDRequestAlert() As IHttpActionResult
            ' Returns the RdRequestAlert parameter exactly as getParameter yields it, with no
            ' check on its value.
            Dim msg = GlobalVar.getParameter("RdRequestAlert")
            Return Ok(msg)
        End Function

    End Class
End Namespace
