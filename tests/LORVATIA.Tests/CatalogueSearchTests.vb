Imports System.Web.Http

''' <summary>Catalogue search (Solr stand-in), keyword log, autosuggest, facets, OPAC user data, picture upload.</summary>
Public Class CatalogueSearchTests
    Private Shared ReadOnly server As HttpServer = MakeServer()
    ''' <summary>
    ''' This is the Solr base URL, to which Solr() appends the core and its update path.
    ''' </summary>
    Private Shared ReadOnly solrUrl As String = Configuration.ConfigurationManager.AppSettings("SolrUrl")

    Private Shared Function MakeServer() As HttpServer
        For Each s In {"solr.sh", "ftp.sh"}   ' start the stand-ins when the test command has not
            Dim dir = AppDomain.CurrentDomain.BaseDirectory
            ' Walks up from the test binary's folder until it finds one holding scripts/<name>.
            ' GetDirectoryName of a root gives Nothing, which ends the loop when no such folder
            ' exists.
            While dir IsNot Nothing AndAlso Not IO.File.Exists(IO.Path.Combine(dir, "scripts", s))
                ' The trailing slash is trimmed first, because GetDirectoryName of a path ending
                ' in a slash returns that same folder and the loop would never climb.
                dir = IO.Path.GetDirectoryName(dir.TrimEnd("/"c))
            End While
            ' A script runs only when its port refuses a connection, and the test waits for the
            ' script to exit before going on.
            If dir IsNot Nothing AndAlso Not Answers(s) Then Process.Start("sh", IO.Path.Combine(dir, "scripts", s)).WaitForExit()
        Next
        Dim config As New HttpConfiguration()
        WebApiConfig.Register(config)
        config.EnsureInitialized()
        Return New HttpServer(config)
    End Function

    ''' <summary>
    ''' Opens a plain TCP connection, to 8983 for solr.sh or 2121 for ftp.sh. Any failure to connect
    ''' counts as not answering.
    ''' </summary>
    Private Shared Function Answers(script As String) As Boolean
        Try
            Call New Sockets.TcpClient("127.0.0.1", If(script = "solr.sh", 8983, 2121)).Close()
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike Api.Send, this sends the body as JSON and always adds the Token header.
    ''' </summary>
    Private Function Json(method As String, url As String, tok As String, Optional body As Object = Nothing) As HttpResponseMessage
        Dim req As New HttpRequestMessage(New HttpMethod(method), "http://localhost/" & url)
        req.Headers.Add("Token", tok)
        If body IsNot Nothing Then req.Content = New StringContent(Newtonsoft.Json.JsonConvert.SerializeObject(body), Text.Encoding.UTF8, "application/json")
        Using client As New HttpClient(server, False)
            Return client.SendAsync(req).Result
        End Using
    End Function

    Private Sub Solr(core As String, body As String)
        Using wc As New WebClient With {.Encoding = Text.Encoding.UTF8}
            wc.Headers(HttpRequestHeader.ContentType) = "application/json"
            ' Posting with commit=true makes the added or deleted documents visible to the next
            ' search.
            wc.UploadString(solrUrl & "/" & core & "/update?commit=true", body)
        End Using
    End Sub

    ' Three records: two with the word lorvatiaq (books in Thai and English), one serial without it.
    Private Function Catalog() As String
        ' A document with an existing id replaces the earlier one, so each test can load the same
        ' three records again.
        Solr("catalog", "[{""id"":""8101"",""title"":""Zeta lorvatiaq river"",""author"":""Kim"",""subject"":[""Maps""],""mattype"":""Book"",""language"":""tha"",""location"":""81""}," &
                        "{""id"":""8102"",""title"":""Alpha lorvatiaq hills"",""author"":""Lee"",""addedauthor"":[""Ann""],""mattype"":""Book"",""language"":""eng"",""location"":""82""}," &
                        "{""id"":""8103"",""title"":""Alpine serial"",""author"":""Lorvatiaq Press"",""mattype"":""Serial"",""language"":""eng"",""location"":""81""}]")
        ' The token comes from Officer, which also resets officer 9000.
        Return Officer()
    End Function

    Private Function Search(term As String, Optional field As String = "title", Optional op As String = "", Optional page As Integer = 1, Optional rows As Integer = 10, Optional order As String = "") As Object
        ' Ntk, Ntt and Nto hold fields, terms and operators as lists split by |. For example,
        ' fields title|subject with terms lorvatiaq|maps and operators |NOT. CurrentPage and
        ' RowPerPage pick the slice, and Orderby sets the sort.
        Return New With {.Ntk = field, .Ntt = term, .Nto = op, .CurrentPage = page, .RowPerPage = rows, .Orderby = order}
    End Function

    <Fact>
    Sub KeywordSearchFindsTheTwoHitsWithFacetsOfTheHits()
        Dim tok = Catalog()
        Dim b = Body(Json("POST", "api/SearchKeyword", tok, Search("lorvatiaq")))
        ' The serial 8103 has the word only in its author, so a title search leaves it out.
        Assert.Contains("""BIBID"":""8101""", b) : Assert.Contains("""BIBID"":""8102""", b) : Assert.DoesNotContain("8103", b)
        ' Facets are counted within the hits: both hits are books, and one of them is English.
        Assert.Contains("{""FIELD"":""mattype"",""VALUE"":""Book"",""COUNT"":2}", b)
        Assert.Contains("{""FIELD"":""language"",""VALUE"":""eng"",""COUNT"":1}", b)
        b = Body(Json("POST", "api/Search", tok, Search("lorvatiaq", , , 2, 1, "title desc")))
        ' Sorted by title descending with one row per page, Zeta comes first, so page 2 holds
        ' Alpha. Counts still shows both hits.
        Assert.StartsWith("{""Counts"":""2"",""Display"":[{""Title"":""Alpha lorvatiaq hills"",""Author"":""Lee"",""AddedAuthor"":[{""Values"":""Ann""}]", b)
        ' An empty field also searches the serial's author, giving 3 hits and a Serial facet.
        b = Body(Json("POST", "api/SearchMB", tok, Search("lorvatiaq", "", , 1, 5, "title")))
        Assert.Contains("""Counts"":""3""", b)
        Assert.Contains("""Narrow"":[{""FIELD"":""mattype"",""VALUE"":""Book"",""COUNT"":2},{""FIELD"":""mattype"",""VALUE"":""Serial"",""COUNT"":1}", b)
        ' The hits are in ascending title order: Alpha, then Alpine, then Zeta.
        Assert.True(b.IndexOf("Alpha") < b.IndexOf("Alpine") AndAlso b.IndexOf("Alpine") < b.IndexOf("Zeta"))
        ' api/books reports a catalogue size of at least the three records loaded here.
        Assert.Matches("\{""counts"":""[3-9]\d*""\}", Body(Json("GET", "api/books", tok)))
    End Sub

    <Fact>
    Sub SearchRefusalsNoHitsAndOperators()
        Dim tok = Catalog()
        For Each url In {"api/SearchKeyword", "api/Search", "api/SearchMB", "api/BookKeywordSearch"}
            ' A term with no hits gives NoContent on all four endpoints.
            Assert.Equal(HttpStatusCode.NoContent, Json("POST", url, tok, Search("nowherezz")).StatusCode)
        Next
        ' An empty term on SearchMB gives a server error rather than NoContent.
        Assert.Equal(HttpStatusCode.InternalServerError, Json("POST", "api/SearchMB", tok, Search("")).StatusCode)
        ' river OR hills: both; lorvatiaq NOT subject maps: 8102 only (SearchMB too takes the operators)
        Assert.Contains("""Counts"":""2""", Body(Json("POST", "api/SearchMB", tok, Search("river|hills", "title|title", "|OR"))))
        Dim b = Body(Json("POST", "api/Search", tok, Search("lorvatiaq|maps", "title|subject", "|NOT")))
        Assert.Contains("""Counts"":""1""", b) : Assert.Contains("Alpha", b)
        ' The three lists are split in step. An entry whose term is blank is dropped along with
        ' its field and operator, and operators come out in upper case. So title|author|subject
        ' with a b| |c and |or|not gives title/a b/ and subject/c/NOT.
        Dim dt = New Query().AddToTableNtkNttNto("title|author|subject", "a b| |c", "|or|not")
        Assert.Equal({"title/a b/", "subject/c/NOT"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("Ntk") & "/" & r("Ntt") & "/" & r("Nto")).ToArray)
    End Sub

    <Fact>
    Sub BookKeywordSearchGivesHitsAndCountsAndLogsEachTerm()
        Dim tok = Catalog()
        Sql("delete from lib_keywordhistory where keyword in ('lorvatiaq', 'Lee')")
        ' lorvatiaq in the title AND Lee as author leaves only 8102.
        Dim b = Body(Json("POST", "api/BookKeywordSearch", tok, Search("lorvatiaq|Lee", "title|author", "|AND")))
        Assert.Contains("""OrderResult"":[{""BIBID"":""8102""", b) : Assert.Contains("""Counts"":[{""Count"":""1""}]", b)
        ' This endpoint returns no facets.
        Assert.DoesNotContain("Narrow", b)
        ' There is one history row per term, in the order sent: title for lorvatiaq, then author
        ' for Lee, each with source 1.
        Assert.Equal("title,1;author,1", Scalar("select string_agg(keyfield || ',' || source, ';' order by khid) from lib_keywordhistory where keyword in ('lorvatiaq', 'Lee')"))
    End Sub

    <Fact>
    Sub AutosuggestAndFacetDisplay()
        Dim tok = Catalog()
        ' The keyword alp matches Alpha and Alpine, listed in title order. Location 81 keeps only
        ' Alpine, and the number in the URL caps how many are returned.
        Assert.Equal("[{""SUGGEST"":""Alpha lorvatiaq hills""},{""SUGGEST"":""Alpine serial""}]", Body(Json("POST", "api/autosuggest/5", tok, New With {.Keyword = "alp", .Location = ""})))
        Assert.Equal("[{""SUGGEST"":""Alpine serial""}]", Body(Json("POST", "api/autosuggest/5", tok, New With {.Keyword = "alp", .Location = "81"})))
        ' A limit of 1 keeps only Alpha, and leaving Location out gives the same result as an
        ' empty one.
        Assert.Equal("[{""SUGGEST"":""Alpha lorvatiaq hills""}]", Body(Json("POST", "api/autosuggest/1", tok, New With {.Keyword = "alp"})))
        Dim b = Body(Json("GET", "api/FacetDisplay", tok))
        ' Facet counts cover the whole catalogue, which may hold other records, so the patterns
        ' accept any positive count.
        Assert.Matches("\{""FIELD"":""mattype"",""VALUE"":""Serial"",""COUNT"":[1-9]\d*\}", b)
        Assert.Contains("{""FIELD"":""location"",""VALUE"":""82"",""COUNT"":", b)
    End Sub

    ' OPAC user 8001 (password "secret") with two tags on 8101/8102; 8009 is no OPAC user.
    Private Function Users() As String
        Dim tok = Catalog()
        Sql("delete from lib_ptuser where userid = 8001", "insert into lib_ptuser(userid,memberid,username,password) values (8001,8001,'u8001','5ebe2294ecd0e0f08eab7690d2a6ee69')")
        ' All of user 8001's opacuser documents are deleted before adding, so tags left from
        ' earlier runs cannot change the counts.
        Solr("opacuser", "{""delete"":{""query"":""userid:8001""}}")
        Solr("opacuser", "[{""id"":""user_8001"",""doctype"":""user"",""userid"":8001,""firstname"":""Ann"",""email"":""a@x""}," &
                         "{""id"":""tag_8001_1"",""doctype"":""tag"",""userid"":8001,""tag"":""maps"",""bibid"":""8101""}," &
                         "{""id"":""tag_8001_2"",""doctype"":""tag"",""userid"":8001,""tag"":""to read"",""bibid"":""8101""}," &
                         "{""id"":""tag_8001_3"",""doctype"":""tag"",""userid"":8001,""tag"":""to read"",""bibid"":""8102""}]")
        Return tok
    End Function

    <Fact>
    Sub RecentSearchKeepsTheLastTenNewestFirst()
        Dim tok = Users()
        ' Twelve saves, each answered with Created.
        For i = 1 To 12
            Assert.Equal(HttpStatusCode.Created, Json("PUT", "api/RecentSearch/8001", tok, New With {.keyword = "k" & i}).StatusCode)
        Next
        Dim b = Body(Json("GET", "api/RecentSearch/8001", tok))
        ' Newest comes first: k12 with RECENTID 12. Only ten entries are kept, so k1 and k2 are
        ' gone.
        Assert.StartsWith("[{""RECENTID"":12,""KEYWORD"":""k12""", b)
        ' The quotes around k2 stop k12 from matching.
        Assert.Equal(10, Text.RegularExpressions.Regex.Matches(b, "RECENTID").Count) : Assert.DoesNotContain("""k2""", b)
        ' Deleting id 12 removes that entry, so the list then starts at 11.
        Assert.Equal(HttpStatusCode.OK, Json("DELETE", "api/RecentSearch/8001/12", tok).StatusCode)
        Assert.StartsWith("[{""RECENTID"":11,", Body(Json("GET", "api/RecentSearch/8001", tok)))
        ' User 0 and the non-OPAC user 8009 give BadRequest here, while UserInfo for 8009 gives
        ' NoContent further down.
        For Each url In {"api/RecentSearch/0", "api/RecentSearch/8009", "api/UserTag/8009", "api/UserInfo/0"}
            Assert.Equal(HttpStatusCode.BadRequest, Json("GET", url, tok).StatusCode)
        Next
        Assert.Equal(HttpStatusCode.BadRequest, Json("DELETE", "api/RecentSearch/8001/0", tok).StatusCode)
        Assert.Equal(HttpStatusCode.NoContent, Json("GET", "api/UserInfo/8009", tok).StatusCode)
    End Sub

    <Fact>
    Sub UserTagsListRecordsAndDelete()
        Dim tok = Users()
        ' Tags are counted across the user's records, most used first: to read on two records,
        ' maps on one.
        Assert.Equal("[{""FIELD"":""tag"",""VALUE"":""to read"",""COUNT"":2},{""FIELD"":""tag"",""VALUE"":""maps"",""COUNT"":1}]", Body(Json("GET", "api/UserTag/8001", tok)))
        Dim b = Body(Json("POST", "api/TagBibInfo/8001", tok, New With {.listTag = "maps"}))
        Assert.Contains("""BIBID"":""8101""", b) : Assert.DoesNotContain("8102", b)
        ' Asking for two tags returns 8101 with all its tags joined by a comma and a space.
        Assert.Contains("""TAG"":""maps, to read""", Body(Json("POST", "api/TagBibInfo/8001", tok, New With {.listTag = "maps,to read"})))
        Assert.Equal(HttpStatusCode.BadRequest, Json("POST", "api/TagBibInfo/8001", tok, New With {.listTag = ""}).StatusCode)
        ' The tag is sent in the DELETE body and removed from every record of the user. Afterwards
        ' only maps is left, and TagBibInfo for to read finds nothing.
        Assert.Equal(HttpStatusCode.OK, Json("DELETE", "api/UserTag/8001", tok, New With {.listTag = "to read"}).StatusCode)
        Assert.Equal("[{""FIELD"":""tag"",""VALUE"":""maps"",""COUNT"":1}]", Body(Json("GET", "api/UserTag/8001", tok)))
        Assert.Equal(HttpStatusCode.NoContent, Json("POST", "api/TagBibInfo/8001", tok, New With {.listTag = "to read"}).StatusCode)
    End Sub

    <Fact>
    Sub UserInfoIsReadAndSavedWithThePassword()
        Dim tok = Users()
        ' Fields missing from the user document come back as empty strings.
        Assert.Equal("[{""USERID"":""8001"",""FIRSTNAME"":""Ann"",""LASTNAME"":"""",""EMAIL"":""a@x"",""MOBILE"":""""}]", Body(Json("GET", "api/UserInfo/8001", tok)))
        ' The wrong password gives 401 with the message Incorrect password. The read after the
        ' later save shows that the Lee sent here was never kept.
        Dim res = Json("POST", "api/UserInfo/8001", tok, New With {.password = "wrong", .UserInfo = New With {.Lastname = "Lee"}})
        Assert.Equal(HttpStatusCode.Unauthorized, res.StatusCode) : Assert.Contains("Incorrect password", Body(res))
        ' Only the fields sent change: Lastname and Mobile are set, while Firstname and Email stay
        ' as they were.
        res = Json("POST", "api/UserInfo/8001", tok, New With {.password = "secret", .UserInfo = New With {.Lastname = "Lee", .Mobile = "081"}})
        Assert.Equal(HttpStatusCode.OK, res.StatusCode)
        Assert.Equal("[{""USERID"":""8001"",""FIRSTNAME"":""Ann"",""LASTNAME"":""Lee"",""EMAIL"":""a@x"",""MOBILE"":""081""}]", Body(Json("GET", "api/UserInfo/8001", tok)))
        ' A non-OPAC user gives BadRequest even with the right password.
        Assert.Equal(HttpStatusCode.BadRequest, Json("POST", "api/UserInfo/8009", tok, New With {.password = "secret", .UserInfo = New With {.Email = ""}}).StatusCode)
    End Sub

    ' The upload itself reads HttpContext.Current, which the in-memory server has not: checked with curl on the started app.
    <Fact>
    Sub UserPicGoesToTheFtpFolderOfItsParameterAndRefusesBadUsers()
        Dim tok = Users()
        ' Parameter 7 points to the folder images/opacmemberimages, where the upload stores the
        ' picture as 8001.jpg.
        Sql("delete from lib_picparameter where parameterid = 7", "insert into lib_picparameter(parameterid,picprotocal,serveraddr,folderpath) values (7,'http://','127.0.0.1:8080','images/opacmemberimages')")
        Dim local = IO.Path.GetTempFileName() & ".jpg"
        ' The bytes are random on each run, so the download can only match this upload.
        Dim pic = Text.Encoding.ASCII.GetBytes("JPEG-8001-" & Guid.NewGuid.ToString)
        IO.File.WriteAllBytes(local, pic)
        Assert.True(New OpacFunction().UploadPicToFTP(local, "8001", 7))
        Using wc As New WebClient With {.Credentials = New NetworkCredential("lorvatia", "lorvatia")}
            Assert.Equal(pic, wc.DownloadData("ftp://127.0.0.1:2121/images/opacmemberimages/8001.jpg"))
        End Using
        ' An unknown parameter id makes the upload return False.
        Assert.False(New OpacFunction().UploadPicToFTP(local, "8001", 8999))
        IO.File.Delete(local)
        Assert.Equal(HttpStatusCode.BadRequest, Json("POST", "api/UserPic/8009", tok).StatusCode)
        Assert.Equal(HttpStatusCode.BadRequest, Json("POST", "api/UserPic/0", tok).StatusCode)
    End Sub
End Class
