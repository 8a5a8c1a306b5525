''' <summary>
''' Stock-taking by location, collection, bookcase and shelf. A scan of an item in its right place
''' adds a row to lib_inventory (invstatus 1) for the current round; a reset closes the round of the
''' items in a place (invstatus 0). Lists come back empty (never Nothing) when a query fails.
''' </summary>
Public Class Inventory

    ''' <summary>
    ''' Every method reassigns this before building its own query, so no SQL text carries over from
    ''' one call to the next.
    ''' </summary>
    Private strSQL As String

    ''' <summary>
    ''' A failed query gives Nothing. It is replaced by a table with no rows and no columns, so the
    ''' list methods never return Nothing.
    ''' </summary>
    Private Shared Function Table(dt As DataTable) As DataTable
        If dt Is Nothing Then dt = New DataTable
        Return dt
    End Function

    ''' <summary>
    ''' Locations that hold bookcases.
    ''' </summary>
    Public Function LoadLocation() As DataTable
        ' Ids go through to_char so they come back as text. Only locations that appear in
        ' lib_bookcase are listed.
        strSQL = "select to_char(l.locationid) as locationid, l.locationinitial, l.locationnamethai from lib_location l"
        strSQL &= " where l.locationid in (select locationid from lib_bookcase) order by l.locationid"
        Dim db As New db
        Return Table(db.GetDatatable(strSQL))
    End Function

    ''' <summary>
    ''' Collections that have bookcases in the location.
    ''' </summary>
    Public Function LoadCollection(ByVal locationid As String) As DataTable
        strSQL = "select to_char(co.collectionid) as collectionid, co.collectionname from lib_collection co"
        ' A collection is listed only when some bookcase of this location belongs to it.
        strSQL &= " where co.collectionid in (select collectionid from lib_bookcase where locationid = :locationid) order by co.collectionid"
        Dim db As New db
        Return Table(db.GetDatatable(strSQL, New SQLParam(":locationid", locationid, OracleDbType.Varchar2, 100)))
    End Function

    Public Function loadBookCase(ByVal locationid As String, ByVal collectionid As String) As DataTable
        strSQL = "select to_char(bookcaseid) as bookcaseid, bookcasename from lib_bookcase"
        strSQL &= " where locationid = :locationid and collectionid = :collectionid order by bookcaseid"
        Dim db As New db
        Return Table(db.GetDatatable(strSQL, New SQLParam(":locationid", locationid, OracleDbType.Varchar2, 100),
                                     New SQLParam(":collectionid", collectionid, OracleDbType.Varchar2, 100)))
    End Function

    ''' <summary>
    ''' The bookcase to list comes in as invbcid and binds to :bookcaseid. Ordering by shelfrow,
    ''' then shelfcol, returns the shelves row by row across the case.
    ''' </summary>
    Public Function LoadBookshelf(ByVal invbcid As String) As DataTable
        strSQL = "select to_char(bookshelfid) as bookshelfid, bookshelfname, to_char(shelfrow) as shelfrow, to_char(shelfcol) as shelfcol"
        strSQL &= " from lib_bookshelf where bookcaseid = :bookcaseid order by shelfrow, shelfcol"
        Dim db As New db
        Return Table(db.GetDatatable(strSQL, New SQLParam(":bookcaseid", invbcid, OracleDbType.Varchar2, 100)))
    End Function

    ''' <summary>
    ''' Copies the place columns of the first row into a ShelfRoot; no row leaves it empty.
    ''' </summary>
    Private Function ToShelfRoot(dt As DataTable) As ShelfRoot
        ' With no row, the ShelfRoot goes back with its fields as a new instance has them.
        Dim root As New ShelfRoot
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Dim dr As DataRow = dt.Rows(0)
            root.LocationID = dr("locationid").ToString
            root.LocationName = dr("locationnamethai").ToString
            root.CollectionID = dr("collectionid").ToString
            root.CollectionName = dr("collectionname").ToString
            root.BookCaseID = dr("bookcaseid").ToString
            root.BookCaseName = dr("bookcasename").ToString
            ' Only getBookShelfInfo selects the shelf columns, so a bookcase lookup leaves the
            ' shelf fields untouched.
            If dt.Columns.Contains("bookshelfid") Then
                root.BookShelfID = dr("bookshelfid").ToString
                root.BookShelfName = dr("bookshelfname").ToString
            End If
        End If
        Return root
    End Function

    ''' <summary>
    ''' This is a shared select list for the two info queries. Any query using it must give the
    ''' aliases c, l and co in its FROM. Its column names are the ones ToShelfRoot reads.
    ''' </summary>
    Private Const PlaceSQL As String = "to_char(c.locationid) as locationid, l.locationnamethai, to_char(c.collectionid) as collectionid, co.collectionname" &
        ", to_char(c.bookcaseid) as bookcaseid, c.bookcasename"

    Public Function getBookCaseInfo(ByVal bookcaseid As String) As ShelfRoot
        strSQL = "select " & PlaceSQL
        ' The left joins keep the bookcase even when its location or collection row is missing.
        ' Those names then read as "", because DBNull.ToString gives an empty string.
        strSQL &= " from lib_bookcase c left join lib_location l on c.locationid = l.locationid"
        strSQL &= " left join lib_collection co on c.collectionid = co.collectionid"
        strSQL &= " where c.bookcaseid = :bookcaseid"
        Dim db As New db
        Return ToShelfRoot(db.GetDatatable(strSQL, New SQLParam(":bookcaseid", bookcaseid, OracleDbType.Varchar2, 100)))
    End Function

    Public Function getBookShelfInfo(ByVal bookshelfid As String) As ShelfRoot
        strSQL = "select " & PlaceSQL & ", to_char(s.bookshelfid) as bookshelfid, s.bookshelfname"
        ' The inner join means a shelf whose bookcase row is missing returns no row, and so an
        ' empty ShelfRoot.
        strSQL &= " from lib_bookshelf s join lib_bookcase c on s.bookcaseid = c.bookcaseid"
        strSQL &= " left join lib_location l on c.locationid = l.locationid"
        strSQL &= " left join lib_collection co on c.collectionid = co.collectionid"
        strSQL &= " where s.bookshelfid = :bookshelfid"
        Dim db As New db
        Return ToShelfRoot(db.GetDatatable(strSQL, New SQLParam(":bookshelfid", bookshelfid, OracleDbType.Varchar2, 100)))
    End Function

    ''' <summary>
    ''' Checks a scanned item against the place being counted. exploretype is how deep the count
    ''' goes: 1 location, 2 collection, 3 bookcase, 4 shelf; only those parts are compared. The
    ''' Wrong... results carry the item's own place in Message; Complete records the scan, and a
    ''' second scan in the same round gives Repeate.
    ''' </summary>
    Public Function exploreInvent(ByVal officerid As String, ByVal locationid As String, ByVal collectionid As String, ByVal bookcaseid As String, ByVal bookshelfid As String, ByVal barcode As String, ByVal exploretype As Integer) As ExploreResult
        Dim res As New ExploreResult
        Dim db As New db
        ' Ids are converted to text so they can be compared with the string arguments below as
        ' exact text.
        strSQL = "select to_char(i.itemid) as itemid, b.title, to_char(i.locationid) as locationid, l.locationnamethai"
        strSQL &= ", to_char(i.collectionid) as collectionid, co.collectionname, to_char(s.bookcaseid) as bookcaseid, c.bookcasename"
        strSQL &= ", to_char(i.bookshelfid) as bookshelfid, s.bookshelfname"
        ' Counts the item's rows in the open round (invstatus 1), whoever scanned it and wherever.
        ' Any count above 0 means it was already found.
        strSQL &= ", (select count(*) from lib_inventory v where v.itemid = i.itemid and v.invstatus = 1) as explored"
        strSQL &= " from lib_item i left join lib_bibinfo b on i.bibid = b.bibid"
        ' The bookcase is reached only through the item's shelf. An item with no shelf gets an
        ' empty bookcaseid, which never equals a given bookcase at exploretype 3 or more.
        strSQL &= " left join lib_bookshelf s on i.bookshelfid = s.bookshelfid"
        strSQL &= " left join lib_bookcase c on s.bookcaseid = c.bookcaseid"
        strSQL &= " left join lib_location l on i.locationid = l.locationid"
        strSQL &= " left join lib_collection co on i.collectionid = co.collectionid"
        strSQL &= " where i.barcode = :barcode"
        Dim dt As DataTable = db.GetDatatable(strSQL, New SQLParam(":barcode", barcode, OracleDbType.Varchar2, 100))
        ' Nothing means the query failed, as opposed to an empty result for an unknown barcode.
        If dt Is Nothing Then
            res.ResultType = ResultType.Error
            res.Message = db.ErrorMsg
            Return res
        End If
        If dt.Rows.Count = 0 Then
            res.ResultType = ResultType.NotFound
            res.Message = barcode
            Return res
        End If

        ' If several items share the barcode, only the first row is checked.
        Dim dr As DataRow = dt.Rows(0)
        ' The checks run from the widest part of the place to the narrowest, and the first
        ' mismatch wins. With exploretype 2, an item in the right location but another collection
        ' gives WrongCollection with its own collection name; bookcase and shelf are never
        ' compared. An exploretype below 1 skips all place checks.
        If exploretype >= 1 AndAlso dr("locationid").ToString <> locationid Then
            res.ResultType = ResultType.WrongLocation
            res.Message = dr("locationnamethai").ToString
        ElseIf exploretype >= 2 AndAlso dr("collectionid").ToString <> collectionid Then
            res.ResultType = ResultType.WrongCollection
            res.Message = dr("collectionname").ToString
        ElseIf exploretype >= 3 AndAlso dr("bookcaseid").ToString <> bookcaseid Then
            res.ResultType = ResultType.WrongBookCase
            res.Message = dr("bookcasename").ToString
        ElseIf exploretype >= 4 AndAlso dr("bookshelfid").ToString <> bookshelfid Then
            res.ResultType = ResultType.WrongBookShelf
            res.Message = dr("bookshelfname").ToString
        ElseIf CInt(dr("explored")) > 0 Then
            res.ResultType = ResultType.Repeate
            res.Message = dr("title").ToString
        Else
            ' Each successful scan adds one row. The date is the server's yyyyMMdd in the Buddhist
            ' era and the time is hh24miss, each fetched by its own server query.
            strSQL = "insert into lib_inventory(itemid, officerid, invdate, invtime, invstatus) values(:itemid, :officerid, :invdate, :invtime, 1)"
            If db.Execute(strSQL, New SQLParam(":itemid", dr("itemid").ToString, OracleDbType.Varchar2, 100),
                          New SQLParam(":officerid", officerid, OracleDbType.Varchar2, 100),
                          New SQLParam(":invdate", GetServerDateTime("yyyyMMdd", True), OracleDbType.Varchar2, 100),
                          New SQLParam(":invtime", GetServerTime(), OracleDbType.Varchar2, 100)) Then
                ' Message carries the title for Complete and Repeate, the item's place name for
                ' the Wrong results, and the error text for Error.
                res.ResultType = ResultType.Complete
                res.Message = dr("title").ToString
            Else
                res.ResultType = ResultType.Error
                res.Message = db.ErrorMsg
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' The items of a place: each of locationid, collectionid, bookcaseid, bookshelfid narrows it
    ''' when not empty. Adds the bind values to params in the order of their placeholders.
    ''' </summary>
    Private Function ItemScope(locationid As String, collectionid As String, bookcaseid As String, bookshelfid As String, params As List(Of SQLParam)) As String
        ' The "1 = 1" lets every filter begin with "and"; with every argument empty, the scope is
        ' all items. The bookcase filter reaches the case through the shelf join.
        Dim sql As String = "select i.itemid from lib_item i left join lib_bookshelf s on i.bookshelfid = s.bookshelfid where 1 = 1"
        ' For example, locationid "3" and bookshelfid "12", with the others empty, add "and
        ' i.locationid = :locationid and i.bookshelfid = :bookshelfid" and append those two
        ' parameters in that order.
        If locationid <> "" Then
            sql &= " and i.locationid = :locationid"
            params.Add(New SQLParam(":locationid", locationid, OracleDbType.Varchar2, 100))
        End If
        If collectionid <> "" Then
            sql &= " and i.collectionid = :collectionid"
            params.Add(New SQLParam(":collectionid", collectionid, OracleDbType.Varchar2, 100))
        End If
        If bookcaseid <> "" Then
            sql &= " and s.bookcaseid = :bookcaseid"
            params.Add(New SQLParam(":bookcaseid", bookcaseid, OracleDbType.Varchar2, 100))
        End If
        If bookshelfid <> "" Then
            sql &= " and i.bookshelfid = :bookshelfid"
            params.Add(New SQLParam(":bookshelfid", bookshelfid, OracleDbType.Varchar2, 100))
        End If
        Return sql
    End Function

    ''' <summary>
    ''' Closes the current round of the place's items, noting the officer; True when it ran.
    ''' </summary>
    Public Function resetInvent(ByVal officerid As String, ByVal locationid As String, ByVal collectionid As String, ByVal bookcaseid As String, ByVal bookshelfid As String) As Boolean
        Dim params As New List(Of SQLParam)
        ' :officerid comes before the scope's placeholders in the statement text, so it has to be
        ' first in the list.
        params.Add(New SQLParam(":officerid", officerid, OracleDbType.Varchar2, 100))
        ' Only open rows are closed, and they stay behind as history with resetofficerid set. Once
        ' closed, the explored count in exploreInvent drops to 0, so the items scan as Complete
        ' again.
        strSQL = "update lib_inventory set invstatus = 0, resetofficerid = :officerid where invstatus = 1"
        strSQL &= " and itemid in (" & ItemScope(locationid, collectionid, bookcaseid, bookshelfid, params) & ")"
        Dim db As New db
        Return db.Execute(strSQL, params.ToArray)
    End Function

    ''' <summary>
    ''' Of the place's items: Explore those found in this round, UnExplore those in service (status
    ''' 2) not yet found, UnAvailable the rest not found.
    ''' </summary>
    Public Function inventReport(ByVal locationid As String, ByVal collectionid As String, ByVal bookcaseid As String, ByVal bookshelfid As String) As InvSummary
        Dim s As New InvSummary
        Dim params As New List(Of SQLParam)
        ' The distinct subquery counts each item once however many times it was scanned. For
        ' example, 10 items with 6 found, 3 of the rest in status 2 and 1 other give explore 6,
        ' unexplore 3 and unavailable 1.
        strSQL = "select nvl(sum(case when v.itemid is not null then 1 else 0 end), 0) as explore"
        strSQL &= ", nvl(sum(case when v.itemid is null and i.itemstatusid = 2 then 1 else 0 end), 0) as unexplore"
        ' The nvl puts items with no status among the unavailable.
        strSQL &= ", nvl(sum(case when v.itemid is null and nvl(i.itemstatusid, 0) <> 2 then 1 else 0 end), 0) as unavailable"
        ' The scope's placeholders are the only ones in this statement, so the order of params is
        ' simply the order ItemScope gave.
        strSQL &= " from lib_item i left join (select distinct itemid from lib_inventory where invstatus = 1) v on i.itemid = v.itemid"
        strSQL &= " where i.itemid in (" & ItemScope(locationid, collectionid, bookcaseid, bookshelfid, params) & ")"
        Dim db As New db
        Dim dt As DataTable = db.GetDatatable(strSQL, params.ToArray)
        ' When the query fails, all three counts stay as a new InvSummary has them.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            s.Explore = CInt(dt.Rows(0)("explore"))
            s.UnExplore = CInt(dt.Rows(0)("unexplore"))
            s.UnAvailable = CInt(dt.Rows(0)("unavailable"))
        End If
        Return s
    End Function

    ''' <summary>
    ''' The key an officer must give before a reset, from parameter InvResetKey.
    ''' </summary>
    Public Function LoadResetKey() As Verify
        Dim v As New Verify
        ' getParameter returns "" for a missing key, and that becomes the VerifyCode.
        v.VerifyCode = getParameter("InvResetKey")
        Return v
    End Function

End Class
