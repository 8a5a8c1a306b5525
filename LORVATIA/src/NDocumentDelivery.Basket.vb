Imports Oracle.ManagedDataAccess.Client
Imports System.Web
Imports LORVATIA.Database
Imports Newtonsoft.Json
Imports LORVATIA.WDSConnection
Imports LORVATIA.Library


Partial Public Class NDocumentDelivery

    Friend Function AddBasket(userid As String, ByRef bsk As NDDBasketData) As Boolean

        Dim blnout As Boolean = False
        Dim dt As DataTable
        ' item_flag is True only when an item id was supplied; it selects between the item-based
        ' checks and the JMARCID-based checks below.
        Dim item_flag As Boolean = If(bsk.ITEMID = "", 0, 1) '0/no itemid,1/has itemid
        Dim dbc As New DbConnection

        ' Only items whose status id is "1" or "6" may be added. basketList uses the same two
        ' values to compute statusactive.
        Dim capable_itemstatusid As New List(Of String) From {"1", "6"}
        Dim ddFormat As New List(Of Integer) From {1, 2, 3}

        ' The format must be 1, 2 or 3, matching the Real Item, Copy and File labels in
        ' basketList. A missing format is rejected before any database work.
        If IsNothing(bsk.DDFORMAT) OrElse Not ddFormat.Contains(bsk.DDFORMAT) Then
            Errmsg_ = "ddformat not accept"
            Return False
        End If

        ' The fee must be numeric and between 0 and 999999 inclusive, so 999999 passes and 1000000
        ' or -1 fails with this message.
        If Not IsNumeric(bsk.FEE) OrElse bsk.FEE > 999999 OrElse bsk.FEE < 0 Then
            Errmsg_ = "Fee must be 0 - 999999"
            Return False
        End If

        Try
            If item_flag Then
                'check item is available

                strSQL = "select itemid, locationid, itemstatusid from lib_item where itemid = :itemid"

                ' The item's status and location are read first. The location is copied into bsk
                ' so that the insert stores the holding location of the physical item.
                dt = dbc.GetRows(strSQL, New SQLParams() {
                                 New SQLParams(":itemid", bsk.ITEMID, OracleDbType.Varchar2, 100)})
                If dbc.getError <> "" Then
                    Errmsg_ = dbc.getError
                    Return False
                End If
                If dt.Rows.Count = 0 Then
                    Errmsg_ = "Item not found"
                    Return False
                End If
                If Not capable_itemstatusid.Contains(dt.Rows(0).Item("itemstatusid").ToString) Then
                    Errmsg_ = "Current Item status is out of service"
                    Return False
                End If
                ' bsk is ByRef, so the caller also sees the location taken from the item row.
                bsk.LOCATIONID = dt.Rows(0).Item("locationid").ToString


                'check duplicate item
                strSQL = "select * from lib_nddbasket where itemid = :itemid and userid = :userid and ddformat =:ddformat and inbasketst = 1"

                ' Duplicates are judged only among rows still in the basket (inbasketst = 1). An
                ' item removed earlier can be added again in the same format, and the same item in
                ' another format is allowed.
                dt = dbc.GetRows(strSQL, New SQLParams() {
                                 New SQLParams(":itemid", bsk.ITEMID, OracleDbType.Varchar2, 100),
                                 New SQLParams(":userid", userid, OracleDbType.Varchar2, 100),
                                 New SQLParams(":ddformat", bsk.DDFORMAT, OracleDbType.Varchar2, 100)})
                If dbc.getError <> "" Then
                    Errmsg_ = dbc.getError
                    Return False
                End If
                If dt.Rows.Count > 0 Then
                    Errmsg_ = "Duplicate item"
                    Return False
                End If
            Else
                'check duplicate item
                strSQL = "select * from lib_nddbasket where JMARCID = :JMARCID and userid = :userid and ddformat =:ddformat and inbasketst = 1"

                ' Without an item id, the JMARCID takes the item's place in the duplicate check,
                ' again per user, format and active basket rows.
                dt = dbc.GetRows(strSQL, New SQLParams() {
                                 New SQLParams(":JMARCID", bsk.JMARCID, OracleDbType.Varchar2, 100),
                                 New SQLParams(":userid", userid, OracleDbType.Varchar2, 100),
                                 New SQLParams(":ddformat", bsk.DDFORMAT, OracleDbType.Varchar2, 100)})
                If dbc.getError <> "" Then
                    Errmsg_ = dbc.getError
                    Return False
                End If
                If dt.Rows.Count > 0 Then
                    Errmsg_ = "Duplicate item"
                    Return False
                End If

                'for serial sulpjmarcid in NDD , get Main library 
                strSQL = "select locationid from lib_nddlocation where mainlibflag = 1"
                ' Basket rows without an item are assigned to the location flagged as main library
                ' in lib_nddlocation.
                bsk.LOCATIONID = dbc.GetResult(strSQL)
            End If

            Try

                Dim db As New DbConnection
                ' The exclusive lock taken inside this transaction is held until the commit or
                ' rollback below. A second AddBasket waits at the lock statement, so it reads the
                ' max id only after this insert is committed.
                db.TransactionStart()
                ' One insert at a time, so that no two read the same max + 1.
                db.TransExecute("lock table lib_nddbasket in exclusive mode")
                strSQL = " insert into lib_nddbasket ( DDINBASKETID,DDFORMAT,PAGE,COPYNUM,FEE,INBASKETST,USERID,LOCATIONID,ITEMID,JMARCID,MATTYPEID)"
                ' The new id is one more than the largest existing id, including removed rows. For
                ' example, max 41 gives 42, and an empty table gives nvl(null,0)+1 = 1.
                strSQL &= " values( (select nvl(max(DDINBASKETID),0)+1 from lib_nddbasket),:DDFORMAT, :Page, :COPYNUM, :FEE, 1,:userid,:LOCATIONID,:ITEMID,:JMARCID,:MATTYPEID)"
                ' The generated id is returned through an output bind rather than read back with a
                ' second query, which keeps it inside the locked transaction.
                strSQL &= " returning DDINBASKETID into :uddinbasketid "
                Dim retVal = db.TransExecuteReturn(strSQL, New SQLParams() {
                                                    New SQLParams(":DDFORMAT", bsk.DDFORMAT, OracleDbType.Varchar2, 100),
                                                    New SQLParams(":Page", bsk.PAGE, OracleDbType.Varchar2, 100),
                                                    New SQLParams(":COPYNUM", bsk.COPYNUM, OracleDbType.Varchar2, 100),
                                                    New SQLParams(":FEE", bsk.FEE, OracleDbType.Varchar2, 100),
                                                    New SQLParams(":userid", userid, OracleDbType.Varchar2, 100),
                                                    New SQLParams(":LOCATIONID", bsk.LOCATIONID, OracleDbType.Varchar2, 100),
                                                    New SQLParams(":ITEMID", bsk.ITEMID, OracleDbType.Varchar2, 100),
                                                    New SQLParams(":JMARCID", bsk.JMARCID, OracleDbType.Varchar2, 100),
                                                    New SQLParams(":MATTYPEID", bsk.MATTYPEID, OracleDbType.Varchar2, 100)},
                                                   New SQLParams() {
                                                    New SQLParams(":uddinbasketid", bsk.DDINBASKETID, OracleDbType.Varchar2, 100)})
                ' The returned id is written into bsk.DDINBASKETID, which the caller receives
                ' through the ByRef parameter.
                retVal.TryGetValue(":uddinbasketid", bsk.DDINBASKETID)
                ' Commit or rollback depends on the connection's error text, not on exceptions, so
                ' both must be checked after the insert.
                If db.getError <> "" Then
                    db.TransactionRollback()
                    Errmsg_ = db.getError
                    blnout = False
                Else
                    db.TransactionCommit()
                    blnout = True
                End If
                db.CloseConn()

            Catch ex As Exception
                ' An exception in the insert block stores its message and leaves blnout False, so
                ' the function returns False.
                Errmsg_ = ex.Message
            End Try
        Catch ex As Exception
            Errmsg_ = ex.Message
            blnout = False

        Finally
            ' Only the connection used for the checks is closed here. The insert connection is
            ' closed inside the inner block.
            dbc.CloseConn()
        End Try

        Return blnout
    End Function
    ''' <summary>
    ''' Performs a partial update: each field of bsk that is an empty string is left unchanged in
    ''' the row, and every non-empty field is overwritten.
    ''' </summary>
    Friend Function EditBasket(userid As String, ddinbasketid As String, bsk As NDDBasketData) As Boolean
        Dim dbc As New DbConnection
        Try
            Dim param As New List(Of SQLParams)
            ' The location is derived rather than taken from bsk. An item id brings the item's own
            ' location, and a JMARCID brings the main-library location, the same rule that
            ' AddBasket uses.
            If bsk.ITEMID <> "" Then
                strSQL = "select locationid from lib_item where itemid=:itemid"
                bsk.LOCATIONID = dbc.GetResult(strSQL, New SQLParams() {New SQLParams(":itemid", bsk.ITEMID, OracleDbType.Varchar2, 100)})
            End If
            If bsk.JMARCID <> "" Then
                strSQL = "select locationid from lib_nddlocation where mainlibflag = 1"
                bsk.LOCATIONID = dbc.GetResult(strSQL)
            End If
            ' INBASKETST is always set to 1, so editing a row that RemovefromBasket had cleared
            ' puts it back in the basket.
            strSQL = " update lib_nddbasket set INBASKETST=1"
            If bsk.DDFORMAT <> "" Then
                strSQL &= " ,DDFORMAT = :DDFORMAT"
                param.Add(New SQLParams(":DDFORMAT", bsk.DDFORMAT, OracleDbType.Varchar2, 100))
            End If
            If bsk.PAGE <> "" Then
                strSQL &= " ,PAGE=:PAGE"
                param.Add(New SQLParams(":PAGE", bsk.PAGE, OracleDbType.Varchar2, 100))
            End If
            If bsk.COPYNUM <> "" Then
                strSQL &= " ,COPYNUM=:COPYNUM"
                param.Add(New SQLParams(":COPYNUM", bsk.COPYNUM, OracleDbType.Varchar2, 100))
            End If
            If bsk.FEE <> "" Then
                strSQL &= " ,FEE=:FEE"
                param.Add(New SQLParams(":FEE", bsk.FEE, OracleDbType.Varchar2, 100))
            End If
            If bsk.ITEMID <> "" Then
                strSQL &= " ,ITEMID=:ITEMID"
                ' LOCATIONID is bound once per update. The JMARCID branch adds it only when no
                ' item id is given, so the same bind name is never added twice.
                strSQL &= " ,LOCATIONID=:LOCATIONID"
                param.Add(New SQLParams(":ITEMID", bsk.ITEMID, OracleDbType.Varchar2, 100))
                param.Add(New SQLParams(":LOCATIONID", bsk.LOCATIONID, OracleDbType.Varchar2, 100))
            End If
            If bsk.JMARCID <> "" Then
                strSQL &= " ,JMARCID=:JMARCID"
                If bsk.ITEMID = "" Then strSQL &= " ,LOCATIONID=:LOCATIONID"
                param.Add(New SQLParams(":JMARCID", bsk.JMARCID, OracleDbType.Varchar2, 100))
                If bsk.ITEMID = "" Then param.Add(New SQLParams(":LOCATIONID", bsk.LOCATIONID, OracleDbType.Varchar2, 100))
            End If
            If bsk.MATTYPEID <> "" Then
                strSQL &= " ,MATTYPEID=:MATTYPEID"
                param.Add(New SQLParams(":MATTYPEID", bsk.MATTYPEID, OracleDbType.Varchar2, 100))
            End If
            strSQL &= " where DDINBASKETID =:basketid"
            param.Add(New SQLParams(":basketid", ddinbasketid, OracleDbType.Varchar2, 100))
            ' With an empty userid, the update matches on the basket id alone. With a userid, a
            ' row owned by another user is not touched.
            If userid <> "" Then
                strSQL &= " and userid = :userid"
                param.Add(New SQLParams(":userid", userid, OracleDbType.Varchar2, 100))
            End If

            dbc.Execute(strSQL, param.ToArray)
            If dbc.getError <> "" Then
                EditBasket = False
                Errmsg_ = dbc.getError
            Else
                EditBasket = True
            End If
        Catch ex As Exception
            Errmsg_ = ex.Message
            EditBasket = False
        Finally
            dbc.CloseConn()
        End Try
    End Function

    ''' <summary>
    ''' Returns a DataSet when userid is given and a plain DataTable otherwise, so callers must
    ''' check the type they receive.
    ''' </summary>
    Friend Function basketList(userid As String, ddinbasketid As String)

        Dim ds_ As New DataSet
        Dim dt As New DataTable
        Dim dbc As New DbConnection
        Try
            Dim param As New List(Of SQLParams)

            ' The title comes from the bibliographic record when the row has an item, and from
            ' lib_srljfilter by JMARCID otherwise.
            strSQL = " select case when b.itemid is not null then f.title else j.title end as title, ddformat"
            strSQL &= " ,case ddformat when 1 then 'Real Item' when 2 then 'Copy' when 3 then 'File' end as ddformatstr"
            ' Builds the cover image URL from the bookcoverurl parameter and the numeric part of
            ' bibid. For example, bibid b123 gives base/123/123-fc-t.gif.
            strSQL &= " ,(select value from lib_parameter where lower(key) = 'bookcoverurl' ) || '/'  || "
            strSQL &= " to_number(REPLACE(i.bibid,'b','')) || '/' || to_number(REPLACE(i.bibid,'b','')) || '-fc-t.gif'  url "
            ' statusactive is 1 for rows without an item, and 1 or 0 for item rows depending on
            ' whether the item status is 1 or 6, the same statuses AddBasket accepts.
            strSQL &= " ,case when b.itemid is not null then decode(itemstatusid,1,1, 6,1, 0 ) else 1 end as statusactive"
            ' Shows the call number with unit and copy. A unit that starts with a letter is
            ' appended as /unit, otherwise as /Unit n, and copy 0 is omitted. For example, unit
            ' "2" and copy 1 give callno/Unit 2/Copy 1.
            strSQL &= " ,case when b.itemid is not null then i.callno || decode(length(trim(i.unit)), null, '', decode(regexp_instr(trim(i.unit), '[[:alpha:]]'), 1, '/'|| trim(i.unit), '/Unit '||trim(i.unit))) ||decode(i.copy, 0, '', '/Copy '||trim(i.copy)) "
            strSQL &= " else b.jmarcid end as callnoshow"
            ' locationactive is '1' only when the basket's location also appears in
            ' lib_nddlocation.
            strSQL &= " ,l.locationinitial, case when (nl.locationid) is null then '0' else '1' end as locationactive, b.*  "
            strSQL &= " from lib_nddbasket b "
            strSQL &= " left join lib_item i on b.itemid = i.itemid"
            strSQL &= " left join lib_bibinfo f on i.bibid = f.bibid "
            strSQL &= " left join lib_location l on b.locationid = l.locationid  "
            strSQL &= " left join lib_nddlocation nl on l.locationid = nl.locationid "
            strSQL &= " left join lib_srljfilter j on j.jmarcid = b.jmarcid "
            ' Only rows still in the basket are listed. Rows cleared by RemovefromBasket stay in
            ' the table but are excluded here.
            strSQL &= " where  b.inbasketst = 1"
            If userid <> "" Then
                strSQL &= " and b.userid = :userid "
                param.Add(New SQLParams(":userid", userid, OracleDbType.Varchar2, 100))
            End If
            If ddinbasketid <> "" Then
                strSQL &= " and b.ddinbasketid = :ddinbasketid "
                param.Add(New SQLParams(":ddinbasketid", ddinbasketid, OracleDbType.Varchar2, 100))
            End If

            dt = dbc.GetRows(strSQL, param.ToArray)
            If dbc.getError <> "" Then
                Errmsg_ = dbc.getError
            End If

            If userid <> "" Then

                ' Formats 1 and 2 go to the RealItemCopy table, and format 3 goes to the File
                ' table.
                Dim rad = From r In dt Where r("DDFORMAT").ToString() = "1" Or r("DDFORMAT").ToString() = "2" Select r
                Dim rad_dt = New DataTable
                ' CopyToDataTable throws on an empty sequence, so an empty table without columns
                ' is used when no row matches.
                If rad.Count > 0 Then
                    rad_dt = rad.ToArray.CopyToDataTable
                End If
                rad_dt.TableName = "RealItemCopy"

                Dim fad = From r In dt Where r("DDFORMAT").ToString() = "3" Select r
                Dim fad_dt = New DataTable
                If fad.Count > 0 Then
                    fad_dt = fad.CopyToDataTable
                End If
                fad_dt.TableName = "File"

                ' The Counts table holds one row with the total basket rows for the user, across
                ' all formats.
                Dim dt_count = New DataTable("Counts")
                dt_count.Columns.Add("num")
                dt_count.Rows.Add(dt.Rows.Count.ToString)
                ds_.Tables.Add(dt_count)

                ds_.Tables.Add(rad_dt)
                ds_.Tables.Add(fad_dt)

                Return ds_
            Else
                Return dt
            End If
        Catch ex As Exception
            Errmsg_ = ex.Message
        Finally
            dbc.CloseConn()
        End Try

        ' Reached only after an exception, returning whatever rows were loaded before it.
        Return dt
    End Function

    ''' <summary>
    ''' Removal is a soft delete: INBASKETST becomes 0 and the row stays, so AddBasket's
    ''' max-plus-one id never reuses its number. The user condition stops one user from clearing
    ''' another's row.
    ''' </summary>
    Friend Function RemovefromBasket(userid As String, ddinbasketid As String) As Boolean
        Try
            Dim db As New db
            strSQL = "update lib_nddbasket set INBASKETST =0"
            strSQL &= " where DDINBASKETID =:basketid"
            strSQL &= " and userid=:userid"
            db.Execute(strSQL, New SQLParam() {New SQLParam(":basketid", ddinbasketid, OracleDbType.Varchar2, 100) _
                                              , New SQLParam(":userid", userid, OracleDbType.Varchar2, 100)})
            If db.ErrorMsg <> "" Then
                RemovefromBasket = False
                Errmsg_ = db.ErrorMsg
            Else
                RemovefromBasket = True
            End If

        Catch ex As Exception
            Errmsg_ = ex.Message
            RemovefromBasket = False
        End Try
    End Function

    ''' <summary>
    ''' Parses a page list such as "1-3, 5" and sets countpage to the number of distinct pages.
    ''' Arabic and Roman pages are counted separately. Returns False with Errmsg_ set on the first
    ''' invalid part.
    ''' </summary>
    Friend Function CheckPageformat(page As String, ByRef countpage As Integer) As Boolean

        Dim page_format_char As New List(Of String) From {"I", "V", "X", "L", "C", "D", "M"}
        Dim numArr As New List(Of String)
        Dim charArr As New List(Of String)
        ' Roman letters are compared in upper case, and all spaces are stripped before splitting,
        ' so " 1 - 3 " equals "1-3".
        page = page.ToUpper
        Dim blncharpage As Boolean
        Try
            Dim spliComma As String() = Replace(page, " ", "").Split(",")
            For Each d In spliComma
                Dim spliDash As String() = d.Split("-")
                For Each c In spliDash
                    blncharpage = False
                    If Not IsNumeric(c) Then
                        ' A non-numeric part must consist only of I, V, X, L, C, D and M. An empty
                        ' part has no characters, so it passes as Roman and is skipped later in
                        ' Case 1.
                        For Each g In c
                            If Not page_format_char.Contains(g) Then
                                Errmsg_ = "Page must be number"
                                CheckPageformat = False
                                Exit Try
                            End If
                        Next
                        ' blncharpage reflects only the last part of the dash split, which is why
                        ' the Case 2 branch also checks the first part.
                        blncharpage = True

                    Else
                        ' IsNumeric accepts "2.5", so fractional page numbers are rejected here
                        ' explicitly.
                        If CDbl(c) Mod 1 > 0 Then
                            Errmsg_ = "Decimal value not accept"
                            CheckPageformat = False
                            Exit Try
                        End If
                    End If
                Next
                Select Case spliDash.Length
                    Case 2
                        ' Both ends numeric is an Arabic range. The start must not exceed the end,
                        ' and neither end may be zero, so "5-3" and "0-2" fail.
                        If IsNumeric(spliDash(0)) AndAlso IsNumeric(spliDash(1)) Then

                            Dim int1 As Integer = CInt(spliDash(0))
                            Dim int2 As Integer = CInt(spliDash(1))

                            If int1 > int2 Then
                                Errmsg_ = "Wrong format"
                                CheckPageformat = False
                                Exit Try
                            ElseIf (int1.Equals(0) OrElse int2.Equals(0)) Then
                                Errmsg_ = "Page no. can not be zero."
                                CheckPageformat = False
                                Exit Try

                            ElseIf int1 = int2 Then
                                countpage += 1
                                If numArr.Contains(int1) Then
                                Else
                                    numArr.Add(int1)
                                End If

                            Else
                                ' Each page in the range is recorded once. For "1-3,2,5", this
                                ' loop stores 1, 2 and 3, and the later "2" is already present, so
                                ' the final count is 4.
                                countpage += (int2 - int1) + 1
                                For index = int1 To int2
                                    If Not numArr.Contains(index) Then
                                        numArr.Add(index)
                                    End If
                                Next
                            End If
                        Else
                            ' A range mixing a number and Roman letters, such as "3-IV", falls
                            ' through to the Wrong format message.
                            If blncharpage AndAlso Not IsNumeric(spliDash(0)) Then

                                ' Roman ranges are converted with RomanToInt and then counted like
                                ' numeric ranges, in their own list.
                                Dim spint1 As Integer = RomanToInt(spliDash(0))
                                Dim spint2 As Integer = RomanToInt(spliDash(1))

                                If spint1 = spint2 Then
                                    countpage += 1
                                    If charArr.Contains(spint1) Then
                                    Else
                                        charArr.Add(spint1)
                                    End If
                                Else
                                    If spint1 > spint2 Then
                                        Errmsg_ = "Wrong format"
                                        CheckPageformat = False
                                        Exit Try
                                    Else
                                        countpage += (spint2 - spint1) + 1
                                        For index = spint1 To spint2
                                            If Not charArr.Contains(index) Then
                                                charArr.Add(index)
                                            End If
                                        Next
                                    End If

                                End If
                            Else
                                Errmsg_ = "Wrong format"
                                CheckPageformat = False
                                Exit Try
                            End If
                        End If
                    Case 1
                        If Not spliDash(0) = "" Then
                            countpage += 1
                            If blncharpage Then
                                If Not charArr.Contains(RomanToInt(spliDash(0))) Then
                                    charArr.Add(RomanToInt(spliDash(0)))
                                End If

                            Else

                                ' A single page "0" is rejected.
                                If CInt(spliDash(0)) = 0 Then
                                    Errmsg_ = "Page no. can not be zero."
                                    CheckPageformat = False
                                    Exit Try
                                End If
                                If Not numArr.Contains(spliDash(0)) Then
                                    numArr.Add(spliDash(0))
                                End If
                            End If
                        End If
                    ' More than one dash in a part, as in "1-2-3", is rejected.
                    Case Else
                        Errmsg_ = "Wrong format"
                        CheckPageformat = False
                        Exit Try
                End Select
            Next
            CheckPageformat = True
        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try
        ' The running countpage additions above are replaced by the distinct total. This also runs
        ' after a failed check, leaving the pages gathered so far.
        countpage = charArr.Count + numArr.Count
    End Function

    ''' <summary>
    ''' An empty locationid returns every location's shipping cost. Any exception is swallowed, and
    ''' the result is then an empty table.
    ''' </summary>
    Friend Function GetLocationShippingcost(Optional locationid As String = "") As DataTable
        Dim dt As New DataTable
        Try
            Dim param As New List(Of SQLParam)
            Dim db As New db
            strSQL = "select locationid, shippingcost from lib_nddlocation "
            If locationid <> "" Then
                strSQL &= " where locationid = :locationid"
                param.Add(New SQLParam(":locationid", locationid, OracleDbType.Varchar2, 100))
            End If
            dt = db.GetDatatable(strSQL, param.ToArray)
        Catch ex As Exception

        End Try
        Return dt
    End Function

    Friend Function checkContinueRequest(id As String) As Boolean
        Dim blnout As Boolean = False
        Try
            Dim db As New db

            Dim str_query_continue = "select value from lib_parameter where upper(key) ='CONTINUERDREQUEST' "
            ' When the CONTINUERDREQUEST parameter converts to True, the open-request check is
            ' skipped and the patron may continue.
            If db.GetString(str_query_continue) Then
                Return True
            End If
            ' Counts the user's requests whose current process is 6, 9, 11 or 12. Any such request
            ' makes the result False.
            str_query_continue = "select count(*) from lib_nddrequest where userid = :userid and rqcurrentprocess in (6,9,12,11)"
            Dim count_record_not_complete = db.ExecuteScalar(str_query_continue, New SQLParam() {New SQLParam(":userid", id, OracleDbType.Varchar2, 100)})
            If db.ErrorMsg <> "" Then
                Errmsg_ = db.ErrorMsg
            End If
            ' A database error leaves the count at whatever ExecuteScalar returned, and Errmsg_ is
            ' set. An exception leaves blnout False.
            blnout = If(count_record_not_complete > 0, False, True)
        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try
        Return blnout
    End Function
End Class
