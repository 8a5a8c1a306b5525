Imports System.Drawing

''' <summary>
''' Record displays are built from the MARC rows of a record: LIB_BIBDIRDF (bibid, tagid,
''' subfield) for books and LIB_SRLJTAGLIST (jmarcid, tagid, subfield) for journal articles. A
''' subfield text holds the indicators, then each subfield as ChrW(31) + code + value, and may end
''' with ChrW(30), as HoldingDisplay reads them.
''' </summary>
Public Class Cataloging

    ''' <summary>
    ''' Scratch text for queries: each method assigns it just before its query runs, and helpers
    ''' such as GetTags overwrite it, so nothing is carried between calls.
    ''' </summary>
    Dim strSQL As String

    ''' <summary>
    ''' An unknown bibid gives an empty BibInfo table, because GetTags returns an empty table rather
    ''' than Nothing.
    ''' </summary>
    Public Function GetBibInfo(ByVal id As String) As DataTable
        Return BibDisplay(GetTags("LIB_BIBDIRDF", "BIBID", id), "BibInfo")
    End Function

    ''' <summary>
    ''' Same record built as a SearchResult; callers get Nothing when the bibid has no MARC rows.
    ''' </summary>
    Public Function GetBibInfo2(ByVal id As String) As Object
        Return BibResult(GetTags("LIB_BIBDIRDF", "BIBID", id))
    End Function

    ''' <summary>
    ''' Journal-article version of GetBibInfo: rows come from LIB_SRLJTAGLIST by JMARCID, and the
    ''' table is still named BibInfo.
    ''' </summary>
    Public Function GetJIDInfo(ByVal id As String) As DataTable
        Return BibDisplay(GetTags("LIB_SRLJTAGLIST", "JMARCID", id), "BibInfo")
    End Function

    Public Function GetJIDInfo2(ByVal id As String) As Object
        Return BibResult(GetTags("LIB_SRLJTAGLIST", "JMARCID", id))
    End Function

    ''' <summary>
    ''' One row as on a catalogue card: call number (090, 050 or 082), main entry, title
    ''' statement, imprint, collation, notes, ISBN, and tracings (subjects then added entries).
    ''' </summary>
    Public Function GetBibCard(ByVal id As String) As DataTable
        Dim dtTag As DataTable = GetTags("LIB_BIBDIRDF", "BIBID", id)
        Dim dt As New DataTable("BibCard")
        For Each col As String In {"BIBID", "CALLNO", "AUTHOR", "TITLE", "PUBLISHED", "DETAIL", "NOTE", "ISBN", "TRACING"}
            dt.Columns.Add(col)
        Next
        ' No MARC rows gives the columns with no row, so callers detect a missing record by
        ' Rows.Count = 0.
        If dtTag.Rows.Count = 0 Then Return dt

        ' card holds one text per column; single-valued columns keep their first value, while NOTE
        ' and ISBN are extended by removing the entry and adding the joined text.
        Dim card As New Dic
        Dim tracing As New List(Of String)
        For Each dr As DataRow In dtTag.Rows
            Dim tag As String = dr("TAGID").ToString
            Dim col As String = ""
            Select Case tag
                Case "090", "050", "082" : col = "CALLNO"
                Case "100", "110", "111" : col = "AUTHOR"
                Case "245" : col = "TITLE"
                Case "260", "264" : col = "PUBLISHED"
                Case "300" : col = "DETAIL"
                Case "020", "022" : col = "ISBN"
            End Select
            ' Checked after the Select because 5XX is a range: Like with # matches one digit, so
            ' 500 to 599 all become NOTE.
            If tag Like "5##" Then col = "NOTE"
            ' Subjects (6XX) and added entries (700 to 719) go to tracing, numbered as they
            ' arrive; tag order puts subjects first.
            If tag Like "6##" Or tag Like "7[01]#" Then
                tracing.Add((tracing.Count + 1).ToString & ". " & SubfieldText(dr("SUBFIELD").ToString, ""))
            ElseIf col <> "" Then
                ' ISBN keeps only subfield a, so qualifiers in other subfields drop out; every
                ' other column takes all subfields.
                Dim value As String = SubfieldText(dr("SUBFIELD").ToString, If(col = "ISBN", "a", ""))
                ' First value wins for single columns: with rows in tag order, a record holding
                ' both 050 and 090 takes CALLNO from 050.
                If card.Item(col) Is Nothing Then
                    card.Add(col, value)
                ElseIf col = "NOTE" Or col = "ISBN" Then
                    Dim old As String = card.Item(col)
                    card.Remove(col)
                    card.Add(col, old & If(col = "NOTE", " -- ", ", ") & value)
                End If
            End If
        Next
        Dim row As DataRow = dt.NewRow
        row("BIBID") = id
        For Each col As String In {"CALLNO", "AUTHOR", "TITLE", "PUBLISHED", "DETAIL", "NOTE", "ISBN"}
            row(col) = card.Item(col)
        Next
        ' All tracings share one cell, separated by single spaces, e.g. '1. Cats 2. Smith, John'.
        row("TRACING") = String.Join(" ", tracing)
        dt.Rows.Add(row)
        Return dt
    End Function

    ''' <summary>
    ''' The MARC view: tag, indicators and the subfields with "$" before each code.
    ''' </summary>
    Public Function GetBibMarc(ByVal id As String) As DataTable
        Dim dtTag As DataTable = GetTags("LIB_BIBDIRDF", "BIBID", id)
        Dim dt As New DataTable("BibMARC")
        dt.Columns.Add("TAG")
        dt.Columns.Add("INDICATOR")
        dt.Columns.Add("DATA")
        For Each dr As DataRow In dtTag.Rows
            Dim raw As String = dr("SUBFIELD").ToString.Replace(ChrW(30), "")
            Dim ind As String = ""
            ' Text before the first ChrW(31) is the indicators; a row with no ChrW(31) keeps
            ' everything in DATA and gets an empty INDICATOR.
            If raw.IndexOf(ChrW(31)) > -1 Then
                ind = raw.Substring(0, raw.IndexOf(ChrW(31)))
                raw = raw.Substring(raw.IndexOf(ChrW(31)))
            End If
            ' Example: '10' + ChrW(31) + 'aCats' + ChrW(31) + 'bpets' gives INDICATOR '10' and
            ' DATA '$aCats$bpets'.
            dt.Rows.Add(dr("TAGID").ToString, ind, raw.Replace(ChrW(31), "$"))
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Tables "BibInfo" (the display rows) and "Book" (bibid, title, author, mattypeid,
    ''' bookcoverurl, avaliable copies).
    ''' </summary>
    Public Function GetBibInfoForOPAC(ByVal id As String) As DataSet
        Dim ds As New DataSet("Results")
        ' GetBibInfo goes first because it reassigns strSQL through GetTags; the Book query text
        ' is set only after it returns.
        ds.Tables.Add(GetBibInfo(id))
        strSQL = "select bibid, title, author, mattypeid from lib_bibinfo where bibid = :bibid"
        Dim dt As DataTable = New db().GetDatatable(strSQL, New SQLParam(":bibid", id, OracleDbType.Varchar2, 100))
        dt.TableName = "Book"
        dt.Columns.Add("bookcoverurl")
        dt.Columns.Add("avaliable")
        For Each dr As DataRow In dt.Rows
            dr("bookcoverurl") = GetBookCoverUrl(dr("bibid").ToString)
            ' Counted for the requested id, which is the row's bibid because the query selects
            ' only that record.
            dr("avaliable") = CountItemAvaliable(id)
        Next
        ds.Tables.Add(dt)
        Return ds
    End Function

    ''' <summary>
    ''' Journal-article counterpart of GetBibInfoForOPAC: Book comes from lib_srljfilter, the cover
    ''' is looked up by jmarcid, and no availability column is added.
    ''' </summary>
    Public Function GetJIDInfoForOPAC(ByVal id As String) As DataSet
        Dim ds As New DataSet("Results")
        ds.Tables.Add(GetJIDInfo(id))
        strSQL = "select jmarcid, title from lib_srljfilter where jmarcid = :jmarcid"
        Dim dt As DataTable = New db().GetDatatable(strSQL, New SQLParam(":jmarcid", id, OracleDbType.Varchar2, 100))
        dt.TableName = "Book"
        dt.Columns.Add("bookcoverurl")
        For Each dr As DataRow In dt.Rows
            dr("bookcoverurl") = GetBookCoverUrl(dr("jmarcid").ToString)
        Next
        ds.Tables.Add(dt)
        Return ds
    End Function

    ''' <summary>
    ''' The article's title and its pages, from 773 $g (or 300 $a when there is no 773).
    ''' </summary>
    Public Function GetJmarcPage(ByVal jmarcid As String) As DataTable
        ' The empty page column is a placeholder filled from the MARC rows below.
        strSQL = "select jmarcid, title, '' as page from lib_srljfilter where jmarcid = :jmarcid"
        Dim dt As DataTable = New db().GetDatatable(strSQL, New SQLParam(":jmarcid", jmarcid, OracleDbType.Varchar2, 100))
        dt.TableName = "JmarcPage"
        ' Made writable so the placeholder can be overwritten below.
        dt.Columns("PAGE").ReadOnly = False
        ' Only the first row is written; with no row, the MARC rows are not read.
        If dt.Rows.Count > 0 Then
            For Each dr As DataRow In GetTags("LIB_SRLJTAGLIST", "JMARCID", jmarcid).Rows
                ' A 773 always overwrites, while a 300 fills only an empty PAGE; 300 $a '12 p.'
                ' then 773 $g 'p. 5-16' ends as 'p. 5-16'.
                If dr("TAGID").ToString = "773" Then
                    dt.Rows(0)("PAGE") = SubfieldText(dr("SUBFIELD").ToString, "g")
                ElseIf dr("TAGID").ToString = "300" And dt.Rows(0)("PAGE").ToString = "" Then
                    dt.Rows(0)("PAGE") = SubfieldText(dr("SUBFIELD").ToString, "a")
                End If
            Next
        End If
        Return dt
    End Function

    ''' <summary>
    ''' The links of tag 856: URL from $u, text from $y, $3 or $z.
    ''' </summary>
    Public Function Get856(ByVal bibid As String) As Object
        Dim dt As New DataTable("Link856")
        dt.Columns.Add("URL")
        dt.Columns.Add("TEXT")
        ' Every MARC row of the record is read and only 856 kept; a record without 856 gives an
        ' empty Link856 table.
        For Each dr As DataRow In GetTags("LIB_BIBDIRDF", "BIBID", bibid).Rows
            If dr("TAGID").ToString = "856" Then
                ' TEXT joins y, 3 and z in their order in the field, e.g. $3 'Full text' then $y
                ' 'PDF' gives 'Full text PDF'; several $u values join the same way.
                dt.Rows.Add(SubfieldText(dr("SUBFIELD").ToString, "u"), SubfieldText(dr("SUBFIELD").ToString, "y3z"))
            End If
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Copies, copies available and loans of a record. A record without copies has no row.
    ''' </summary>
    Public Function GetBibStatistic(ByVal id As String) As DataTable
        strSQL = "select i.bibid, count(distinct i.itemid) as items,"
        ' CASE without ELSE yields null for other statuses and COUNT skips nulls, so only
        ' available items count; status names match in any letter case.
        strSQL &= " count(distinct case when lower(s.itemstatusname) = 'available' then i.itemid end) as avaliable,"
        ' Loans are not distinct while items are: one available item lent three times gives items
        ' 1, avaliable 1, checkouts 3.
        strSQL &= " count(c.cirid) as checkouts"
        strSQL &= " from lib_item i left join lib_itemstatus s on i.itemstatusid = s.itemstatusid"
        strSQL &= " left join lib_circulation c on c.itemid = i.itemid"
        strSQL &= " where i.bibid = :bibid group by i.bibid"
        Dim dt As DataTable = New db().GetDatatable(strSQL, New SQLParam(":bibid", id, OracleDbType.Varchar2, 100))
        dt.TableName = "BibStatistic"
        Return dt
    End Function

    ''' <summary>
    ''' The copies of a record with status, location and collection. HOLDS counts the pending
    ''' requests on each copy; USERHOLD counts those of userid ("" gives 0).
    ''' </summary>
    Public Function GetItem(ByVal bibid As String, ByVal userid As String) As DataTable
        ' The label's call number wins when a label row exists; nvl falls back to the item's own
        ' when the label is missing or null.
        strSQL = "select i.itemid, i.barcode, i.bibid, i.unit, i.copy, nvl(l.callno, i.callno) as callno,"
        strSQL &= " ic.itemclassname, lc.locationinitial, lc.locationnamethai as locationname, cl.collectionname,"
        strSQL &= " i.itemstatusid, s.itemstatusname,"
        strSQL &= " (select count(*) from lib_ciritemrequest r where r.itemid = i.itemid and r.informdate is null and r.requestflag = 0) as holds,"
        strSQL &= " (select count(*) from lib_ciritemrequest r where r.itemid = i.itemid and r.userid = :userid and r.informdate is null and r.requestflag = 0) as userhold"
        strSQL &= " from lib_item i"
        strSQL &= " left join lib_itemlabel l on i.itemid = l.itemid"
        strSQL &= " left join lib_itemclass ic on i.itemclassid = ic.itemclassid"
        strSQL &= " left join lib_location lc on i.locationid = lc.locationid"
        strSQL &= " left join lib_collection cl on i.collectionid = cl.collectionid"
        strSQL &= " left join lib_itemstatus s on i.itemstatusid = s.itemstatusid"
        strSQL &= " where i.bibid = :bibid order by i.copy, i.itemid"
        Dim dt As DataTable = New db().GetDatatable(strSQL, New SQLParam(":userid", userid, OracleDbType.Varchar2, 100),
                                                    New SQLParam(":bibid", bibid, OracleDbType.Varchar2, 100))
        dt.TableName = "Items"
        Return dt
    End Function

    ''' <summary>
    ''' GetItem with the call-number colours of each copy, as the suggestion lists show them.
    ''' </summary>
    Public Function GetItemForOPAC(ByVal bibid As String, ByVal userid As String) As DataTable
        Dim dt As DataTable = GetItem(bibid, userid)
        dt.Columns.Add("color1")
        dt.Columns.Add("color2")
        dt.Columns.Add("color3")
        For Each dr As DataRow In dt.Rows
            Dim callno As CallNoFormat = getBarColor2(dr("callno").ToString, "", "", 3)
            dr("color1") = ColorTranslator.ToHtml(callno.cnColor1)
            dr("color2") = ColorTranslator.ToHtml(callno.cnColor2)
            dr("color3") = ColorTranslator.ToHtml(callno.cnColor3)
        Next
        Return dt
    End Function

    Public Function CountItemAvaliable(ByVal bibid As String) As Integer
        strSQL = "select count(*) from lib_item i, lib_itemstatus s"
        ' Same available rule as GetBibStatistic, but an inner join, so items without a status row
        ' are not counted; a bibid with none gives 0.
        strSQL &= " where i.itemstatusid = s.itemstatusid and lower(s.itemstatusname) = 'available' and i.bibid = :bibid"
        Return New db().ExecuteScalar(strSQL, New SQLParam(":bibid", bibid, OracleDbType.Varchar2, 100))
    End Function

    ''' <summary>
    ''' Serial holdings by location: each location's holding lines as HoldingDisplay shows them.
    ''' </summary>
    Public Function GetHolding(ByVal bibid As String) As Dictionary(Of String, List(Of String))
        Dim result As New Dictionary(Of String, List(Of String))
        strSQL = "select a.holdingid, b.locationinitial||' - '||b.locationnamethai locationnamethai"
        strSQL &= " from lib_srlmarcholding a, lib_location b"
        ' substr counts from 1, so position 6 is leader byte 05, the MARC record status; 'd' marks
        ' a deleted holding, which is skipped.
        strSQL &= " where a.locationid = b.locationid and a.bibid = :bibid and substr(a.leader,6,1) <> 'd'"
        strSQL &= " order by a.holdingid"
        Dim dt As DataTable = New db().GetDatatable(strSQL, New SQLParam(":bibid", bibid, OracleDbType.Varchar2, 100))
        Dim g As New HoldingDisplay
        For Each dr As DataRow In dt.Rows
            Dim loc As String = dr("locationnamethai").ToString
            If Not result.ContainsKey(loc) Then result.Add(loc, New List(Of String))
            For Each h As HoldingDataDisplay In g.DisplaySerialHoldingNew(bibid, dr("holdingid").ToString)
                result(loc).Add(h.Subfield)
            Next
        Next
        Return result
    End Function

    Public Function GetLocationName(ByVal id As String) As String
        strSQL = "select locationnamethai from lib_location where locationid = :locationid"
        Return New db().GetString(strSQL, New SQLParam(":locationid", id, OracleDbType.Varchar2, 100))
    End Function

    Public Function GetBibRelatedForOPAC(ByVal bibid As String, ByVal num As Integer) As DataTable
        ' The related query is wrapped so rownum applies after its order by title, giving the
        ' first num titles alphabetically; num 0 or less returns no rows.
        Dim dt As DataTable = New db().GetDatatable("select * from (" & RelatedSQL() & ") where rownum<=" & num,
                                                    New SQLParam(":bibid", bibid, OracleDbType.Varchar2, 100))
        dt.TableName = "BibRelated"
        dt.Columns.Add("bookcoverurl")
        For Each dr As DataRow In dt.Rows
            dr("bookcoverurl") = GetBookCoverUrl(dr("bibid").ToString)
        Next
        Return dt
    End Function

    Public Function GetBibRelated(ByVal id As String) As DataTable
        Dim dt As DataTable = New db().GetDatatable(RelatedSQL(), New SQLParam(":bibid", id, OracleDbType.Varchar2, 100))
        dt.TableName = "BibRelated"
        Return dt
    End Function

    ''' <summary>
    ''' The OPAC suggestion list of one type (LIB_OPACSUGGEST.STYPE), in that type's columns and order.
    ''' </summary>
    Public Function GetSuggest(ByVal id As String) As DataTable
        ' numshow: the route takes no count, so every entry of the type is listed.
        Return New Acquisition().GetSuggest(CInt(id), Integer.MaxValue)
    End Function

    Public Function GetLocation() As DataTable
        Return New db().GetDatatableWithName("select locationid, locationinitial, locationnamethai from lib_location order by locationid", "Location")
    End Function

    Public Function GetCollection() As DataTable
        Return New db().GetDatatableWithName("select collectionid, collectionname from lib_collection order by collectionid", "Collection")
    End Function

    Public Function GetCountry() As DataTable
        Return New db().GetDatatableWithName("select countrycode, countryname from lib_country order by countryname", "Country")
    End Function

    Public Function GetPublisher() As DataTable
        Return New db().GetDatatableWithName("select publisherid, publishername from lib_publisher order by publishername", "Publisher")
    End Function

    Public Function GetMaterialType() As DataTable
        Return New db().GetDatatableWithName("select mattypeid, mattypename from lib_mattype order by mattypeid", "MaterialType")
    End Function

    Public Function GetLanguage() As DataTable
        Return New db().GetDatatableWithName("select langcode, langname from lib_language order by langname", "Language")
    End Function

    ''' <summary>
    ''' The colours of the first level digits of the call number's class number, by the colour
    ''' code 0 Black to 9 White. Missing digits stay White; color1/color2 are not used.
    ''' </summary>
    Public Function getBarColor2(ByVal callno As String, ByVal color1 As String, ByVal color2 As String, ByVal level As Integer) As CallNoFormat
        Dim colors() As Color = {Color.Black, Color.Brown, Color.Red, Color.Orange, Color.Yellow, Color.Green, Color.Blue, Color.Violet, Color.Gray, Color.White}
        Dim result As New CallNoFormat With {.cnColor1 = Color.White, .cnColor2 = Color.White, .cnColor3 = Color.White}
        ' Only the first run of digits is used and Nothing counts as empty, e.g. '641.5 B123'
        ' gives '641' and so Blue, Yellow, Brown.
        Dim digits As String = System.Text.RegularExpressions.Regex.Match(If(callno, ""), "[0-9]+").Value
        ' Stops at the smaller of level and digit count: '92 S' at level 3 sets two colours and
        ' leaves cnColor3 White; indexes above 2 match no case.
        For i As Integer = 0 To Math.Min(level, digits.Length) - 1
            ' The regex takes only 0 to 9, so each character converts to a valid index.
            Dim c As Color = colors(CInt(digits.Substring(i, 1)))
            Select Case i
                Case 0 : result.cnColor1 = c
                Case 1 : result.cnColor2 = c
                Case 2 : result.cnColor3 = c
            End Select
        Next
        Return result
    End Function

    ''' <summary>
    ''' The MARC rows of one record in tag order; an empty table when there are none.
    ''' </summary>
    Private Function GetTags(ByVal table As String, ByVal keyColumn As String, ByVal id As String) As DataTable
        ' Table and key names are placed into the text as given, and in this class they are always
        ' fixed literals. Ordering by tagid as text equals numeric order for three-digit tags;
        ' rows sharing a tag have no set order.
        strSQL = "select tagid, subfield from " & table & " where " & keyColumn & " = :id order by tagid"
        Dim dt As DataTable = New db().GetDatatable(strSQL, New SQLParam(":id", id, OracleDbType.Varchar2, 100))
        ' An absent result becomes an empty table, so callers can loop over Rows or check
        ' Rows.Count without a Nothing test.
        If dt Is Nothing Then dt = New DataTable
        Return dt
    End Function

    ''' <summary>
    ''' The values of the subfields whose code is in codes ("" for all), joined by spaces.
    ''' </summary>
    Private Function SubfieldText(ByVal raw As String, ByVal codes As String) As String
        ' After dropping ChrW(30), parts(0) is the indicator text before the first ChrW(31), which
        ' the loop skips by starting at 1.
        Dim parts() As String = raw.Replace(ChrW(30), "").Split(ChrW(31))
        Dim values As New List(Of String)
        For i As Integer = 1 To parts.Length - 1
            ' A part needs a code plus at least one character, so an empty subfield is dropped;
            ' codes is a set of one-letter codes, e.g. 'y3z' matches y, 3 or z.
            If parts(i).Length > 1 AndAlso (codes = "" OrElse codes.Contains(parts(i).Substring(0, 1))) Then
                ' Example: '10' + ChrW(31) + 'aCats :' + ChrW(31) + 'bpets' gives 'Cats : pets'
                ' with codes '' and 'Cats :' with codes 'a'.
                values.Add(parts(i).Substring(1).Trim)
            End If
        Next
        Return String.Join(" ", values)
    End Function

    ''' <summary>
    ''' Display rows (TAGID, FIELD, DATA) for the tags a record display shows.
    ''' </summary>
    Private Function BibDisplay(ByVal dtTag As DataTable, ByVal tableName As String) As DataTable
        Dim dt As New DataTable(tableName)
        dt.Columns.Add("TAGID")
        dt.Columns.Add("FIELD")
        dt.Columns.Add("DATA")
        For Each dr As DataRow In dtTag.Rows
            Dim tag As String = dr("TAGID").ToString
            Dim field As String = ""
            Dim codes As String = ""
            ' Tags not listed here and not 5XX give no row, e.g. 008 or 090; ISBN, ISSN and Link
            ' keep one subfield, the rest keep all.
            Select Case tag
                Case "020" : field = "ISBN" : codes = "a"
                Case "022" : field = "ISSN" : codes = "a"
                Case "100", "110", "111" : field = "Author"
                Case "245" : field = "Title"
                Case "250" : field = "Edition"
                Case "260", "264" : field = "Published"
                Case "300" : field = "Detail"
                Case "440", "490" : field = "Series"
                Case "600", "610", "611", "630", "650", "651" : field = "Subject"
                Case "700", "710", "711" : field = "AddedAuthor"
                Case "773" : field = "Source"
                Case "856" : field = "Link" : codes = "u"
            End Select
            If tag Like "5##" Then field = "Note"
            ' Rows follow GetTags' tag order, one per occurrence, so a record with two 650s gives
            ' two Subject rows.
            If field <> "" Then dt.Rows.Add(tag, field, SubfieldText(dr("SUBFIELD").ToString, codes))
        Next
        Return dt
    End Function

    ''' <summary>
    ''' The record as a SearchResult; Nothing when the record has no rows.
    ''' </summary>
    Private Function BibResult(ByVal dtTag As DataTable) As SearchResult
        If dtTag.Rows.Count = 0 Then Return Nothing
        ' The three lists start empty so they are never Nothing on a returned result; Title,
        ' Author, Published and Detail are set only when the record has those tags.
        Dim result As New SearchResult With {.AddedAuthor = New List(Of IAuthor), .IsbnIssn = New List(Of IIsbnIssn), .Subject = New List(Of ISubject)}
        For Each dr As DataRow In BibDisplay(dtTag, "BibInfo").Rows
            Dim value As String = dr("DATA").ToString
            Select Case dr("FIELD").ToString
                ' A repeated single field overwrites, so the last of two 260s stays, unlike
                ' GetBibCard; Edition, Series, Note, Source and Link rows are dropped.
                Case "Title" : result.Title = value
                Case "Author" : result.Author = value
                Case "Published" : result.Published = value
                Case "Detail" : result.Detail = value
                Case "AddedAuthor" : result.AddedAuthor.Add(New IAuthor With {.Values = value})
                Case "ISBN", "ISSN" : result.IsbnIssn.Add(New IIsbnIssn With {.Values = value})
                Case "Subject" : result.Subject.Add(New ISubject With {.Values = value})
            End Select
        Next
        Return result
    End Function

    ''' <summary>
    ''' Other records that share a subject heading (6XX) with :bibid, by title.
    ''' </summary>
    Private Function RelatedSQL() As String
        ' distinct lists a record once however many headings it shares with the given one.
        Dim sql As String = "select distinct b.bibid, b.title, b.author, b.mattypeid"
        sql &= " from lib_bibdirdf s, lib_bibdirdf r, lib_bibinfo b"
        ' A heading matches only on the same tag and the whole subfield text, indicators included,
        ' so two 650s with equal $a but different indicators do not match.
        sql &= " where s.bibid = :bibid and s.tagid like '6%' and r.tagid = s.tagid and r.subfield = s.subfield"
        sql &= " and r.bibid <> s.bibid and b.bibid = r.bibid order by b.title"
        Return sql
    End Function

End Class
