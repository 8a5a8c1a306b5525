Imports System.Web.Http
Imports System.Web.Http.Cors
Imports System.Data

Namespace Controllers
    ''' <summary>
    ''' Exposes basket operations over HTTP: adding, editing and removing basket entries, checking a
    ''' page string that yields a page count, listing baskets, counting baskets and requests, and
    ''' reading shipping cost through a nested controller. Every action creates its own
    ''' NDocumentDelivery, makes one call on it and, for writes, reads that same instance's ErrorMsg
    ''' to fill the response. Write actions answer 200 even when the operation fails. They report
    ''' the outcome in a one-row table whose result column holds True or False, so callers must read
    ''' that column rather than the status code. Read actions turn a missing or empty result into
    ''' 204.
    ''' </summary>
    <APIAuthorize()>
    Public Class NDDBasketController
        Inherits ApiController

        ' add or edit Basket
        <HttpPut> <Route("api/NDDAddBasket/{id}")>
        Public Function PutAddBasket(ByVal id As String, <FromBody()> ByVal value As NDDBasketData) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            Dim complete As Boolean
            ' Columns added by name alone are String typed, so the Boolean outcome is stored as
            ' the text "True" or "False". The third column echoes the basket entry id on success.
            Dim resultdt As New DataTable
            resultdt.Columns.Add("result")
            resultdt.Columns.Add("message")
            resultdt.Columns.Add("ddinbasketid")
            ' complete is reused: it is first True when the body is missing, then it holds
            ' AddBasket's outcome.
            complete = IsNothing(value)
            If complete Then
                resultdt.Rows.Add(complete, "No request data found")
                ' A missing body ends with a bare 400 response.
                Return BadRequest()
            End If
            complete = NDDController.AddBasket(id, value)
            If complete Then
                ' DDINBASKETID is read from the request object after AddBasket returns, so the
                ' response carries whatever value the object holds at that point.
                resultdt.Rows.Add(complete, "", value.DDINBASKETID)
            Else
                ' On failure the status is still 200. The message column carries the instance's
                ' ErrorMsg and the id column is blank.
                resultdt.Rows.Add(complete, NDDController.ErrorMsg, "")

            End If
            Return Ok(resultdt)
        End Function

        ''' <summary>
        ''' Editing takes both the owner id and the basket entry id from the route. Its response
        ''' table has only result and message columns.
        ''' </summary>
        <HttpPut> <Route("api/NDDEditBasket/{id}/{ddinbasketid}")>
        Public Function PutNDDEditBasket(ByVal id As String, ByVal ddinbasketid As String, <FromBody()> ByVal value As NDDBasketData) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            Dim complete As Boolean
            Dim resultdt As New DataTable
            resultdt.Columns.Add("result")
            resultdt.Columns.Add("message")
            complete = IsNothing(value)
            If complete Then
                resultdt.Rows.Add(complete, "No data found")
                Return BadRequest()

            End If

            complete = NDDController.EditBasket(id, ddinbasketid, value)
            If complete Then
                resultdt.Rows.Add(complete, "")
                Return Ok(resultdt)
            Else
                resultdt.Rows.Add(complete, NDDController.ErrorMsg)
                Return Ok(resultdt)
            End If


        End Function

        <HttpPut> <Route("api/NDDRemovefromBasket/{id}/{ddinbasketid}")>
        Public Function PutNDDRemovefromBasket(ByVal id As String, ByVal ddinbasketid As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            Dim complete As Boolean
            Dim resultdt As New DataTable
            resultdt.Columns.Add("result")
            resultdt.Columns.Add("message")

            ' Removal takes no body, so unlike add and edit there is no 400 path; every outcome
            ' returns 200 with True or False.
            complete = NDDController.RemovefromBasket(id, ddinbasketid)
            If complete Then
                resultdt.Rows.Add(complete, "")
                Return Ok(resultdt)
            Else
                resultdt.Rows.Add(complete, NDDController.ErrorMsg)
                Return Ok(resultdt)
            End If

        End Function

        ''' <summary>
        ''' The route has no {page} placeholder, so page binds from the query string, e.g.
        ''' api/NDDCheckPageformat/?page=value.
        ''' </summary>
        <HttpGet> <Route("api/NDDCheckPageformat/")>
        Public Function GetPageformat(ByVal page As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            Dim complete As Boolean
            Dim resultdt As New DataTable
            resultdt.Columns.Add("result")
            resultdt.Columns.Add("message")
            resultdt.Columns.Add("countpage")
            Dim countpage As Integer
            ' countpage starts at 0 and is handed to CheckPageformat; the value it holds
            ' afterwards is what the success row reports.
            complete = NDDController.CheckPageformat(page, countpage)
            If complete Then
                resultdt.Rows.Add(complete, "", countpage)
                Return Ok(resultdt)
            Else
                ' Rows.Add with two values leaves the countpage column null on failure.
                resultdt.Rows.Add(complete, NDDController.ErrorMsg)
                Return Ok(resultdt)

            End If
        End Function

        <HttpGet> <Route("api/NDDBasketlist/{id}")>
        Public Function GetBasketlist(ByVal id As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            ' Only a Nothing result yields 204 here; an empty DataSet is still returned with 200.
            ' The owner id is passed with an empty basket id, the reverse of GetBasket below.
            Dim dt As DataSet = NDDController.basketList(id, "")
            If IsNothing(dt) Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            Else
                Return Ok(dt)
            End If
        End Function

        <HttpGet> <Route("api/NDDBasketCount/{id}")>
        Public Function NDDBasketCount(ByVal id As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            Dim rows As Integer = NDDController.getUserbasketCount(id)
            ' A zero count is answered with 204 rather than 200 with 0, so a client sees 204
            ' wherever the count is zero.
            If rows = 0 Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            End If
            Return Ok(rows)
        End Function

        <HttpGet> <Route("api/NDDRequestHeaderCount/{id}")>
        Public Function NDDRequestHeaderCount(ByVal id As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            Dim rows As Integer = NDDController.getUserrequestCount(id)
            If rows = 0 Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            End If
            Return Ok(rows)
        End Function


        <HttpGet> <Route("api/NDDBasket/{ddbasketid}")>
        Public Function GetBasket(ByVal ddbasketid As String) As IHttpActionResult
            Dim NDDController As New NDocumentDelivery
            Dim dt As New DataTable
            dt = NDDController.basketList("", ddbasketid)
            ' Unlike GetBasketlist, an empty table also yields 204 here.
            If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                Return StatusCode(Net.HttpStatusCode.NoContent)
            End If
            Return Ok(dt)
        End Function

        ''' <summary>
        ''' Shipping-cost controller declared inside NDDBasketController. Its GetValue overloads
        ''' carry no Route attributes, so they are reached only through whatever convention route is
        ''' configured.
        ''' </summary>
        <APIAuthorize()>
        Public Class NDDShippingCostController
            Inherits ApiController

            ' GET api/<controller>
            Public Function GetValue() As IHttpActionResult
                Dim NDDController As New NDocumentDelivery
                ' The parameterless action passes an empty location id and returns the whole table
                ' it gets back.
                Dim dt As DataTable = NDDController.GetLocationShippingcost("")
                If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                    Return StatusCode(Net.HttpStatusCode.NoContent)
                End If
                Return Ok(dt)

            End Function

            ' GET api/<controller>/5
            Public Function GetValue(ByVal id As String) As IHttpActionResult
                Dim NDDController As New NDocumentDelivery
                Dim dt As DataTable = NDDController.GetLocationShippingcost(id)
                If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                    Return StatusCode(Net.HttpStatusCode.NoContent)
                End If
                ' Only the first row's second column is returned, a single value rather than the
                ' table; any further rows are ignored.
                Return Ok(dt(0)(1))

            End Function

        End Class

    End Class
End Namespace
