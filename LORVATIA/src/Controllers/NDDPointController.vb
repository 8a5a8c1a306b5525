Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Namespace Controllers
<APIAuthorize>
Public Class NDDPointController
    Inherits System.Web.Http.ApiController


    ''' <summary>
    ''' This form passes an empty string to GetDDPoint, where the overload below passes the point
    ''' id. The rows are wrapped in a DataSet as table "pointinfo".
    ''' </summary>
    <Web.Http.HttpGet>
    <Web.Http.Route("api/NDDPointInfo/")>
    Function NDDPointInfo() As IHttpActionResult
        Dim oNDD As New NDocumentDelivery
        Dim dtResult As New DataTable
        Dim dsResult As New DataSet
        dtResult = oNDD.GetDDPoint("")
        If dtResult.Rows.Count = 0 Then
            Return StatusCode(HttpStatusCode.NoContent)
        Else
            ' Naming the table before adding it fixes the name the serialized DataSet uses, so
            ' clients read the rows under "pointinfo".
            dtResult.TableName = "pointinfo"
            dsResult.Tables.Add(dtResult)
            Return Ok(dsResult)
        End If

    End Function


    ''' <summary>
    ''' Same as the list form, but filters by pointid converted to text.
    ''' </summary>
    <Web.Http.HttpGet>
    <Web.Http.Route("api/NDDPointInfo/{pointid}")>
    Function NDDPointInfo(pointid As Integer) As IHttpActionResult
        Dim oNDD As New NDocumentDelivery
        Dim dtResult As New DataTable
        Dim dsResult As New DataSet
        dtResult = oNDD.GetDDPoint(pointid.ToString)
        If dtResult.Rows.Count = 0 Then
            Return StatusCode(HttpStatusCode.NoContent)
        Else
            dtResult.TableName = "pointinfo"
            ' A DataTable can belong to only one DataSet, so adding a copy avoids an exception if
            ' the returned table already belongs to one.
            dsResult.Tables.Add(dtResult.Copy)
            Return Ok(dsResult)
        End If

    End Function

    ''' <summary>
    ''' Returns the points for a location as table "point", or 204 when there are none.
    ''' </summary>
    <Web.Http.HttpGet>
    <Web.Http.Route("api/NDDPointShow/{locationid}")>
    Function NDDPointShow(locationid As Integer) As IHttpActionResult
        Dim oNDD As New NDocumentDelivery
        Dim dtResult As New DataTable
        Dim dsResult As New DataSet
        dtResult = oNDD.ShowPoint(locationid.ToString)
        If dtResult.Rows.Count = 0 Then
            Return StatusCode(HttpStatusCode.NoContent)
        Else
            dtResult.TableName = "point"
            dsResult.Tables.Add(dtResult.Copy)
            Return Ok(dsResult)
        End If

    End Function


    ''' <summary>
    ''' Returns the delivery times for a location and point pair as table "delivertime", or 204 when
    ''' there are none.
    ''' </summary>
    <Web.Http.HttpGet>
    <Web.Http.Route("api/NDDPointTimeShow/{locationid}/{pointid}")>
    Function NDDPointTimeShow(locationid As Integer, pointid As Integer) As IHttpActionResult
        Dim oNDD As New NDocumentDelivery
        Dim dtResult As New DataTable
        Dim dsResult As New DataSet
        dtResult = oNDD.ShowPointtime(locationid.ToString, pointid.ToString)
        If dtResult.Rows.Count = 0 Then
            Return StatusCode(HttpStatusCode.NoContent)
        Else
            dtResult.TableName = "delivertime"
            dsResult.Tables.Add(dtResult.Copy)
            Return Ok(dsResult)
        End If

    End Function

    ''' <summary>
    ''' Accepts the pay slip as a body of type PaySlipImageData. A body without ImageData is
    ''' rejected with 400 before anything is stored.
    ''' </summary>
    <Web.Http.HttpPost>
    <Web.Http.Route("api/NDDPaySlipUpload/{requestid}/")>
    Function NDDGetImage(requestid As Integer, <FromBody()> payslip As PaySlipImageData) As IHttpActionResult
        Dim onDD As New NDocumentDelivery
        If payslip.ImageData Is Nothing Then
            Return StatusCode(HttpStatusCode.BadRequest)
        End If

        Try

            ' The image is stored first, and updatePayStatus runs only after UploadFile returns
            ' True. That call records payslip.Imagename against requestid.
            If Not onDD.UploadFile(payslip, NDocumentDelivery.ImagetypeUpload.PaySlip) Then
                Return StatusCode(HttpStatusCode.InternalServerError)
            End If
            onDD.updatePayStatus(requestid, payslip.Imagename)
        Catch ex As Exception
            Return StatusCode(HttpStatusCode.InternalServerError)
        End Try
        Return Ok()

    End Function

    ''' <summary>
    ''' Multipart form of the pay slip upload. Only the first posted file is read, so extra files
    ''' are ignored; a missing or zero-length file gives 400.
    ''' </summary>
    <Web.Http.HttpPost>
    <Web.Http.Route("api/NDDPaySlipUploadFile/{requestid}/")>
    Function NDDGetImage(requestid As Integer) As IHttpActionResult
        Dim onDD As New NDocumentDelivery
        Dim postedFile As HttpPostedFile
        postedFile = If(HttpContext.Current.Request.Files.Count > 0, HttpContext.Current.Request.Files(0), Nothing)
        If postedFile Is Nothing OrElse postedFile.ContentLength <= 0 Then
            Return StatusCode(HttpStatusCode.BadRequest)
        End If

        Try

            If Not onDD.UploadFile(postedFile, NDocumentDelivery.ImagetypeUpload.PaySlip) Then
                Return StatusCode(HttpStatusCode.InternalServerError)
            End If
            ' The file name sent by the client is what gets recorded against the request.
            onDD.updatePayStatus(requestid, postedFile.FileName)
        Catch ex As Exception
            Return StatusCode(HttpStatusCode.InternalServerError)
        End Try
        Return Ok()

    End Function

    ''' <summary>
    ''' Saves only .jpg, .jpeg or .png uploads, with the extension compared in lower case. Each file
    ''' goes under a new GUID name in the imageslip folder of the FileDir setting, and the method
    ''' returns its relative web path or Nothing.
    ''' </summary>
    <Web.Http.HttpPost>
    <Web.Http.Route("api/NDDUpload/")>
    Public Function UploadFile() As String
        Dim postedFile As HttpPostedFile
        postedFile = If(HttpContext.Current.Request.Files.Count > 0, HttpContext.Current.Request.Files(0), Nothing)
        Dim fileName As String = Nothing
        If postedFile IsNot Nothing AndAlso postedFile.ContentLength > 0 AndAlso {".jpg", ".jpeg", ".png"}.Contains(IO.Path.GetExtension(postedFile.FileName).ToLower) Then

            ' Example: a posted "Slip.PNG" is saved as a 32-hex-digit GUID (format "N", no
            ' hyphens) followed by ".png". The client's file name is never used on disk, and two
            ' uploads do not share a name.
            fileName = Guid.NewGuid.ToString("N") & IO.Path.GetExtension(postedFile.FileName).ToLower

            Dim filePath As String = System.Configuration.ConfigurationManager.AppSettings.Item("FileDir") & "\imageslip\" & fileName
            postedFile.SaveAs(filePath)

        End If
        ' A rejected or absent file returns Nothing rather than an error status, so callers must
        ' test the string. A saved file returns "/imageslip/<guid>.<ext>".
        If fileName Is Nothing Then
            Return Nothing
        Else
            Return "/" & "imageslip" & "/" & fileName
        End If

    End Function


    ''' <summary>
    ''' Runs GrabReceivefortransit for the officer and request. Failure is read from ErrorMsg after
    ''' the call, and that message is sent back in the body of the 500 response.
    ''' </summary>
    <Web.Http.HttpPost>
    <Web.Http.Route("api/NDDReceivefortransit/{officerid}/{requestid}")>
    Function NDDReceivefortransit(officerid As String, requestid As String) As IHttpActionResult
        Dim oNDD As New NDocumentDelivery
        Try
            oNDD.GrabReceivefortransit(officerid, requestid)
            If oNDD.ErrorMsg <> "" Then
                Return ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.InternalServerError, oNDD.ErrorMsg))
            End If
        Catch ex As Exception
            Return StatusCode(HttpStatusCode.InternalServerError)
        End Try
        Return Ok()
    End Function

    ''' <summary>
    ''' Officer, delivery date and time come from the body, while the point comes from the route.
    ''' The response pairs a one-row "Counts" table holding the row count with the orders, named
    ''' "delivertime".
    ''' </summary>
    <Web.Http.HttpPost>
    <Web.Http.Route("api/NDDGrabOrderInPoint/{pointid}")>
    Function NDDGrabOrderInPoint(pointid As String, <FromBody()> value As OrderInPoint) As IHttpActionResult
        Dim deliveryofficer = value.Officerid
        Dim deliverydate = value.Deliverydate
        Dim deliverytime = value.Deliverytime
        Dim oNDD As New NDocumentDelivery
        Dim dtResult As New DataTable
        Dim dsResult As New DataSet
        dtResult = oNDD.GetOrderInpoint(pointid, deliveryofficer, deliverydate, deliverytime)
        If dtResult.Rows.Count = 0 Then
            Return StatusCode(HttpStatusCode.NoContent)
        Else
            Dim dtCount As New DataTable("Counts")
            dtCount.Columns.Add("num")
            ' Example: five matching orders give Counts.num = "5". The count is stored as text
            ' because the column was added without a type, and DataColumn defaults to String.
            dtCount.Rows.Add(dtResult.Rows.Count.ToString)
            dtResult.TableName = "delivertime"
            ' Counts is added before the orders, so it is the first table in the serialized
            ' DataSet.
            dsResult.Tables.Add(dtCount)
            dsResult.Tables.Add(dtResult.Copy)
            Return Ok(dsResult)
        End If

    End Function


    ''' <summary>
    ''' Multipart signature upload. It stores the first posted file as a Signature image, then
    ''' records its file name on the request; either step returning False yields 500.
    ''' </summary>
    <Web.Http.HttpPost>
    <Web.Http.Route("api/NDDUploadSignature/{requestid}")>
    Function NDDUploadSignature(requestid As Integer) As IHttpActionResult
        Dim oNDD As New NDocumentDelivery
        Dim postedFile As HttpPostedFile
        postedFile = If(HttpContext.Current.Request.Files.Count > 0, HttpContext.Current.Request.Files(0), Nothing)
        If postedFile Is Nothing OrElse postedFile.ContentLength <= 0 Then
            Return StatusCode(HttpStatusCode.BadRequest)
        End If

        Try

            If Not oNDD.UploadFile(postedFile, NDocumentDelivery.ImagetypeUpload.Signature) Then
                Return StatusCode(HttpStatusCode.InternalServerError)
            End If
            ' An empty string is passed as the third argument, where the route with a deliverid
            ' passes that id.
            If Not oNDD.updateSignature(requestid, postedFile.FileName, "") Then Return StatusCode(HttpStatusCode.InternalServerError)
        Catch ex As Exception
            Return StatusCode(HttpStatusCode.InternalServerError)
        End Try
        Return Ok()
    End Function

    ''' <summary>
    ''' Signature upload from a PaySlipImageData body with no delivery id. It follows the pay slip
    ''' body endpoint, but stores the image as Signature and records it through updateSignature.
    ''' </summary>
    <Web.Http.HttpPost>
    <Web.Http.Route("api/NDDUploadSignatureBase64/{requestid}")>
    Function NDDUploadSignatureBase64(requestid As Integer, <FromBody()> payslip As PaySlipImageData) As IHttpActionResult
        Dim oNDD As New NDocumentDelivery
        If payslip.ImageData Is Nothing Then
            Return StatusCode(HttpStatusCode.BadRequest)
        End If

        Try
            If Not oNDD.UploadFile(payslip, NDocumentDelivery.ImagetypeUpload.Signature) Then
                Return StatusCode(HttpStatusCode.InternalServerError)
            End If
            If Not oNDD.updateSignature(requestid, payslip.Imagename, "") Then Return StatusCode(HttpStatusCode.InternalServerError)
        Catch ex As Exception
            Return StatusCode(HttpStatusCode.InternalServerError)
        End Try
        Return Ok()
    End Function
    ''' <summary>
    ''' Same as the overload above, but passes the integer deliverid from the route to
    ''' updateSignature.
    ''' </summary>
    <Web.Http.HttpPost>
    <Web.Http.Route("api/NDDUploadSignatureBase64/{requestid}/{deliverid}")>
    Function NDDUploadSignatureBase64(requestid As Integer, deliverid As Integer, <FromBody()> payslip As PaySlipImageData) As IHttpActionResult
        Dim oNDD As New NDocumentDelivery
        If payslip.ImageData Is Nothing Then
            Return StatusCode(HttpStatusCode.BadRequest)
        End If

        Try
            If Not oNDD.UploadFile(payslip, NDocumentDelivery.ImagetypeUpload.Signature) Then
                Return StatusCode(HttpStatusCode.InternalServerError)
            End If
            If Not oNDD.updateSignature(requestid, payslip.Imagename, deliverid) Then Return StatusCode(HttpStatusCode.InternalServerError)
        Catch ex As Exception
            Return StatusCode(HttpStatusCode.InternalServerError)
        End Try
        Return Ok()
    End Function


    ''' <summary>
    ''' Both lookups run before the empty check. If there are no date rows the answer is 204, even
    ''' when GetOrderIntransitbyOfficer returned text.
    ''' </summary>
    <Web.Http.HttpGet>
    <Web.Http.Route("api/PointIntransitDate/{officerid}/")>
    Function NDDPointIntransitDate(officerid As String) As IHttpActionResult
        Dim oNDD As New NDocumentDelivery
        Dim dtResult As New DataTable
        Dim intransitorder As String = ""
        Dim intransitdates As New List(Of Intransitlist)
        dtResult = oNDD.GetGroupDate(officerid)
        intransitorder = oNDD.GetOrderIntransitbyOfficer(officerid)
        If dtResult.Rows.Count = 0 Then
            Return StatusCode(HttpStatusCode.NoContent)
        Else
            ' Each row must have deliverdate and DisplayDate columns. Both go through ToString, so
            ' a DBNull becomes an empty string.
            For Each row As DataRow In dtResult.Rows
                Dim intransitdate As New Intransitlist
                intransitdate.Intransit = row("deliverdate").ToString
                intransitdate.DisplayDate = row("DisplayDate").ToString
                intransitdates.Add(intransitdate)
            Next
            Dim intransitresult As New IntransitResult
            intransitresult.Intransits = intransitdates
            intransitresult.IntransitOrder = intransitorder
            Return Ok(intransitresult)
        End If

    End Function


    ''' <summary>
    ''' deliverdate is a route segment kept as text and passed unchanged to GetIntransitlistbyDate.
    ''' The rows come back as table "PointIntransit".
    ''' </summary>
    <Web.Http.HttpGet>
    <Web.Http.Route("api/PointIntransitOrder/{officerid}/{deliverdate}")>
    Function NDDPointIntransitOrder(officerid As String, deliverdate As String) As IHttpActionResult
        Dim oNDD As New NDocumentDelivery
        Dim dtResult As New DataTable
        Dim dsResult As New DataSet
        dtResult = oNDD.GetIntransitlistbyDate(officerid, deliverdate)
        If dtResult.Rows.Count = 0 Then
            Return StatusCode(HttpStatusCode.NoContent)
        Else
            dtResult.TableName = "PointIntransit"
            dsResult.Tables.Add(dtResult.Copy)
            Return Ok(dsResult)
        End If

    End Function


    <Web.Http.HttpGet>
    <Web.Http.Route("api/NDDGetStaffNote/{requestid}")>
    Function NDDGetStaffNote(requestid As String) As IHttpActionResult
        ' The assignment converts the text to Integer implicitly, so a non-numeric requestid
        ' throws and is answered with 400.
        Try
            Dim Iid As Integer = requestid
        Catch ex As Exception
            Return BadRequest()
        End Try
        Dim sstaffnote As String = ""
        Dim onDD As New NDocumentDelivery
        sstaffnote = onDD.getStaffNote(requestid)
        ' An empty note is reported as 204. Otherwise the note is returned in a StaffNote under
        ' jn, beside the requestid text as received.
        If sstaffnote = "" Then
            Return StatusCode(HttpStatusCode.NoContent)
        End If
        Dim staffnote As New StaffNote
        staffnote.Requestid = requestid
        staffnote.jn = sstaffnote
        Return Ok(staffnote)
    End Function


    <Web.Http.HttpGet>
    <Web.Http.Route("api/NDDRequestDetailsByCode/{requestCode}")>
    Function GetRequestDetailsByCode(requestCode As String) As IHttpActionResult
        Dim oNDD As New NDocumentDelivery
        Dim dt As DataTable = oNDD.GetRequestDetailsByCode(requestCode)
        Dim rst As New RequestDetail
        ' ErrorMsg is checked before the table, so a lookup error gives 500 even if rows came
        ' back. A Nothing or empty table gives 204.
        If oNDD.ErrorMsg <> "" Then
            Return StatusCode(HttpStatusCode.InternalServerError)
        Else
            If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                ' Only the first row is mapped, and any further rows are dropped. Each field goes
                ' through ToString, so a DBNull becomes "".
                rst.REQUESTID = dt.Rows(0)("REQUESTID").ToString
                rst.REQUESTCODE = dt.Rows(0)("REQUESTCODE").ToString
                rst.POINTID = dt.Rows(0)("POINTID").ToString
                rst.POINTNAME = dt.Rows(0)("POINTNAME").ToString
                rst.POINTDELVDATE = dt.Rows(0)("POINTDELVDATE").ToString
                rst.POINTDELVTIME = dt.Rows(0)("POINTDELVTIME").ToString
                Return Ok(rst)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the Boolean from CheckDelivered as the body. A non-empty ErrorMsg or an exception
    ''' gives 500 instead.
    ''' </summary>
    <Web.Http.HttpPost>
    <Web.Http.Route("api/CheckDelivered/{requestcode}")>
    Function CheckDelivered(requestcode As String) As IHttpActionResult
        Dim oNDD As New NDocumentDelivery
        Dim blnDelivered As Boolean
        Try
            blnDelivered = oNDD.CheckDelivered(requestcode)
            If oNDD.ErrorMsg <> "" Then
                Return StatusCode(HttpStatusCode.InternalServerError)
            End If
        Catch ex As Exception
            Return StatusCode(HttpStatusCode.InternalServerError)
        End Try
        Return Ok(blnDelivered)
    End Function

    ''' <summary>
    ''' Lists delivery points as the single table of a DataSet. The 204 return inside Try leaves
    ''' before the final Ok is reached.
    ''' </summary>
    <Web.Http.HttpGet>
    <Web.Http.Route("api/DeliveryPoint/")>
    Function DeliveryPoint() As IHttpActionResult
        Dim oNDD As New NDocumentDelivery
        Dim dtResult As New DataTable
        Dim dsResult As New DataSet
        Try
            dtResult = oNDD.GetDeliveryPoint
            If dtResult.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                dsResult.Tables.Add(dtResult.Copy)
            End If
        Catch ex As Exception
            Return StatusCode(HttpStatusCode.InternalServerError)
        End Try
        Return Ok(dsResult)
    End Function

    ''' <summary>
    ''' Same shape as DeliveryPoint, filtered by the route pointid passed as text.
    ''' </summary>
    <Web.Http.HttpGet>
    <Web.Http.Route("api/PointOrder/{pointid}")>
    Function PointOrder(pointid As String) As IHttpActionResult
        Dim oNDD As New NDocumentDelivery
        Dim dtResult As New DataTable
        Dim dsResult As New DataSet
        Try
            dtResult = oNDD.GetPointOrder(pointid)
            If dtResult.Rows.Count = 0 Then
                Return StatusCode(HttpStatusCode.NoContent)
            Else
                dsResult.Tables.Add(dtResult.Copy)
            End If
        Catch ex As Exception
            Return StatusCode(HttpStatusCode.InternalServerError)
        End Try
        Return Ok(dsResult)
    End Function



    <Web.Http.HttpPost>
    <Web.Http.Route("api/NDDPointReceive/{officerid}/{requestid}/{pointid}")>
    Function NDDPointReceive(officerid As String, requestid As String, pointid As String) As IHttpActionResult
        ' A requestid containing "RD" is first passed to getRequestId, and its result is used in
        ' its place. Any other value goes to PointReceive unchanged.
        Dim resolvedRequestId = requestid
        Dim orequest As New NDocumentDelivery
        If requestid.IndexOf("RD") <> -1 Then
            ' This lookup runs outside the Try, so an exception here is not turned into 500 by the
            ' handler below.
            resolvedRequestId = orequest.getRequestId(requestid)
        End If
        Try
            orequest.PointReceive(officerid, resolvedRequestId, pointid)
            If orequest.ErrorMsg <> "" Then
                Return ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.InternalServerError, orequest.ErrorMsg))
            End If
        Catch ex As Exception
            Return StatusCode(HttpStatusCode.InternalServerError)
        End Try
        Return Ok()

    End Function
End Class
End Namespace
