Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports System.Configuration

Namespace Controllers
    ''' <summary>
    ''' Every action here runs APIAuthorizeAttribute first, so each call needs a valid Token header
    ''' unless env is dev.
    ''' </summary>
    <APIAuthorizeAttribute>
    Public Class SearchKeywordController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Query turns Ntk, Ntt and Nto into a DataTable, which SolrnetSearch receives with paging
        ''' and sort order. The whole DataSet from GetResult is returned, or 204 No Content when it
        ''' holds no tables.
        ''' </summary>
        <System.Web.Http.HttpPost>
        <System.Web.Http.Route("api/SearchKeyword")>
        Public Function PostRawBuffer(<FromBody> keyword As KeywordSerch) As IHttpActionResult
            Dim search As New Query
            Dim result As IHttpActionResult
            Dim _dt As New DataTable
            ' The empty table created above is discarded and replaced by this return value.
            _dt = search.AddToTableNtkNttNto(keyword.Ntk, keyword.Ntt, keyword.Nto)
            Dim solr_ = New SolrnetSearch(_dt, keyword.CurrentPage, keyword.RowPerPage, keyword.Orderby)
            If solr_.GetResult.Tables.Count = 0 Then
                result = StatusCode(Net.HttpStatusCode.NoContent)
            Else
                result = Ok(solr_.GetResult)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Same pipeline as PostRawBuffer, but SolrnetSearch gets a fifth argument of 1. The
        ''' outcome depends on GetCountRows rather than the table count. On success the count is
        ''' sent as a string beside GetResultBooks in a returnResult.
        ''' </summary>
        <System.Web.Http.HttpPost>
        <System.Web.Http.Route("api/Search")>
        Public Function PostSearch(<FromBody> keyword As KeywordSerch) As IHttpActionResult
            Dim search As New Query
            Dim result As IHttpActionResult
            Dim _dt As New DataTable
            _dt = search.AddToTableNtkNttNto(keyword.Ntk, keyword.Ntt, keyword.Nto)
            Dim solr_ = New SolrnetSearch(_dt, keyword.CurrentPage, keyword.RowPerPage, keyword.Orderby, 1)
            ' Zero rows gives 204 No Content with an empty body, not an empty list.
            If solr_.GetCountRows = 0 Then
                result = StatusCode(Net.HttpStatusCode.NoContent)
            Else
                Dim ret = New returnResult
                ret.Counts = solr_.GetCountRows.ToString
                ret.Display = solr_.GetResultBooks
                result = Ok(ret)
            End If
            Return result
        End Function

        ''' <summary>
        ''' SolrnetSearch is built from the single argument 1 with no search table. The response is
        ''' a dictionary with one key, "counts", holding the count as a string.
        ''' </summary>
        <System.Web.Http.HttpGet>
        <System.Web.Http.Route("api/books")>
        Public Function GetAllBooks() As IHttpActionResult
            Dim result As IHttpActionResult
            Dim solr_ = New SolrnetSearch(1)
            Dim rows As New Dictionary(Of String, String)
            ' The count is read before the error check. When GetErrorMsg is non-empty, the
            ' dictionary is dropped and 404 Not Found is returned.
            rows.Add("counts", solr_.GetCountRows().ToString())
            If solr_.GetErrorMsg = "" Then
                result = Ok(rows)
            Else
                result = NotFound()
            End If
            Return result
        End Function

        ''' <summary>
        ''' The mobile search variant passes 2 as the fifth argument. Besides the count and
        ''' GetResultBooks, its response carries the "Narrow" table from GetResult.
        ''' </summary>
        <System.Web.Http.HttpPost>
        <System.Web.Http.Route("api/SearchMB")>
        Public Function PostSearchMB(<FromBody> keyword As KeywordSerch) As IHttpActionResult
            Dim result As IHttpActionResult
            ' Ntt is a string, so Count here is its character count. An absent or empty Ntt is
            ' answered with 500, not 400, before any query runs.
            If keyword.Ntt Is Nothing OrElse keyword.Ntt.Count = 0 Then
                result = StatusCode(HttpStatusCode.InternalServerError)
            Else
                Dim search As New Query
                Dim _dt As New DataTable
                _dt = search.AddToTableNtkNttNto(keyword.Ntk, keyword.Ntt, keyword.Nto)
                Dim solr_ = New SolrnetSearch(_dt, keyword.CurrentPage, keyword.RowPerPage, keyword.Orderby, 2)
                If solr_.GetCountRows = 0 Then
                    result = StatusCode(HttpStatusCode.NoContent)
                Else
                    Dim ret = New returnResultMobileSearch
                    ret.Counts = solr_.GetCountRows.ToString
                    ret.Display = solr_.GetResultBooks
                    ' DataTableCollection's name indexer returns Nothing when no table is called
                    ' "Narrow", so Narrow is then sent as null.
                    ret.Narrow = solr_.GetResult.Tables("Narrow")
                    result = Ok(ret)
                End If
            End If
            Return result
        End Function
    End Class

    <APIAuthorizeAttribute>
    Public Class GetTopController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' There is no Route attribute here, so this action is reached only through the registered
        ''' route templates. By Web API convention, the Get prefix of its name makes it answer HTTP
        ''' GET. The integer id goes to GetSuggest as a string, and an empty table gives 204.
        ''' </summary>
        Public Function GetValue(id As Integer) As IHttpActionResult
            Dim result As IHttpActionResult
            Dim Catalog As New Cataloging
            Dim dt As New DataTable
            dt = Catalog.GetSuggest(id.ToString())
            If dt.Rows.Count = 0 Then
                result = StatusCode(HttpStatusCode.NoContent)
            Else
                result = Ok(dt)
            End If
            Return result
        End Function
    End Class

    ''' <summary>
    ''' The actions below share one order of checks. A userId of 0 gives 400 "Invalid input". A user
    ''' unknown to ContainUser gives 400 "Input not found". Only then does the actual operation run.
    ''' </summary>
    <APIAuthorizeAttribute>
    Public Class RecentSearchController
        Inherits System.Web.Http.ApiController

        <System.Web.Http.Route("api/RecentSearch/{userId}")>
        Public Function PutValue(userId As Int32, <FromBody> ByVal body As RequestRecentSearch) As IHttpActionResult
            Dim result As IHttpActionResult
            ' The search object is created before validation so the same instance serves both
            ' ContainUser and the operation.
            Dim solr_ = New SolrnetSearch
            If userId = 0 Then
                result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Invalid input"))
            ElseIf Not solr_.ContainUser(userId) Then
                result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Input not found"))
            Else
                If solr_.InsertRecentSearch(userId, body.keyword, 10) Then
                    result = StatusCode(HttpStatusCode.Created)
                Else
                    result = StatusCode(HttpStatusCode.InternalServerError)
                End If
            End If
            Return result
        End Function

        <System.Web.Http.Route("api/RecentSearch/{userId}")>
        Public Function GetValue(userId As Int32) As IHttpActionResult
            Dim result As IHttpActionResult
            Dim solr_ = New SolrnetSearch
            If userId = 0 Then
                result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Invalid input"))
            ElseIf Not solr_.ContainUser(userId) Then
                result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Input not found"))
            Else
                Dim dt = solr_.GetRecentSearch(userId, 10)
                If dt.Rows.Count = 0 Then
                    result = StatusCode(HttpStatusCode.NoContent)
                Else
                    result = Ok(dt)
                End If
            End If

            Return result
        End Function

        <System.Web.Http.Route("api/RecentSearch/{userId}/{recentId}")>
        Public Function DeleteValue(userId As Int32, recentId As Int32) As IHttpActionResult
            Dim result As IHttpActionResult
            Dim solr_ = New SolrnetSearch
            If userId = 0 Or recentId = 0 Then
                result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Invalid input"))
            ElseIf Not solr_.ContainUser(userId) Then
                result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Input not found"))
            ElseIf Not solr_.DeleteRecentSearch(userId, recentId) Then
                result = StatusCode(HttpStatusCode.InternalServerError)
            Else
                result = Ok()
            End If

            Return result
        End Function
    End Class

    <APIAuthorizeAttribute>
    Public Class UserTagController
        Inherits System.Web.Http.ApiController

        <System.Web.Http.Route("api/UserTag/{userId}")>
        Public Function GetValue(userId As Int32) As IHttpActionResult
            Dim result As IHttpActionResult
            Dim solr_ = New SolrnetSearch
            If userId = 0 Then
                result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Invalid input"))
            ElseIf Not solr_.ContainUser(userId) Then
                result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Input not found"))
            Else
                Dim dt = solr_.GetUserTag(userId)
                If dt.Rows.Count = 0 Then
                    result = StatusCode(HttpStatusCode.NoContent)

                Else
                    result = Ok(dt)
                End If
            End If

            Return result
        End Function

        <System.Web.Http.Route("api/UserTag/{userId}")>
        Public Function DeleteValue(userId As Int32, <FromBody> body As RequestUserTag)
            ' Declared without a type, so it is Object and takes whichever result type is assigned
            ' below.
            Dim result
            Dim solr_ = New SolrnetSearch
            If userId = 0 Then
                result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Invalid input"))
            ElseIf body Is Nothing OrElse body.listTag Is Nothing OrElse body.listTag.Length = 0 Then
                result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Invalid input"))
            ElseIf Not solr_.ContainUser(userId) Then
                result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Input not found"))
            ElseIf Not solr_.DeleteUserTag(userId, body.listTag) Then
                result = StatusCode(HttpStatusCode.InternalServerError)
            Else
                result = Ok()
            End If
            Return result
        End Function
    End Class

    <APIAuthorizeAttribute>
    Public Class TagBibInfoController
        Inherits System.Web.Http.ApiController

        <System.Web.Http.Route("api/TagBibInfo/{userId}")>
        Public Function PostValue(userId As Int32, <FromBody> body As RequestUserTag) As IHttpActionResult
            Dim result As IHttpActionResult
            Dim solr_ = New SolrnetSearch
            If userId = 0 Then
                result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Invalid input"))
            ElseIf body Is Nothing OrElse body.listTag Is Nothing OrElse body.listTag.Length = 0 Then
                result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Invalid input"))
            Else
                If Not solr_.ContainUser(userId) Then
                    result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Input not found"))
                Else
                    Dim dt = solr_.GetTagBibInfo(userId, body.listTag)
                    If dt.Rows.Count = 0 Then
                        result = StatusCode(HttpStatusCode.NoContent)

                    Else
                        result = Ok(dt)
                    End If
                End If
            End If
            Return result
        End Function
    End Class

    <APIAuthorizeAttribute>
    Public Class UserInfoController
        Inherits System.Web.Http.ApiController

        <System.Web.Http.Route("api/UserInfo/{userId}")>
        Public Function GetValue(userId As Int32) As IHttpActionResult
            Dim result As IHttpActionResult
            Dim solr_ = New SolrnetSearch
            If userId = 0 Then
                result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Invalid input"))
            Else
                Dim dt = solr_.GetUserInfo(userId)
                If dt.Rows.Count = 0 Then
                    result = StatusCode(HttpStatusCode.NoContent)

                Else
                    result = Ok(dt)
                End If
            End If

            Return result
        End Function

        <System.Web.Http.Route("api/UserInfo/{userId}")>
        Public Function PostValue(userId As Int32, <FromBody> body As RequestUserInfo) As IHttpActionResult
            Dim result As IHttpActionResult
            Dim solr_ = New SolrnetSearch
            If userId = 0 Then
                result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Invalid input"))
            ElseIf body Is Nothing OrElse body.UserInfo Is Nothing Then
                result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Invalid input"))
            Else
                If Not solr_.ContainUser(userId) Then
                    result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Input not found"))
                Else
                    Dim ret = solr_.UpdateUserInfo(userId, body)
                    If ret.statusCode <> HttpStatusCode.OK Then
                        result = ResponseMessage(Request.CreateResponse(ret.statusCode, ret))
                    Else
                        result = Ok(ret)
                    End If

                End If

            End If

            Return result
        End Function
    End Class

    <APIAuthorizeAttribute>
    Public Class UserPicController
        Inherits System.Web.Http.ApiController


        <System.Web.Http.Route("api/UserPic/{userId}")>
        <System.Web.Http.HttpPost>
        Public Function UploadFiles(userId As Int32) As IHttpActionResult
            Dim result As IHttpActionResult
            Dim solr_ As New SolrnetSearch
            If userId = 0 Then
                result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Invalid input"))
            ElseIf Not solr_.ContainUser(userId) Then
                result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Input not found"))
            Else
                Dim postedFile As System.Web.HttpPostedFile = If(Web.HttpContext.Current.Request.Files.Count > 0, Web.HttpContext.Current.Request.Files(0), Nothing)
                ' A missing file or an empty one of zero bytes is answered with the same 400
                ' "Input not found" used for unknown users.
                If postedFile Is Nothing OrElse postedFile.ContentLength <= 0 Then
                    result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Input not found"))
                Else

                    Dim fileExtension = IO.Path.GetExtension(postedFile.FileName)
                    ' The comparison is case-sensitive, so only all-lower or all-upper forms pass;
                    ' for example ".Jpg" is rejected with 400.
                    If fileExtension <> ".jpg" AndAlso fileExtension <> ".JPG" AndAlso fileExtension <> ".jpeg" AndAlso fileExtension <> ".JPEG" AndAlso fileExtension <> ".png" AndAlso fileExtension <> ".PNG" Then
                        result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Invalid input"))
                    Else
                        ' ImagesLocalDisk is joined directly to the folder name, so it must end
                        ' with a path separator. Each user gets one file name per extension.
                        Dim path As String = ConfigurationManager.AppSettings.Get("ImagesLocalDisk") & "opacmemberimages\" & userId & fileExtension
                        Try
                            postedFile.SaveAs(path)
                        Catch ex As Exception
                            ' A failed local save returns 500 at once, so the FTP step never runs.
                            Return ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.InternalServerError, "Upload failed"))
                        End Try
                        Dim opacFunc As New OpacFunction
                        ' The response URL is built only when UploadPicToFTP returns True.
                        ' Otherwise the locally saved file stays but the client gets 500.
                        If opacFunc.UploadPicToFTP(path.ToString(), userId.ToString, 7) Then
                            Dim path2 As String = String.Format("{0}/images/opacmemberimages/", ConfigurationManager.AppSettings("ImageUrl"))
                            ' CreateResponse serializes the URL string as the response body with
                            ' status 200.
                            result = ResponseMessage(Request.CreateResponse(HttpStatusCode.OK, path2 & userId & fileExtension))
                        Else
                            result = ResponseMessage(Request.CreateErrorResponse(HttpStatusCode.InternalServerError, "Upload failed"))
                        End If
                    End If
                End If

            End If
            Return result
        End Function

    End Class

    ''' <summary>
    ''' Plain holder for a keyword and a location, backed by the fields word_ and Location_.
    ''' </summary>
    Public Class autoComplete
        Dim word_, Location_ As String
        Public Property Keyword As String
            Get
                Return word_
            End Get
            Set(value As String)
                Me.word_ = value
            End Set
        End Property

        Public Property Location As String
            Get
                Return Me.Location_
            End Get
            Set(value As String)
                Me.Location_ = value
            End Set
        End Property


    End Class

    ''' <summary>
    ''' Extends the search body with an integer UserId; the inherited search fields are unchanged.
    ''' </summary>
    Public Class KeywordSearchMoblile
        Inherits KeywordSerch

        Private _userId As Integer
        Public Property UserId As Integer
            Get
                Return _userId
            End Get
            Set(value As Integer)
                _userId = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Bound from the request body of the search actions. Ntk, Ntt and Nto feed
    ''' Query.AddToTableNtkNttNto, while CurrentPage, RowPerPage and Orderby go straight to
    ''' SolrnetSearch. The integer fields default to 0 when omitted from the request.
    ''' </summary>
    Public Class KeywordSerch
        Private _ntk, _ntt, _nto, _orderby As String

        Private _currentPage, _rowPerPage As Integer
        Public Property Ntk() As String
            Get
                Return _ntk
            End Get
            Set(ByVal Value As String)
                _ntk = Value
            End Set
        End Property

        Public Property Ntt() As String
            Get
                Return _ntt
            End Get
            Set(ByVal Value As String)
                _ntt = Value
            End Set
        End Property

        Public Property Nto() As String
            Get
                Return _nto
            End Get
            Set(ByVal Value As String)
                _nto = Value
            End Set
        End Property
        Public Property CurrentPage() As Integer

            Get
                Return _currentPage
            End Get
            Set(ByVal Value As Integer)
                _currentPage = Value
            End Set
        End Property
        Public Property RowPerPage() As Integer

            Get
                Return _rowPerPage
            End Get
            Set(ByVal Value As Integer)
                _rowPerPage = Value
            End Set
        End Property
        Public Property Orderby() As String

            Get
                Return _orderby
            End Get
            Set(ByVal Value As String)
                _orderby = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Carries only an integer userId.
    ''' </summary>
    Public Class RequestRecentSearchTop10
        Private _userId As Integer
        Public Property userId() As Integer

            Get
                Return _userId
            End Get
            Set(ByVal Value As Integer)
                _userId = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Body of the recent-search PUT; its keyword is the value stored.
    ''' </summary>
    Public Class RequestRecentSearch
        Private _keyword As String
        Public Property keyword() As String

            Get
                Return _keyword
            End Get
            Set(ByVal Value As String)
                _keyword = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Shared body for tag deletion and TagBibInfo. listTag is one string rather than an array, and
    ''' both endpoints reject Nothing or an empty value.
    ''' </summary>
    Public Class RequestUserTag
        Private _listTag As String
        Public Property listTag() As String

            Get
                Return _listTag
            End Get
            Set(ByVal Value As String)
                _listTag = Value
            End Set
        End Property
    End Class


End Namespace
