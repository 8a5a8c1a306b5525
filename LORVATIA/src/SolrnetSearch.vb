Imports Newtonsoft.Json.Linq

''' <summary>
''' Catalogue search and the OPAC user's data (recent searches, tags, info) over Solr's HTTP API at
''' the SolrUrl setting. Catalogue records sit in the core "catalog" (id = bibid, title, author,
''' addedauthor, isbnissn, published, detail, subject, mattype, language, pubyear, location); the
''' user's data in the core "opacuser", one document per user (doctype user), per search (recent)
''' and per tag given to a record (tag, bibid).
''' </summary>
Public Class SolrnetSearch

    Friend Const CatalogCore As String = "catalog"
    Private Const UserCore As String = "opacuser"
    ' Fields a term without a field (Ntk "", "all" or "keyword") is looked for in.
    Private Shared ReadOnly KeywordFields() As String = {"title", "author", "addedauthor", "subject", "isbnissn", "published", "detail"}
    ' Fields whose counts narrow a search.
    Private Shared ReadOnly FacetFields() As String = {"mattype", "language", "pubyear", "location"}
    Private Shared ReadOnly ResultFields() As String = {"id", "title", "author", "addedauthor", "isbnissn", "published", "detail", "subject", "mattype", "language", "pubyear", "location"}

    ''' <summary>
    ''' docs_, facets_, count_ and errmsg_ hold the outcome of the most recent Search or Update on
    ''' this instance, and each public query method overwrites them. The getters therefore report
    ''' the last call made. docs_ starts empty, so GetResult and GetResultBooks on a fresh instance
    ''' return nothing.
    ''' </summary>
    Private docs_ As New JArray
    Private facets_ As JToken
    Private count_ As Integer = 0
    Private errmsg_ As String = ""

    ''' <summary>
    ''' Runs no query, so count_ stays 0 and docs_ stays empty until a user-data or facet method is
    ''' called.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Counts the whole catalogue (mode 1).
    ''' </summary>
    Public Sub New(ByVal mode As Integer)
        ' rows=0 makes Solr return no documents, only numFound, which lands in count_ for
        ' GetCountRows. The value of mode is not read.
        Search(CatalogCore, "q=" & Uri.EscapeDataString("*:*") & "&rows=0")
    End Sub

    ''' <summary>
    ''' Runs the search of the term table (Query.AddToTableNtkNttNto) for one page (from 1) of rows,
    ''' sorted by orderby ("field [asc|desc]", "" = relevance). Mode 1 leaves out the facet counts.
    ''' </summary>
    Public Sub New(ByVal dtKeyword As DataTable, ByVal page As Integer, ByVal rows As Integer, ByVal orderby As String, Optional ByVal mode As Integer = 0)
        ' A non-positive page size falls back to 10 and a non-positive page to 1, so start is
        ' never negative.
        If rows < 1 Then rows = 10
        If page < 1 Then page = 1
        ' start skips the earlier pages. For example, page 3 with rows 20 gives start=40&rows=20,
        ' which covers hits 41 to 60.
        Dim p As String = "q=" & Uri.EscapeDataString(KeywordQuery(dtKeyword)) & "&start=" & ((page - 1) * rows) & "&rows=" & rows
        Dim sort As String = If(orderby, "").Trim.ToLower
        If sort <> "" Then
            ' A bare field gets an ascending direction, so "Title" becomes "title asc", while
            ' "pubyear desc" is kept as is. Lowercasing also folds "DESC" into the form this check
            ' expects.
            If Not sort.EndsWith(" asc") AndAlso Not sort.EndsWith(" desc") Then sort &= " asc"
            p &= "&sort=" & Uri.EscapeDataString(sort)
        End If
        ' With mode 1 no facet parameters are sent, so facets_ stays Nothing and GetResult adds no
        ' "Narrow" table.
        If mode <> 1 Then p &= FacetParams(FacetFields)
        Search(CatalogCore, p)
    End Sub

    ''' <summary>
    ''' The page of hits as "OrderResult" and, unless mode 1, the facet counts of all hits as "Narrow";
    ''' no table when nothing was found.
    ''' </summary>
    Public Function GetResult() As DataSet
        Dim ds As New DataSet
        ' An empty page, whether from no hits or a failed request, gives a DataSet with no tables,
        ' even if facet counts came back.
        If docs_.Count = 0 Then Return ds
        ds.Tables.Add(ResultTable(docs_))
        If facets_ IsNot Nothing Then ds.Tables.Add(FacetTable(facets_, FacetFields, "Narrow"))
        Return ds
    End Function

    ''' <summary>
    ''' This is the total number of hits over all pages, not the size of the current page. It is 0
    ''' after a failed search.
    ''' </summary>
    Public Function GetCountRows() As Integer
        Return count_
    End Function

    ''' <summary>
    ''' Multi-valued fields become lists of wrapper objects, while title, author, published and
    ''' detail are flattened by FieldText, with several values joined by "; ".
    ''' </summary>
    Public Function GetResultBooks() As List(Of SearchResult)
        Dim books As New List(Of SearchResult)
        For Each doc As JObject In docs_
            Dim b As New SearchResult
            b.Title = FieldText(doc, "title")
            b.Author = FieldText(doc, "author")
            b.AddedAuthor = FieldValues(doc, "addedauthor").Select(Function(v) New IAuthor With {.Values = v}).ToList
            b.IsbnIssn = FieldValues(doc, "isbnissn").Select(Function(v) New IIsbnIssn With {.Values = v}).ToList
            b.Published = FieldText(doc, "published")
            b.Detail = FieldText(doc, "detail")
            b.Subject = FieldValues(doc, "subject").Select(Function(v) New ISubject With {.Values = v}).ToList
            books.Add(b)
        Next
        Return books
    End Function

    Public Function GetErrorMsg() As String
        Return errmsg_
    End Function

    ''' <summary>
    ''' The facet counts of the whole catalogue (FIELD, VALUE, COUNT).
    ''' </summary>
    Public Function GetFacetDisplay() As DataTable
        ' Replaces whatever the previous search left. Afterwards count_ holds the size of the
        ' whole catalogue and docs_ is empty.
        Search(CatalogCore, "q=" & Uri.EscapeDataString("*:*") & "&rows=0" & FacetParams(FacetFields))
        Return FacetTable(facets_, FacetFields, "FacetDisplay")
    End Function

    Public Function ContainUser(ByVal userId As Integer) As Boolean
        ' A failed request also returns False, because Search resets count_ to 0 before trying.
        Search(UserCore, "q=" & Uri.EscapeDataString(UserQuery("user", userId)) & "&rows=0")
        Return count_ > 0
    End Function

    ''' <summary>
    ''' Adds the search as the user's newest and drops all but the newest max.
    ''' </summary>
    Public Function InsertRecentSearch(ByVal userId As Integer, ByVal keyword As String, ByVal max As Integer) As Boolean
        ' The same newest-first query is reused below, both to find the highest recentid and to
        ' find the entries to prune.
        Dim q As String = "q=" & Uri.EscapeDataString(UserQuery("recent", userId)) & "&sort=" & Uri.EscapeDataString("recentid desc")
        Search(UserCore, q & "&rows=1")
        If errmsg_ <> "" Then Return False
        ' The next id is one above the newest. For example, a newest recentid of 7 gives 8, and no
        ' entries gives 1. The id "recent_<user>_<n>" makes each entry its own document.
        Dim recentId As Integer = If(docs_.Count = 0, 1, CInt(docs_(0)("recentid")) + 1)
        Dim doc = JObject.FromObject(New With {.id = "recent_" & userId & "_" & recentId, .doctype = "recent", .userid = userId, .recentid = recentId,
                                               .keyword = keyword, .searchdate = GetServerDateTime("yyyyMMdd hh24miss", True)})
        ' Update commits, so the new entry is already counted when the prune query runs.
        If Not Update(UserCore, New JArray(doc)) Then Return False
        ' Skipping the newest max entries, which include the one just added, leaves only the
        ' surplus. For example, with max 10 and 12 entries, start=10 returns the 2 oldest. At most
        ' 1000 are removed per call.
        Search(UserCore, q & "&fl=id&start=" & max & "&rows=1000")
        If errmsg_ <> "" Then Return False
        If docs_.Count = 0 Then Return True
        ' Sends Solr's delete-by-id form, {"delete":[ids]}, built from the ids of the surplus
        ' entries.
        Return Update(UserCore, New JObject(New JProperty("delete", New JArray(docs_.Select(Function(d) d("id").ToString)))))
    End Function

    Public Function DeleteRecentSearch(ByVal userId As Integer, ByVal recentId As Integer) As Boolean
        ' Deletes by query, limited to this user's recent entries. The result only shows whether
        ' the request succeeded, not whether any entry matched.
        Return Update(UserCore, JObject.FromObject(New With {.delete = New With {.query = UserQuery("recent", userId) & " AND recentid:" & recentId}}))
    End Function

    ''' <summary>
    ''' The user's newest max searches, newest first.
    ''' </summary>
    Public Function GetRecentSearch(ByVal userId As Integer, ByVal max As Integer) As DataTable
        ' Newest first; max becomes the row count, so max 0 returns an empty table.
        Search(UserCore, "q=" & Uri.EscapeDataString(UserQuery("recent", userId)) & "&sort=" & Uri.EscapeDataString("recentid desc") & "&rows=" & max)
        Dim dt As New DataTable("RecentSearch")
        dt.Columns.Add("RECENTID", GetType(Integer))
        dt.Columns.Add("KEYWORD")
        dt.Columns.Add("SEARCHDATE")
        For Each doc As JObject In docs_
            dt.Rows.Add(CInt(doc("recentid")), FieldText(doc, "keyword"), FieldText(doc, "searchdate"))
        Next
        Return dt
    End Function

    ''' <summary>
    ''' The user's tags with the number of records each is given to.
    ''' </summary>
    Public Function GetUserTag(ByVal userId As Integer) As DataTable
        ' Tag counts come from faceting on tag over the user's tag documents. No documents are
        ' fetched, and mincount=1 leaves out unused values.
        Search(UserCore, "q=" & Uri.EscapeDataString(UserQuery("tag", userId)) & "&rows=0" & FacetParams({"tag"}))
        Return FacetTable(facets_, {"tag"}, "UserTag")
    End Function

    ''' <summary>
    ''' Removes the user's tags named in listTag (comma-separated) from every record.
    ''' </summary>
    Public Function DeleteUserTag(ByVal userId As Integer, ByVal listTag As String) As Boolean
        Dim tags As String = TagQuery(listTag)
        ' An empty or all-blank list returns False without sending a request, so nothing is
        ' deleted.
        If tags = "" Then Return False
        Return Update(UserCore, JObject.FromObject(New With {.delete = New With {.query = UserQuery("tag", userId) & " AND " & tags}}))
    End Function

    ''' <summary>
    ''' The records the user gave any of the tags in listTag (comma-separated), with those tags.
    ''' </summary>
    Public Function GetTagBibInfo(ByVal userId As Integer, ByVal listTag As String) As DataTable
        ' Maps each bibid to the tags the user gave it. The keys later select the catalogue
        ' records and fill the TAG column.
        Dim tagsOf As New Dictionary(Of String, List(Of String))
        Dim tags As String = TagQuery(listTag)
        If tags <> "" Then
            ' Only bibid and tag are fetched, and at most 1000 tag documents are read.
            Search(UserCore, "q=" & Uri.EscapeDataString(UserQuery("tag", userId) & " AND " & tags) & "&fl=bibid,tag&rows=1000")
            For Each doc As JObject In docs_
                Dim bibid As String = FieldText(doc, "bibid")
                If Not tagsOf.ContainsKey(bibid) Then tagsOf.Add(bibid, New List(Of String))
                tagsOf(bibid).Add(FieldText(doc, "tag"))
            Next
        End If
        ' Clearing docs_ here makes ResultTable build an empty table when no tag matched, instead
        ' of reusing the previous search's documents.
        docs_ = New JArray
        If tagsOf.Count > 0 Then
            ' Asks for exactly as many rows as there are distinct bibids collected, with each id
            ' escaped inside an OR group.
            Search(CatalogCore, "q=" & Uri.EscapeDataString("id:(" & String.Join(" OR ", tagsOf.Keys.Select(Function(k) Escape(k))) & ")") & "&rows=" & tagsOf.Count)
        End If
        Dim dt As DataTable = ResultTable(docs_)
        dt.TableName = "TagBibInfo"
        dt.Columns.Add("TAG")
        For Each dr As DataRow In dt.Rows
            ' BIBID is the catalogue id that keyed tagsOf, so every returned row finds its tags.
            ' For example, tags art and history give "art, history".
            dr("TAG") = String.Join(", ", tagsOf(dr("BIBID").ToString))
        Next
        Return dt
    End Function

    Public Function GetUserInfo(ByVal userId As Integer) As DataTable
        ' Only the first matching user document is read, so the table has at most one row.
        Search(UserCore, "q=" & Uri.EscapeDataString(UserQuery("user", userId)) & "&rows=1")
        Dim dt As New DataTable("UserInfo")
        For Each c In {"USERID", "FIRSTNAME", "LASTNAME", "EMAIL", "MOBILE"}
            dt.Columns.Add(c)
        Next
        For Each doc As JObject In docs_
            dt.Rows.Add(FieldText(doc, "userid"), FieldText(doc, "firstname"), FieldText(doc, "lastname"), FieldText(doc, "email"), FieldText(doc, "mobile"))
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Saves the fields given in info.UserInfo when info.password is the user's password (401 if not).
    ''' </summary>
    Public Function UpdateUserInfo(ByVal userId As Integer, ByVal info As RequestUserInfo) As ResponseMessage
        Dim ret As New ResponseMessage
        ret.message = New Messages
        Dim _db As New db
        ' The password is checked against lib_ptuser using its MD5.GetHast value. A missing
        ' password is hashed as "". On no match the method returns 401 before touching Solr.
        Dim n As Integer = _db.ExecuteScalar("select count(*) from lib_ptuser where userid = :userid and password = :password", New SQLParam() {
            New SQLParam(":userid", userId.ToString, OracleDbType.Varchar2, 100),
            New SQLParam(":password", MD5.GetHast(If(info.password, "")), OracleDbType.Varchar2, 100)
        })
        If n = 0 Then
            ret.statusCode = 401
            ret.message.th = "รหัสผ่านไม่ถูกต้อง"
            ret.message.en = "Incorrect password"
            Return ret
        End If
        Search(UserCore, "q=" & Uri.EscapeDataString(UserQuery("user", userId)) & "&rows=1")
        Dim saved As Boolean = False
        If docs_.Count > 0 Then
            Dim doc As JObject = docs_(0)
            ' The document is sent back whole. Without removing _version_, Solr would treat the
            ' old version as an optimistic-concurrency condition on the write.
            doc.Remove("_version_")
            Dim u As UserInfos = info.UserInfo
            ' Fields left as Nothing keep their stored value, while an empty string overwrites it.
            ' Fields not listed are re-sent unchanged from the read copy.
            If u.Firstname IsNot Nothing Then doc("firstname") = New JValue(u.Firstname)
            If u.Lastname IsNot Nothing Then doc("lastname") = New JValue(u.Lastname)
            If u.Email IsNot Nothing Then doc("email") = New JValue(u.Email)
            If u.Mobile IsNot Nothing Then doc("mobile") = New JValue(u.Mobile)
            saved = Update(UserCore, New JArray(doc))
        End If
        ' saved is False both when the user has no document in opacuser and when the update
        ' request fails, and both cases give 500.
        If saved Then
            ret.statusCode = 200
            ret.message.th = "บันทึกข้อมูลเรียบร้อย"
            ret.message.en = "Saved"
        Else
            ret.statusCode = 500
            ret.message.th = "บันทึกข้อมูลไม่สำเร็จ"
            ret.message.en = "Could not save"
        End If
        Return ret
    End Function

    ' --- Solr over HTTP ---

    Friend Shared Function SolrSelect(ByVal core As String, ByVal params As String) As JObject
        ' There is no Try here: network or parse errors reach the caller, and Search and
        ' AutoSuggest catch them.
        Using wc As New System.Net.WebClient
            wc.Encoding = System.Text.Encoding.UTF8
            ' params is appended unchanged, so callers must URL-escape their values, as every
            ' caller here does with Uri.EscapeDataString.
            Return JObject.Parse(wc.DownloadString(System.Configuration.ConfigurationManager.AppSettings("SolrUrl") & "/" & core & "/select?wt=json&" & params))
        End Using
    End Function

    Private Function Update(ByVal core As String, ByVal body As JToken) As Boolean
        Try
            Using wc As New System.Net.WebClient
                wc.Encoding = System.Text.Encoding.UTF8
                wc.Headers(System.Net.HttpRequestHeader.ContentType) = "application/json"
                ' commit=true makes each change visible to the very next select, which
                ' InsertRecentSearch depends on.
                wc.UploadString(System.Configuration.ConfigurationManager.AppSettings("SolrUrl") & "/" & core & "/update?commit=true&wt=json", body.ToString(Newtonsoft.Json.Formatting.None))
            End Using
            Return True
        Catch ex As Exception
            errmsg_ = ex.Message
            _log.Log("SolrnetSearch: " & ex.Message)
            Return False
        End Try
    End Function

    Private Sub Search(ByVal core As String, ByVal params As String)
        ' State is reset before the request, so a failure leaves an empty result, a zero count and
        ' the error message.
        errmsg_ = ""
        count_ = 0
        docs_ = New JArray
        facets_ = Nothing
        Try
            Dim res As JObject = SolrSelect(core, params)
            count_ = CInt(res("response")("numFound"))
            docs_ = res("response")("docs")
            ' This is Nothing when the request asked for no facets.
            facets_ = res.SelectToken("facet_counts.facet_fields")
        Catch ex As Exception
            errmsg_ = ex.Message
            _log.Log("SolrnetSearch: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Backslash before every character Solr's query syntax gives a meaning.
    ''' </summary>
    Friend Shared Function Escape(ByVal value As String) As String
        ' Each matching character, whitespace included, gets a backslash. For example, C++ 3:1
        ' becomes C\+\+\ 3\:1, so it is searched as one literal term.
        Return System.Text.RegularExpressions.Regex.Replace(value, "([+\-&|!(){}\[\]^""~*?:\\/\s])", "\$1")
    End Function

    ''' <summary>
    ''' Each row's words must all occur in its field; rows join left to right by their operator
    ''' (AND, OR, NOT = AND NOT; AND when none). No terms search everything.
    ''' </summary>
    Private Shared Function KeywordQuery(ByVal dtKeyword As DataTable) As String
        ' Worked example: rows (title, "harry potter", "") and (author, "rowling", "OR") give
        ' ((title:harry AND title:potter)) OR (author:rowling). The first row's operator is never
        ' used.
        Dim q As String = ""
        For Each dr As DataRow In dtKeyword.Rows
            Dim field As String = dr("Ntk").ToString.Trim.ToLower
            Dim words() As String = dr("Ntt").ToString.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' A row with a blank term is skipped together with its operator, so the next row takes
            ' its place in the chain.
            If words.Length = 0 Then Continue For
            Dim part As String = "(" & String.Join(" AND ", words.Select(Function(w) FieldQuery(field, Escape(w)))) & ")"
            If q = "" Then
                q = part
            Else
                Select Case dr("Nto").ToString.Trim.ToUpper
                    Case "OR" : q = "(" & q & ") OR " & part
                    Case "NOT" : q = "(" & q & ") AND NOT " & part
                    Case Else : q = "(" & q & ") AND " & part
                End Select
            End If
        Next
        ' With no usable term the query matches every document.
        Return If(q = "", "*:*", q)
    End Function

    Private Shared Function FieldQuery(ByVal field As String, ByVal word As String) As String
        ' A keyword search ORs the word over all KeywordFields. For example, war gives (title:war
        ' OR author:war OR … OR detail:war). Any other field name is lowercased, escaped and used
        ' as given.
        If field = "" OrElse field = "all" OrElse field = "keyword" Then
            Return "(" & String.Join(" OR ", KeywordFields.Select(Function(f) f & ":" & word)) & ")"
        End If
        Return Escape(field) & ":" & word
    End Function

    Private Shared Function UserQuery(ByVal doctype As String, ByVal userId As Integer) As String
        ' userId is an integer and doctype is only one of this class's literals, so nothing here
        ' needs escaping.
        Return "doctype:" & doctype & " AND userid:" & userId
    End Function

    Private Shared Function TagQuery(ByVal listTag As String) As String
        ' Blank entries are dropped. For example, "art, , History" gives (tag:art OR tag:History).
        Dim tags = If(listTag, "").Split(","c).Select(Function(t) t.Trim).Where(Function(t) t <> "").Select(Function(t) "tag:" & Escape(t)).ToList
        If tags.Count = 0 Then Return ""
        Return "(" & String.Join(" OR ", tags) & ")"
    End Function

    Private Shared Function FacetParams(ByVal fields() As String) As String
        ' facet.limit=-1 returns every value rather than Solr's default top ones, and mincount=1
        ' drops values with no hits.
        Return "&facet=true&facet.mincount=1&facet.limit=-1" & String.Concat(fields.Select(Function(f) "&facet.field=" & f))
    End Function

    Private Shared Function FacetTable(ByVal facets As JToken, ByVal fields() As String, ByVal name As String) As DataTable
        Dim dt As New DataTable(name)
        dt.Columns.Add("FIELD")
        dt.Columns.Add("VALUE")
        dt.Columns.Add("COUNT", GetType(Integer))
        If facets Is Nothing Then Return dt
        For Each f In fields
            ' Solr's JSON lists each facet field as a flat array that alternates value and count.
            ' For example, ["book",12,"cd",3] becomes two rows, and Count - 2 keeps a trailing
            ' unpaired value from being read.
            Dim pairs As JArray = facets(f)
            If pairs Is Nothing Then Continue For
            For i As Integer = 0 To pairs.Count - 2 Step 2
                dt.Rows.Add(f, pairs(i).ToString, CInt(pairs(i + 1)))
            Next
        Next
        Return dt
    End Function

    Private Shared Function ResultTable(ByVal docs As JArray) As DataTable
        Dim dt As New DataTable("OrderResult")
        For Each f In ResultFields
            ' The column order follows ResultFields, and id is renamed BIBID, which GetTagBibInfo
            ' looks up.
            dt.Columns.Add(If(f = "id", "BIBID", f.ToUpper))
        Next
        For Each doc As JObject In docs
            ' Values are added in ResultFields order, so each value lines up with its column, and
            ' a missing field gives "".
            dt.Rows.Add(ResultFields.Select(Function(f) CObj(FieldText(doc, f))).ToArray)
        Next
        Return dt
    End Function

    Private Shared Function FieldValues(ByVal doc As JObject, ByVal field As String) As List(Of String)
        Dim t As JToken = doc(field)
        If t Is Nothing Then Return New List(Of String)
        ' A multi-valued field becomes one string per value, and a single value becomes a one-item
        ' list. A missing field gives an empty list, so FieldText returns "".
        If t.Type = JTokenType.Array Then Return t.Select(Function(v) v.ToString).ToList
        Return New List(Of String) From {t.ToString}
    End Function

    Private Shared Function FieldText(ByVal doc As JObject, ByVal field As String) As String
        Return String.Join("; ", FieldValues(doc, field))
    End Function

End Class
