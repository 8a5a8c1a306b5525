Imports System.Drawing

Public Class Acquisition

    ''' <summary>
    ''' Holds the SQL most recently built by any method of this instance, since each method
    ''' overwrites it before running its query, so after a call it contains that call's statement.
    ''' </summary>
    Private strSQL As String
    ''' <summary>
    ''' Set only by the Friend query methods when they catch an exception; those methods still
    ''' return their default result (an empty table or 0), so this field is the only trace of the
    ''' failure.
    ''' </summary>
    Private Errmsg_ As String

    ''' <summary>
    ''' Doubles every single quote so a value stays inside the quoted SQL literal it is placed in,
    ''' e.g. O'Neil becomes O''Neil; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns an empty string on success and the db error text on failure, unlike
    ''' InsertSuggestion, which returns "true".
    ''' </summary>
    Public Function InsertEDBSuggestion(title As String, description As String, vdid As String, link As String, userid As String, reason As String) As String
        ' Date and time are stored as plain text, and the query methods below read the time as
        ' two-digit hour, minute and second (characters 1-2, 3-4, 5-6).
        Dim nowdate As String = GetServerDateTime("yyyyMMdd", True)
        Dim nowTime As String = GetServerTime()

        ' Starts empty, so a successful insert returns "" and any non-empty result is error text.
        Dim RetStr As String = ""
        Dim db As New db
        Try
            strSQL = "insert into lib_acqedbsuggest(ESGID,ESGTITLE,ESGDESCRIPTION,ESGVDID,ESGLINK"
            strSQL &= ",ESGDATE,ESGTIME,ESGSTATUS,SUGGESTUSERID,ESGREASON,ESGREPEATFLAG,ESGREPEATNOTE)"
            strSQL &= " VALUES("
            ' The key comes from the Oracle sequence, so callers never supply ESGID.
            strSQL &= "LIB_acqedbsuggest_SEQ.nextval"
            strSQL &= ",'" & SqlText(title) & "'"
            strSQL &= ",'" & SqlText(description) & "'"
            strSQL &= ",'" & SqlText(vdid) & "'"
            strSQL &= ",'" & SqlText(link) & "'"
            ' New e-database suggestions always start with status '1'.
            strSQL &= ",'" & nowdate & "','" & nowTime & "','1'"
            strSQL &= ",'" & SqlText(userid) & "'"
            strSQL &= ",'" & SqlText(reason) & "'"
            ' Repeat flag 0 with the fixed repeat note, the same pair InsertSuggestion writes.
            strSQL &= ",0,'ไม่ซ้ำ')"


            ' Execute reports failure by returning False rather than throwing, so its ErrorMsg is
            ' copied here; thrown exceptions are handled by the Catch below.
            If Not db.Execute(strSQL) Then RetStr = db.ErrorMsg

        Catch ex As Exception
            RetStr = ex.Message
        End Try

        Return RetStr
    End Function


    Public Function InsertSuggestion(userid As String, title As String, author As String, isbn As String, price As String, amount As String, reason As String) As String
        Dim nowdate As String = GetServerDateTime("yyyyMMdd", True)
        Dim nowTime As String = GetServerTime()

        Dim RetStr As String = ""
        Dim db As New db

        ' VB string equality treats Nothing as "", so a missing price also becomes "0" and a
        ' missing amount "1"; both are still sent as quoted text.
        If price = "" Then price = "0"
        If amount = "" Then amount = "1"
        Try
            strSQL = "insert into LIB_ACQSUGGESTION(SGTITLE,SGAUTHOR,SGISBN,SGPUBLISHER,SGPRICE,SGQUANTITY,SGDATE,SGTIME,SGREPEATFLAG,SGREPEATNOTE,SGSTATUS,SGREASON,SUGGESTUSERID,PRIOID,CONFIRMFLAG)"
            strSQL &= " VALUES("
            strSQL &= "'" & SqlText(title) & "'"
            strSQL &= ",'" & SqlText(author) & "'"
            strSQL &= ",'" & SqlText(isbn) & "'"
            ' The publisher is fixed at '0'; QuerySuggestion inner-joins SGPUBLISHER to
            ' LIB_ACQVENDOR.VDID, so these rows appear there only if a vendor row with that id
            ' exists.
            strSQL &= ",'0'"
            strSQL &= ",'" & SqlText(price) & "'"
            strSQL &= ",'" & SqlText(amount) & "'"
            strSQL &= ",'" & nowdate & "'"
            strSQL &= ",'" & nowTime & "'"
            strSQL &= ",0,'ไม่ซ้ำ'"
            ' New suggestions start with status '1'; GetResourceSuggestion lists only status 2
            ' ("Wait") and 0 ("Reject"), so a row with this initial status does not appear there.
            strSQL &= ",'1'"
            strSQL &= ",'" & SqlText(reason) & "'"
            strSQL &= ",'" & SqlText(userid) & "'"
            ' PRIOID 1 and CONFIRMFLAG 1; the confirm flag matters because QuerySuggestion lists
            ' only rows where it is 1.
            strSQL &= ",1,1)"
            ' Unlike InsertEDBSuggestion, success is reported as the literal "true", so callers
            ' must compare against that text.
            If db.Execute(strSQL) Then
                RetStr = "true"
            Else
                RetStr = db.ErrorMsg
            End If
        Catch ex As Exception
            RetStr = ex.Message
        End Try

        Return RetStr
    End Function

    ''' <summary>
    ''' All joins are inner joins, so a suggestion missing a matching vendor, process status, user
    ''' or member row is left out. There is no Try here, so database exceptions reach the caller.
    ''' </summary>
    Public Function QuerySuggestion(userid As String) As DataTable
        Dim dt As New DataTable
        Dim db As New db
        strSQL = "SELECT A.SGID,A.SGTITLE  AS TITLE,"
        strSQL &= " A.SGAUTHOR AS AUTHOR,"
        strSQL &= " A.SGISBN AS ISBN,"
        strSQL &= " NVL(B.VDNAMETH,B.VDNAMEENG) AS PUBLISHER,"
        strSQL &= " P.FNAMETHAI || ' ' || P.LNAMETHAI  AS USER_SUGGEST ,"
        strSQL &= " C.PCSDETAILTHAI AS STATUS,A.SGREASON,A.SGPRICE,"
        ' Formats the stored time, e.g. '143005' becomes '14:30:05'; a null time becomes '-'.
        strSQL &= " CASE NVL(A.SGTIME,'-')"
        strSQL &= " WHEN '-'"
        strSQL &= " THEN '-'"
        strSQL &= " ELSE SUBSTR(A.SGTIME,1,2)    ||':'    || SUBSTR(A.SGTIME,3,2)    ||':'    ||SUBSTR(A.SGTIME,5,2) END AS SGTIME,"

        strSQL &= " CASE NVL(A.SGDATE,'-')"
        strSQL &= " WHEN '-'"
        strSQL &= " THEN '-'"
        ' Rearranges a yyyyMMdd string into dd/MM/yyyy by taking characters 7-8, 5-6 and 1-4; a
        ' null date becomes '-'.
        strSQL &= " ELSE SUBSTR(A.SGDATE,7,2) ||'/' || SUBSTR(A.SGDATE,5,2) ||'/' ||SUBSTR(A.SGDATE,1,4)"
        strSQL &= " END AS SGDATE"

        strSQL &= " FROM LIB_ACQSUGGESTION a,"
        strSQL &= " LIB_ACQVENDOR b,"
        strSQL &= " LIB_ACQPROCESSSTATUS c,"
        strSQL &= " LIB_PTMEMBER p,"
        strSQL &= " LIB_PTUSER u"
        strSQL &= " WHERE a.SGPUBLISHER = b.VDID"
        strSQL &= " AND a.SUGGESTUSERID = '" & SqlText(userid) & "'"
        strSQL &= " AND a.SGSTATUS      = c.PCSID"
        strSQL &= " AND a.SUGGESTUSERID =u.USERID"
        strSQL &= " AND p.MEMBERID =u.MEMBERID"
        strSQL &= " AND a.confirmflag   =1"

        ' Sorting on the raw text gives chronological order because the date is yyyyMMdd and the
        ' time is fixed-width.
        strSQL &= " ORDER BY A.SGDATE,A.SGTIME"

        dt = db.GetDatatableWithName(strSQL, "Suggestion")
        Return dt
    End Function
    Public Function GetProcessStatus() As DataTable
        Dim dt As New DataTable
        Dim db As New db
        ' Returns every process status row in PCSID order; like QuerySuggestion, errors are not
        ' caught.
        strSQL = "SELECT * FROM LIB_ACQPROCESSSTATUS ORDER BY PCSID"
        dt = db.GetDatatableWithName(strSQL, "ProcessStatus")
        Return dt
    End Function

    ''' <summary>
    ''' STYPE picks both the rows and the column set. In each branch ROWNUM is applied outside the
    ''' ordered subquery, so the limit keeps the first numshow rows after sorting rather than an
    ''' arbitrary numshow rows.
    ''' </summary>
    Public Function GetSuggest(STYPE As Integer, numshow As Integer) As DataTable
        Dim db As New db
        Dim dt As New DataTable("LibSuggest")

        Try
            Select Case STYPE
                Case 1
                    ' Type 1 returns TAGID/TagName plus the two count columns, ordered by SORDER
                    ' ascending.
                    strSQL = "select BIBID as TAGID,TITLE as TagName, COUNTBIB, COUNTUSER from (Select * From LIB_OPACSUGGEST Where STYPE='" & STYPE & "' " &
                        " order by SORDER asc) where rownum<=" & numshow
                Case 3, 2, 4, 6
                    ' LPAD pads SORDER on the left to 10 characters, so text comparison matches
                    ' numeric order for values up to 10 digits, e.g. '9' padded sorts before '10'
                    ' padded.
                    strSQL = "select BIBID,TITLE,ISBNISSN,LANG from (Select BIBID,TITLE,ISBNISSN,LANG From LIB_OPACSUGGEST Where STYPE='" & STYPE & "' " &
                        " order by LPAD(SORDER,10) ) where rownum<=" & numshow
                Case 5
                    ' Type 5 shows the newest entries first by SDATETIME.
                    strSQL = "select BIBID,TITLE,ISBNISSN,LANG from (Select BIBID,TITLE,ISBNISSN,LANG From LIB_OPACSUGGEST Where STYPE='" & STYPE & "' " &
                        " order by SDATETIME desc) where rownum<=" & numshow
            End Select
            dt = db.GetDatatableWithName(strSQL, "LibSuggest")
        Catch ex As Exception
            ' Returns Nothing instead of an empty table on failure, so callers must check for
            ' Nothing before using the result.
            dt = Nothing
        End Try

        Return dt
    End Function


    ''' <summary>
    ''' Counts every suggestion row for the user, whatever its status or confirm flag. Any exception
    ''' yields 0, so 0 can mean no rows or a failed query.
    ''' </summary>
    Public Function CountSuggestByUserID(_userID As String) As Integer
        Try
            Dim db As New db
            strSQL = "select count(*) from lib_acqsuggestion where suggestuserid='" & SqlText(_userID) & "'"
            Return db.ExecuteScalar(strSQL)
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Lists items from acquisition records with status '2' for the user whose item status name is
    ''' 'available' in any letter case. The WHERE test on ist makes the item-status LEFT JOIN behave
    ''' like an inner join, because a null name never equals 'available'.
    ''' </summary>
    Friend Function GetSuggestionAvailable(userid As String) As DataTable
        Dim dt As New DataTable
        Try
            Dim db As New db

            ' The color columns are 'White' placeholders that the loop below replaces. The cover
            ' URL strips 'b' from the bibid and converts it to a number, dropping leading zeros,
            ' e.g. bibid 'b00123' gives '<bookcoverurl>/123/123-fc-t.gif'.
            strSQL = String.Format(
                "SELECT
                        rc.title              title,
                        i.itemid              itemid,
                        i.barcode             barcode,
                        i.bibid               bibid,
                        i.unit                unit,
                        --TO_CHAR(i.itemclassid)         itemclassid,
                        ic.itemclassname      itemclassname,
                        lc.locationinitial    locationinitial,
                        lc.locationnamethai   locationname,
                        cl.collectionname     collectionname,
                        il.callno             callno,
                        ist.itemstatusname    itemstatusname,
                        'White' as color1, 
                        'White' as color2, 
                        'White' as color3,
                        (
                            SELECT
                                value
                            FROM
                                lib_parameter
                            WHERE
                                lower(key) = 'bookcoverurl'
                        )
                        || '/'
                        || to_number(replace(i.bibid, 'b', ''))
                        || '/'
                        || to_number(replace(i.bibid, 'b', ''))
                        || '-fc-t.gif' url 
                    FROM
                        lib_acqrecord       rc
                        INNER JOIN lib_acqrecprecate   rp ON rc.acqrecid = rp.acqrecid
                        INNER JOIN lib_item            i ON rp.itemid = i.itemid
                        LEFT JOIN lib_location        lc ON i.locationid = lc.locationid
                        LEFT JOIN lib_collection      cl ON i.collectionid = cl.collectionid
                        LEFT JOIN lib_itemlabel       il ON i.itemid = il.itemid
                        LEFT JOIN lib_itemstatus      ist ON i.itemstatusid = ist.itemstatusid
                        LEFT JOIN lib_itemclass       ic ON i.itemclassid = ic.itemclassid
                    WHERE
                        acqrecstatusid = '2'
                        AND userid = '{0}'
                        AND  LOWER(ist.itemstatusname) =  'available'
                    ORDER BY
                        i.itemid DESC", SqlText(userid))
            dt = db.GetDatatable(strSQL)
            ' The table is renamed "Results", the same name the other Friend list methods use.
            dt.TableName = "Results"

            ' For each row, the call number is passed to Cataloging.getBarColor2 and its three
            ' colors are written back as HTML color strings via ColorTranslator.ToHtml, e.g.
            ' "White" or "#RRGGBB". A new Cataloging is created for every row.
            For Each dr As DataRow In dt.Rows
                Dim cat As New Cataloging
                Dim callno As CallNoFormat = cat.getBarColor2(dr.Item("callno").ToString(), "", "", 3)
                dr.Item("color1") = ColorTranslator.ToHtml(callno.cnColor1)
                dr.Item("color2") = ColorTranslator.ToHtml(callno.cnColor2)
                dr.Item("color3") = ColorTranslator.ToHtml(callno.cnColor3)
            Next

        Catch ex As Exception
            ' If the query or the color loop fails, the table returned may be empty or only partly
            ' recolored.
            Errmsg_ = ex.Message
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Applies the acquisition status, user and availability filters of GetSuggestionAvailable
    ''' without its display joins. The count is returned as text and read by GetInteger; an error
    ''' leaves 0.
    ''' </summary>
    Friend Function GetCountSuggestionAvailable(userid As String) As Integer
        Dim count As Integer = 0

        Try
            Dim db As New db

            strSQL = String.Format(
                "SELECT
                        TO_CHAR(count(i.itemid)) itemid
                    FROM
                        lib_acqrecord       rc
                        INNER JOIN lib_acqrecprecate   rp ON rc.acqrecid = rp.acqrecid
                        INNER JOIN lib_item            i ON rp.itemid = i.itemid
                        LEFT JOIN lib_itemstatus      ist ON i.itemstatusid = ist.itemstatusid
                    WHERE
                        acqrecstatusid = '2'
                        AND userid = '{0}'
                        AND  LOWER(ist.itemstatusname) =  'available'", SqlText(userid))
            count = db.GetInteger(strSQL)

        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try

        Return count
    End Function

    ''' <summary>
    ''' Lists the user's suggestions with status 0, which GetResourceSuggestion labels "Reject",
    ''' newest first by id, with both raw and formatted date and time.
    ''' </summary>
    Friend Function GetSuggestionReject(userid As String) As DataTable
        Dim dt As New DataTable

        Try
            Dim db As New db

            strSQL = String.Format(
                "SELECT
                        TO_CHAR(a.sgid) RecID,
                        a.sgdate as RecDate,
                        a.sgtime as RecTime,
                        CASE nvl(a.sgdate, '-') WHEN '-' THEN '-' ELSE SUBSTR(A.SGDATE,7,2) ||'/' || SUBSTR(A.SGDATE,5,2) ||'/' ||SUBSTR(A.SGDATE,1,4) END AS FormatDATE,
                        CASE NVL(A.SGTIME,'-') WHEN '-' THEN '-' ELSE SUBSTR(A.SGTIME,1,2)    ||':'    || SUBSTR(A.SGTIME,3,2)    ||':'    ||SUBSTR(A.SGTIME,5,2) END AS FormatTIME,
                        a.sgtitle Title,
                        TO_CHAR(a.sgquantity) Quantity
                    FROM
                        lib_acqsuggestion a
                    WHERE
                        a.suggestuserid = '{0}'
                        AND  a.sgstatus = 0
                   ORDER BY 
                        a.sgid DESC", SqlText(userid))
            dt = db.GetDatatable(strSQL)
            dt.TableName = "Results"


        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Counts the same status-0 rows GetSuggestionReject lists; an error leaves 0.
    ''' </summary>
    Friend Function GetCountSuggestionReject(userid As String) As Integer
        Dim count As Integer = 0

        Try
            Dim db As New db

            strSQL = String.Format(
                "SELECT
                        TO_CHAR(count(a.sgid)) RecID
                    FROM
                        lib_acqsuggestion a
                    WHERE
                        a.suggestuserid = '{0}'
                        AND  a.sgstatus = 0", SqlText(userid))
            count = db.GetInteger(strSQL)

        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try

        Return count
    End Function

    ''' <summary>
    ''' Combines three sources into one list by column position: suggestions with status 2 as
    ''' "Wait", acquisition records with status '1' as "In Process", and suggestions with status 0
    ''' as "Reject". RecID mixes suggestion and acquisition ids, so the Status column tells them
    ''' apart.
    ''' </summary>
    Friend Function GetResourceSuggestion(userid As String) As DataTable
        Dim dt As New DataTable

        Try
            Dim db As New db

            ' UNION drops exact duplicate rows. The final order sorts the raw yyyyMMdd RecDate
            ' text oldest first, and rows on the same date have no guaranteed order. All three
            ' placeholders receive the same escaped user id.
            strSQL = String.Format(
                "(SELECT
                            TO_CHAR(a.sgid) RecID,
                            a.sgdate RecDate,
                            a.sgtime  as RecTime,
                                CASE nvl(a.sgdate, '-') WHEN '-' THEN '-' ELSE SUBSTR(A.SGDATE,7,2) ||'/' || SUBSTR(A.SGDATE,5,2) ||'/' ||SUBSTR(A.SGDATE,1,4) END AS FormatDATE,
                                CASE NVL(A.SGTIME,'-') WHEN '-' THEN '-' ELSE SUBSTR(A.SGTIME,1,2)    ||':'    || SUBSTR(A.SGTIME,3,2)    ||':'    ||SUBSTR(A.SGTIME,5,2) END AS FormatTIME,
                            a.sgtitle TITLE,    
                            TO_CHAR(a.sgquantity) Quantity,   
                            'Wait' AS Status
                        FROM
                            lib_acqsuggestion a
                        WHERE
                            a.suggestuserid = '{0}'
                            AND a.sgstatus = 2)
    
                        UNION

                            (SELECT
                            TO_CHAR(acqrecid) AS RecID,
                            createdate as RecDate,
                            createtime as RecTime,
                            CASE nvl(createdate, '-') WHEN '-' THEN '-' ELSE SUBSTR(createdate,7,2) ||'/' || SUBSTR(createdate,5,2) ||'/' ||SUBSTR(createdate,1,4) END AS FormatDATE,
                                CASE NVL(createtime,'-') WHEN '-' THEN '-' ELSE SUBSTR(createtime,1,2)    ||':'    || SUBSTR(createtime,3,2)    ||':'    ||SUBSTR(createtime,5,2) END AS FormatTIME,
                            title TITLE,    
                            TO_CHAR(quantity) Quantity,    
                            'In Process' AS Status
                        FROM
                            lib_acqrecord
                        WHERE
                            userid = '{1}'
                            AND acqrecstatusid = '1')
    
                            UNION
    
                            (SELECT
                            TO_CHAR(a.sgid) RecID,
                            a.sgdate as RecDate,
                            a.sgtime as RecTime,
                            CASE nvl(a.sgdate, '-') WHEN '-' THEN '-' ELSE SUBSTR(A.SGDATE,7,2) ||'/' || SUBSTR(A.SGDATE,5,2) ||'/' ||SUBSTR(A.SGDATE,1,4) END AS FormatDATE,
                            CASE NVL(A.SGTIME,'-') WHEN '-' THEN '-' ELSE SUBSTR(A.SGTIME,1,2)    ||':'    || SUBSTR(A.SGTIME,3,2)    ||':'    ||SUBSTR(A.SGTIME,5,2) END AS FormatTIME,
                            a.sgtitle Title,
                            TO_CHAR(a.sgquantity) Quantity,
                            'Reject' AS Status
                        FROM
                            lib_acqsuggestion a
                        WHERE
                            a.suggestuserid = '{2}'
                            AND a.sgstatus = 0)
    
                            ORDER by RecDate ASC", SqlText(userid), SqlText(userid), SqlText(userid))
            dt = db.GetDatatable(strSQL)
            ' The table is named "Results" like the other Friend list methods; on an exception the
            ' empty table created above is returned.
            dt.TableName = "Results"


        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try

        Return dt
    End Function
End Class
