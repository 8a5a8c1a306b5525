''' <summary>
''' Shelf map and browsing for OPAC: bookcases, their shelves, the items standing on them and the
''' items a member pins. Every list comes back as a table, empty (never Nothing) when nothing matches
''' or the query fails.
''' </summary>
Public Class BookShelf

    Private strSQL As String

    ''' <summary>
    ''' An item with its title and its place: shelf, bookcase, location and collection. Items with
    ''' no shelf still come back, with empty place columns.
    ''' </summary>
    Private Const ItemSQL As String = "select to_char(i.itemid) as itemid, i.barcode, i.bibid, b.title, b.author, i.callno, i.unit, to_char(i.copy) as copy" &
        ", to_char(i.itemstatusid) as itemstatusid, st.itemstatusname, to_char(i.bookshelfid) as bookshelfid, s.bookshelfname" &
        ", to_char(s.bookcaseid) as bookcaseid, c.bookcasename, to_char(i.locationid) as locationid, l.locationnamethai, to_char(i.collectionid) as collectionid, co.collectionname" &
        " from lib_item i left join lib_bibinfo b on i.bibid = b.bibid" &
        " left join lib_itemstatus st on i.itemstatusid = st.itemstatusid" &
        " left join lib_bookshelf s on i.bookshelfid = s.bookshelfid" &
        " left join lib_bookcase c on s.bookcaseid = c.bookcaseid" &
        " left join lib_location l on i.locationid = l.locationid" &
        " left join lib_collection co on i.collectionid = co.collectionid"

    Private Shared Function Table(dt As DataTable, name As String) As DataTable
        If dt Is Nothing Then dt = New DataTable
        dt.TableName = name
        Return dt
    End Function

    Public Function getPinItem(ByVal userid As String) As DataTable
        strSQL = ItemSQL & ", lib_pinitem p where p.itemid = i.itemid and p.userid = :userid"
        strSQL &= " order by p.pindate, p.pintime, i.callno"
        Dim db As New db
        Return Table(db.GetDatatable(strSQL, New SQLParam(":userid", userid, OracleDbType.Varchar2, 100)), "PinItem")
    End Function

    ''' <summary>
    ''' "true" when pinned; otherwise the reason (unknown barcode, already pinned, database error).
    ''' </summary>
    Public Function insertPinItem(ByVal userid As String, ByVal barcode As String) As String
        Dim db As New db
        Dim itemid As String = GetItemID(barcode)
        If itemid = "" Then Return "Item not found"

        strSQL = "select count(*) from lib_pinitem where userid = :userid and itemid = :itemid"
        If db.ExecuteScalar(strSQL, New SQLParam(":userid", userid, OracleDbType.Varchar2, 100), New SQLParam(":itemid", itemid, OracleDbType.Varchar2, 100)) > 0 Then
            Return "Item already pinned"
        End If

        strSQL = "insert into lib_pinitem(userid, itemid, pindate, pintime) values(:userid, :itemid, :pindate, :pintime)"
        If db.Execute(strSQL, New SQLParam(":userid", userid, OracleDbType.Varchar2, 100),
                      New SQLParam(":itemid", itemid, OracleDbType.Varchar2, 100),
                      New SQLParam(":pindate", GetServerDateTime("yyyyMMdd", True), OracleDbType.Varchar2, 100),
                      New SQLParam(":pintime", GetServerTime(), OracleDbType.Varchar2, 100)) Then
            Return "true"
        End If
        Return db.ErrorMsg
    End Function

    ''' <summary>
    ''' "true" when the pin was removed; otherwise the reason.
    ''' </summary>
    Public Function removePinItem(ByVal userid As String, ByVal barcode As String) As String
        Dim db As New db
        strSQL = "delete from lib_pinitem where userid = :userid and itemid in (select itemid from lib_item where barcode = :barcode)"
        Dim params() As SQLParam = {New SQLParam(":userid", userid, OracleDbType.Varchar2, 100), New SQLParam(":barcode", barcode, OracleDbType.Varchar2, 100)}
        If db.ExecuteScalar("select count(*) from lib_pinitem where userid = :userid and itemid in (select itemid from lib_item where barcode = :barcode)", params) = 0 Then
            Return "Item not pinned"
        End If
        If db.Execute(strSQL, params) Then Return "true"
        Return db.ErrorMsg
    End Function

    ''' <summary>
    ''' The item of the barcode (table "Item") and up to limit items either side of it in shelf order
    ''' (callno, unit, copy) within the same bookcase (table "RelateItem"). An item not in the
    ''' bookcase gives two empty tables.
    ''' </summary>
    Public Function relateItem(ByVal bookcase As String, ByVal barcode As String, ByVal limit As Integer) As DataSet
        Dim ds As New DataSet
        strSQL = ItemSQL & " where s.bookcaseid = :bookcaseid"
        Dim db As New db
        Dim dt As DataTable = Table(db.GetDatatable(strSQL, New SQLParam(":bookcaseid", bookcase, OracleDbType.Varchar2, 100)), "RelateItem")

        Dim rows As List(Of DataRow) = dt.Rows.Cast(Of DataRow).ToList
        rows.Sort(New InvItemCompare("callno", "unit", "copy"))
        Dim pos As Integer = rows.FindIndex(Function(r) r("barcode").ToString = barcode)

        Dim dtItem As DataTable = dt.Clone
        dtItem.TableName = "Item"
        Dim dtRelate As DataTable = dt.Clone
        If pos > -1 Then
            dtItem.ImportRow(rows(pos))
            For i As Integer = Math.Max(0, pos - limit) To Math.Min(rows.Count - 1, pos + limit)
                If i <> pos Then dtRelate.ImportRow(rows(i))
            Next
        End If
        ds.Tables.Add(dtItem)
        ds.Tables.Add(dtRelate)
        Return ds
    End Function

    ''' <summary>
    ''' Items in the bookcase whose title, author, call number or barcode contains the query, with
    ''' their number in table "Counts".
    ''' </summary>
    Public Function searchBookCase(ByVal bookcase As String, ByVal query As String) As DataSet
        Dim ds As New DataSet
        strSQL = ItemSQL & " where s.bookcaseid = :bookcaseid"
        strSQL &= " and (upper(b.title) like '%' || upper(:q1) || '%' or upper(b.author) like '%' || upper(:q2) || '%'"
        strSQL &= " or upper(i.callno) like '%' || upper(:q3) || '%' or i.barcode = :q4)"
        strSQL &= " order by i.callno, i.unit, i.copy"
        Dim db As New db
        Dim dt As DataTable = Table(db.GetDatatable(strSQL, New SQLParam(":bookcaseid", bookcase, OracleDbType.Varchar2, 100),
                                                    New SQLParam(":q1", query, OracleDbType.Varchar2, 100), New SQLParam(":q2", query, OracleDbType.Varchar2, 100),
                                                    New SQLParam(":q3", query, OracleDbType.Varchar2, 100), New SQLParam(":q4", query, OracleDbType.Varchar2, 100)), "Items")
        Dim dtCount As New DataTable("Counts")
        dtCount.Columns.Add("num")
        dtCount.Rows.Add(dt.Rows.Count)
        ds.Tables.Add(dtCount)
        ds.Tables.Add(dt)
        Return ds
    End Function

    ''' <summary>
    ''' Items on the shelf, in shelf order; with bibs, only the items of those bibids.
    ''' </summary>
    Public Function getItemFromBibShelf(ByVal bookshelfid As String, Optional ByVal bibs As String() = Nothing) As DataTable
        Dim params As New List(Of SQLParam)
        params.Add(New SQLParam(":bookshelfid", bookshelfid, OracleDbType.Varchar2, 100))
        strSQL = ItemSQL & " where i.bookshelfid = :bookshelfid"
        If bibs IsNot Nothing Then
            Dim names As New List(Of String)
            For i As Integer = 0 To bibs.Length - 1
                names.Add(":bib" & i)
                params.Add(New SQLParam(":bib" & i, bibs(i), OracleDbType.Varchar2, 100))
            Next
            strSQL &= " and i.bibid in (" & String.Join(",", names) & ")"
        End If
        strSQL &= " order by i.callno, i.unit, i.copy"
        Dim db As New db
        Return Table(db.GetDatatable(strSQL, params.ToArray), "Items")
    End Function

    Public Function getBookCaseInfo(ByVal id As String) As DataTable
        strSQL = "select to_char(c.bookcaseid) as bookcaseid, c.bookcasename, to_char(c.locationid) as locationid, l.locationnamethai"
        strSQL &= ", to_char(c.collectionid) as collectionid, co.collectionname, c.mappath"
        strSQL &= ", to_char((select count(*) from lib_bookshelf s where s.bookcaseid = c.bookcaseid)) as shelfcount"
        strSQL &= " from lib_bookcase c left join lib_location l on c.locationid = l.locationid"
        strSQL &= " left join lib_collection co on c.collectionid = co.collectionid"
        strSQL &= " where c.bookcaseid = :bookcaseid"
        Dim db As New db
        Return Table(db.GetDatatable(strSQL, New SQLParam(":bookcaseid", id, OracleDbType.Varchar2, 100)), "BookCase")
    End Function

    ''' <summary>
    ''' The shelves of the bookcase by row and column, each with its number of items.
    ''' </summary>
    Public Function getBookCaseMap(ByVal id As String) As DataTable
        strSQL = "select to_char(s.bookshelfid) as bookshelfid, s.bookshelfname, to_char(s.shelfrow) as shelfrow, to_char(s.shelfcol) as shelfcol"
        strSQL &= ", to_char((select count(*) from lib_item i where i.bookshelfid = s.bookshelfid)) as itemcount"
        strSQL &= " from lib_bookshelf s where s.bookcaseid = :bookcaseid"
        strSQL &= " order by s.shelfrow, s.shelfcol"
        Dim db As New db
        Return Table(db.GetDatatable(strSQL, New SQLParam(":bookcaseid", id, OracleDbType.Varchar2, 100)), "BookCaseMap")
    End Function

    ''' <summary>
    ''' The titles standing on the shelf, each with its cover address.
    ''' </summary>
    Public Function getBookCovers(ByVal id As String) As DataTable
        strSQL = "select b.bibid, b.title, b.author, min(i.callno) as callno"
        strSQL &= " from lib_item i, lib_bibinfo b where i.bibid = b.bibid and i.bookshelfid = :bookshelfid"
        strSQL &= " group by b.bibid, b.title, b.author order by min(i.callno)"
        Dim db As New db
        Dim dt As DataTable = Table(db.GetDatatable(strSQL, New SQLParam(":bookshelfid", id, OracleDbType.Varchar2, 100)), "BookCovers")
        If dt.Rows.Count > 0 Then
            dt.Columns.Add("bookcoverurl")
            For Each dr As DataRow In dt.Rows
                dr("bookcoverurl") = GetBookCoverUrl(dr("bibid").ToString)
            Next
        End If
        Return dt
    End Function

    Public Function getBookShelfInfo(ByVal id As String) As DataTable
        strSQL = "select to_char(s.bookshelfid) as bookshelfid, s.bookshelfname, to_char(s.shelfrow) as shelfrow, to_char(s.shelfcol) as shelfcol"
        strSQL &= ", to_char(c.bookcaseid) as bookcaseid, c.bookcasename, to_char(c.locationid) as locationid, l.locationnamethai"
        strSQL &= ", to_char(c.collectionid) as collectionid, co.collectionname"
        strSQL &= ", to_char((select count(*) from lib_item i where i.bookshelfid = s.bookshelfid)) as itemcount"
        strSQL &= ", (select min(i.callno) from lib_item i where i.bookshelfid = s.bookshelfid) as firstcallno"
        strSQL &= ", (select max(i.callno) from lib_item i where i.bookshelfid = s.bookshelfid) as lastcallno"
        strSQL &= " from lib_bookshelf s left join lib_bookcase c on s.bookcaseid = c.bookcaseid"
        strSQL &= " left join lib_location l on c.locationid = l.locationid"
        strSQL &= " left join lib_collection co on c.collectionid = co.collectionid"
        strSQL &= " where s.bookshelfid = :bookshelfid"
        Dim db As New db
        Return Table(db.GetDatatable(strSQL, New SQLParam(":bookshelfid", id, OracleDbType.Varchar2, 100)), "BookShelf")
    End Function

    ''' <summary>
    ''' Where the shelf stands: the bookcase's map and point on it, and the shelf's row and column.
    ''' </summary>
    Public Function getBookShelfPoint(ByVal id As String) As DataTable
        strSQL = "select to_char(s.bookshelfid) as bookshelfid, s.bookshelfname, to_char(s.shelfrow) as shelfrow, to_char(s.shelfcol) as shelfcol"
        strSQL &= ", to_char(c.bookcaseid) as bookcaseid, c.bookcasename, c.mappath, to_char(c.pointx) as pointx, to_char(c.pointy) as pointy"
        strSQL &= " from lib_bookshelf s, lib_bookcase c where s.bookcaseid = c.bookcaseid and s.bookshelfid = :bookshelfid"
        Dim db As New db
        Return Table(db.GetDatatable(strSQL, New SQLParam(":bookshelfid", id, OracleDbType.Varchar2, 100)), "BookShelfPoint")
    End Function

    ''' <summary>
    ''' The item of the barcode with its place.
    ''' </summary>
    Public Function getItemInfo(ByVal id As String) As DataTable
        strSQL = ItemSQL & " where i.barcode = :barcode"
        Dim db As New db
        Return Table(db.GetDatatable(strSQL, New SQLParam(":barcode", id, OracleDbType.Varchar2, 100)), "ItemInfo")
    End Function

End Class
