' Handles the transit step of delivery requests held in lib_nddrequest, lib_nddreqitem and
' lib_nddpointdeliver, and the queries behind an officer's in-transit lists. The two
' state-changing methods, GrabReceivefortransit and RejectRequest, open one DbConnection
' transaction before their Try. They check the request row, update its items and then the request,
' and write history rows. At their L1 label they commit when Errmsg_ is empty and roll back
' otherwise. The remaining methods run single statements through db and return a DataTable, a
' string or a flag. Every method builds its SQL in the shared strSQL field, and most report
' failures through Errmsg_, so callers read Errmsg_ after a False, Nothing or empty result.
Imports System.Text.RegularExpressions
Imports Oracle.ManagedDataAccess.Client
Imports LORVATIA.Database

Partial Public Class NDocumentDelivery

    ''' <summary>
    ''' Moves a request at process 6 into transit in one transaction. Each item at process 6 goes to
    ''' 14 and gets a history row. A lib_nddpointdeliver row is opened with status 1 and delivertype
    ''' 1, taken from the request's point and planned date and time. The request then moves to
    ''' process 12, and a request history row with condid 18 is written. Returns True only after the
    ''' commit; a validation or database error sets Errmsg_ and returns False.
    ''' </summary>
    Friend Function GrabReceivefortransit(officerid As String, requestid As String) As Boolean


        Dim condid As Integer
        Dim rqcurrentprocess As Integer

        ' grab receive for transit
        Dim DbConn As New Database.DbConnection
        ' The transaction starts before the Try, so every TransGetRows and TransExecute below runs
        ' inside it until L1 commits or rolls back.
        DbConn.TransactionStart()
        ' actid stays empty unless at least one item row is fetched; after the loop it decides the
        ' request-level condid and process.
        Dim actid As String = ""


        Try
            ' Cleared first so the test at L1 reflects only this call.
            Errmsg_ = ""
            strSQL = "select * from lib_nddrequest where requestid = :requestid "
            Dim dtreq As DataTable = DbConn.TransGetRows(strSQL,
                                                          New SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100))
            If IsNothing(dtreq) OrElse dtreq.Rows.Count = 0 Then
                Errmsg_ = "current process not accept for received"
                GoTo L1
            End If
            ' Process 4 gets its own message so the caller learns to transit the item first; any
            ' value other than 6 is refused by the next check.
            If dtreq.Rows(0)("rqcurrentprocess").ToString() = "4" Then
                Errmsg_ = "current process not accept for transit, Please transit item before receive"
                GoTo L1
            End If
            If dtreq.Rows(0)("rqcurrentprocess").ToString() <> "6" Then
                Errmsg_ = "current process not accept for transit, process must be waiting for transit(Point delivery)"
                GoTo L1

            End If

            '' -- 2.2.6	Select  lib_nddreqitem by requestid that rdcurrentprocess = 6

            strSQL = "select * from lib_nddreqitem where requestid = :requestid and rdcurrentprocess =6 "
            Dim dtitems As DataTable = DbConn.TransGetRows(strSQL,
                                                          New SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100))
            ' Each database step checks getError and jumps to L1, where a non-empty Errmsg_ leads
            ' to the rollback; the inner test repeats the outer one.
            If DbConn.getError <> "" Then
                Errmsg_ = DbConn.getError
                If Errmsg_ <> "" Then
                    GoTo L1
                End If
            End If

            ' -- 3.2.2	update lib_nddreqitem set rdcurrentprocess = 14 where rditemid = :rditemid (Loop)

            For Each dritem As DataRow In dtitems.Rows
                Dim itemprocess As String = dritem("rdcurrentprocess").ToString
                ' The query already keeps only rows at process 6, so each fetched row takes this
                ' branch; the update repeats the process-6 guard, so it changes nothing if the row
                ' no longer holds 6.
                If itemprocess = "6" Then
                    actid = "16"
                    strSQL = "update lib_nddreqitem set rdcurrentprocess = 14 where rditemid = :rditemid and rdcurrentprocess =6 "

                    DbConn.TransExecute(strSQL, New SQLParams(":rditemid", dritem("rditemid").ToString, OracleDbType.Varchar2, 100))
                    If DbConn.getError <> "" Then
                        Errmsg_ = DbConn.getError
                        If Errmsg_ <> "" Then
                            GoTo L1
                        End If
                    End If

                End If

                ' -- 2.2.12	Insert lib_ndditemhistory

                strSQL = "insert into lib_ndditemhistory (userflag, actid, rditemid, actpersonid)"
                strSQL &= " values(1, :actid, :rditemid, :userid)"

                DbConn.TransExecute(strSQL, New SQLParams(":actid", actid, OracleDbType.Varchar2, 100),
                                             New SQLParams(":rditemid", dritem("rditemid").ToString, OracleDbType.Varchar2, 100),
                                              New SQLParams(":userid", officerid, OracleDbType.Varchar2, 100))
                If DbConn.getError <> "" Then
                    Errmsg_ = DbConn.getError
                    If Errmsg_ <> "" Then
                        GoTo L1
                    End If
                End If
            Next
            '' -- update condition
            If CDbl(actid) = 16 Then
                condid = 18
                rqcurrentprocess = 12

            End If

            ' -- 2.1.3	insert lib_nddpointdeliver 
            strSQL = "insert into lib_nddpointdeliver(deliverid, officerid, userid, pointid, deliverdate, delivertime, status,requestid, delivertype)"
            strSQL &= " values( lib_nddpointdeliver_seq.nextval,:officerid, :userid, :pointid, :deliverdate, :delivertime , 1, :requestid,1)"

            DbConn.TransExecute(strSQL,
                                New SQLParams(":officerid", officerid, OracleDbType.Varchar2, 100),
                                              New SQLParams(":userid", dtreq.Rows(0)("userid").ToString, OracleDbType.Varchar2, 100),
                                              New SQLParams(":pointid", dtreq.Rows(0)("pointid").ToString, OracleDbType.Varchar2, 100),
                                              New SQLParams(":deliverdate", dtreq.Rows(0)("POINTDELVDATE").ToString, OracleDbType.Varchar2, 100),
                                              New SQLParams(":delivertime", dtreq.Rows(0)("POINTDELVTIME").ToString, OracleDbType.Varchar2, 100),
                                              New SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100))
            If DbConn.getError <> "" Then
                Errmsg_ = DbConn.getError
                If Errmsg_ <> "" Then
                    GoTo L1
                End If
            End If

            ' -- 2.1.4	update lib_nddrequest rqcurrentprocess=  :rqcurrentprocess where requestid = :requestid 
            strSQL = " update lib_nddrequest set rqcurrentprocess = :rqcurrentprocess, requeststatus= 1 where requestid = :requestid "

            DbConn.TransExecute(strSQL, New SQLParams(":rqcurrentprocess", rqcurrentprocess.ToString, OracleDbType.Varchar2, 100),
                                          New SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100))
            If DbConn.getError <> "" Then
                Errmsg_ = DbConn.getError
                If Errmsg_ <> "" Then
                    GoTo L1
                End If
            End If

            ' A request history row with userflag 2, recording the condid chosen after the item
            ' loop.
            strSQL = " insert into lib_nddreqhistory (userflag, requestid, actpersonid, condid)"
            strSQL &= " values(2, :requestid,:userid, :condid)"

            DbConn.TransExecute(strSQL, New SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100),
                                            New SQLParams(":userid", officerid, OracleDbType.Varchar2, 100),
                                            New SQLParams(":condid", condid.ToString, OracleDbType.Varchar2, 100))

            If DbConn.getError <> "" Then
                Errmsg_ = DbConn.getError
                If Errmsg_ <> "" Then
                    GoTo L1
                End If
            End If
' Reached by every GoTo and by falling through after the last statement; only Errmsg_ decides
' between commit and rollback.
L1:
            If Errmsg_ = "" Then
                DbConn.TransactionCommit()
            Else
                DbConn.TransactionRollback()
                Return False
            End If
        Catch ex As Exception
            ' An exception skips L1, so this path closes the connection and returns False with the
            ' exception message.
            Errmsg_ = ex.Message
            DbConn.CloseConn(Nothing)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Lists the open status 1, delivertype 1 deliver rows at one point, with requester names
    ''' joined through lib_ptuser and lib_ptmember, and flags deliveries that are due soon. Officer
    ''' and delivery time narrow the list only when given. Returns Nothing on an exception; on a db
    ''' error it returns what GetDatatable produced, with Errmsg_ set.
    ''' </summary>
    Friend Function GetOrderInpoint(pointid As String, officerid As String, deliverdate As String, delivertime As String) As DataTable

        ' Also refreshes the shared GlobalVar.Todate, which decides below whether undated rows are
        ' included.
        GlobalVar.Todate = GlobalVar.GetServerDateTime("yyyyMMdd", True)
        Dim ds As DataTable
        Dim db As db
        Dim lstOfSQLParameters As New List(Of SQLParam)
        lstOfSQLParameters.Add(New SQLParam(":pointid", pointid, OracleDbType.Varchar2, 100))

        Try

            strSQL = " select v.requestcode, v.requestid, v.userid, v.fnamethai, v.lnamethai ,v.pointname,v.deliverid, v.pointid, "
            strSQL &= " v.deliverdate , v.delivertime  ,"
            ' noticeflag is 1 when the delivery moment lies from zero up to c minutes ahead, c
            ' being the CirRDGrabNotice value from lib_parameter. Example: a delivery 45 minutes
            ' ahead gives diffval 45 and is flagged when c is 60. A past delivery gives a negative
            ' diffval and flag 0.
            strSQL &= " case when diffval between 0 and v.c then 1 else 0 end as noticeflag"
            strSQL &= " from (select r.requestcode, r.requestid,r.userid, m.fnamethai, m.lnamethai ,r.pointname, d.deliverid, d.pointid, d.deliverdate,d.delivertime, "
            strSQL &= " (SELECT value FROM lib_parameter WHERE KEY = 'CirRDGrabNotice' ) c,"
            ' Rows with neither a date nor a time get diffval -1, which never lies between 0 and
            ' c, so they are never flagged.
            strSQL &= "  case when (d.deliverdate is null and d.delivertime is null) then -1 "
            ' deliverdate and delivertime are parsed in the Thai Buddhist calendar, and the
            ' current time is rendered the same way, so both timestamps share the Buddhist-era
            ' year before subtracting. diffval is the whole interval in minutes.
            Dim diff As String = " TO_TIMESTAMP( d.deliverdate    || ' ' || d.delivertime,'YYYYMMDD HH24:MI:SS', 'NLS_CALENDAR=''THAI BUDDHA''') "
            diff &= " - TO_TIMESTAMP(TO_CHAR(systimestamp,'YYYY-MM-DD HH24:MI:SS', 'NLS_CALENDAR=''THAI BUDDHA'''),'YYYY-MM-DD HH24:MI:SS', 'NLS_CALENDAR=''THAI BUDDHA''') "
            ' The interval is converted to whole minutes, with seconds dropped: 1 day, 2 hours and
            ' 5 minutes gives 1*1440 + 2*60 + 5 = 1565.
            strSQL &= " else extract( day FROM" & diff & ") * 1440 + extract( hour FROM" & diff & ") * 60 + extract( minute FROM" & diff & ") end as diffval "
            strSQL &= " from lib_nddpointdeliver d"
            strSQL &= " left join lib_nddrequest r on d.requestid = r.requestid "
            strSQL &= " left join lib_ptuser u on d.userid = u.userid "
            strSQL &= " left join lib_ptmember m on u.memberid = m.memberid"
            strSQL &= " where d.status = 1 "
            strSQL &= " and d.delivertype = 1"
            strSQL &= " and d.pointid = :pointid"
            ' A blank officerid lists every officer's rows at the point.
            If officerid <> "" Then
                strSQL &= " and d.officerid = :officerid"
                lstOfSQLParameters.Add(New SQLParam(":officerid", officerid, OracleDbType.Varchar2, 100))
            End If
            ' For a blank date or today's date, rows with no deliverdate are listed alongside
            ' today's. Any other date must match exactly.
            If deliverdate = "" OrElse deliverdate = GlobalVar.Todate Then
                strSQL &= " and (d.deliverdate is null or d.deliverdate = :todate)"

                lstOfSQLParameters.Add(New SQLParam(":todate", GlobalVar.Todate, OracleDbType.Varchar2, 100))

            Else
                strSQL &= " and  d.deliverdate = :deliverdate"
                lstOfSQLParameters.Add(New SQLParam(":deliverdate", deliverdate, OracleDbType.Varchar2, 100))

            End If
            ' A blank delivertime keeps every time slot.
            If delivertime <> "" Then
                strSQL &= " and d.delivertime = :delivertime"
                lstOfSQLParameters.Add(New SQLParam(":delivertime", delivertime, OracleDbType.Varchar2, 100))

            End If
            ' The outer select lets noticeflag compare the computed diffval and c by their column
            ' names.
            strSQL &= " ) v"

            db = New db
            ds = db.GetDatatable(strSQL, lstOfSQLParameters.ToArray)

            If db.ErrorMsg <> "" Then
                Errmsg_ = db.ErrorMsg
                GoTo L1
            End If
        Catch ex As Exception
            Errmsg_ = ex.Message
            Return Nothing
        End Try
L1:
        Return ds


    End Function

    ''' <summary>
    ''' Stores slipname in the signature column of the request's deliver rows. Without deliverid,
    ''' every lib_nddpointdeliver row of the request is updated; with it, only that row is. Returns
    ''' False with Errmsg_ set when the update fails.
    ''' </summary>
    Friend Function updateSignature(requestid As String, slipname As String, Optional deliverid As String = "") As Boolean
        Dim lstOfSQLParameters As New List(Of SQLParam)
        lstOfSQLParameters.Add(New SQLParam(":imgsignature", slipname, OracleDbType.Varchar2, 100))
        lstOfSQLParameters.Add(New SQLParam(":requestid", requestid, OracleDbType.Varchar2, 100))

        Try
            strSQL = "update lib_nddpointdeliver set  signature = :imgsignature where requestid = :requestid "
            If deliverid <> "" Then
                strSQL &= " and deliverid =:deliverid"
                lstOfSQLParameters.Add(New SQLParam(":deliverid", deliverid, OracleDbType.Varchar2, 100))

            End If

            Dim db As New db
            db.Execute(strSQL, lstOfSQLParameters.ToArray)
            If db.ErrorMsg <> "" Then
                Errmsg_ = db.ErrorMsg
                Return False
            End If
        Catch ex As Exception
            Errmsg_ = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns one row per distinct deliverdate among the officer's open status 1, delivertype 1
    ''' deliver rows, in deliverdate order, each with a display label. An error sets Errmsg_ and
    ''' yields the empty table.
    ''' </summary>
    Public Function GetGroupDate(officerid As String) As DataTable
        Dim dt As New DataTable
        Try
            ' Adding 5430000 to the numeric yyyymmdd form adds 543 to the year: 20240115 becomes
            ' 25670115. A null date is shown as today's shifted date. Both null and today are
            ' labelled Today, so that label can appear on two rows. Other dates subtract 5430000
            ' to get a date to_date can read for weekday and month, while the day comes from
            ' characters 7-8: 25670115 gives MON 15 JAN.
            strSQL = "SELECT
                                    (CASE
                                        WHEN deliverdate IS NULL THEN
                                            to_char(to_char(trunc(sysdate), 'yyyymmdd', 'nls_date_language = English') + 5430000)
                                        ELSE
                                            deliverdate
                                    END
                                ) AS deliverdate,
                                    (CASE 
                                    WHEN deliverdate = to_char(to_char(trunc(sysdate), 'yyyymmdd', 'nls_date_language = English') + 5430000) THEN
                                        'Today'
                                    WHEN deliverdate IS NULL then
                                        'Today'
                                    ELSE
                                       ( to_char(to_date(to_char(deliverdate - 5430000), 'yyyymmdd'), 'DY', 'nls_date_language = English')
                                      || ' '
                                      || substr(deliverdate, 7, 2)
                                      || ' '
                                      || to_char(to_date(to_char(deliverdate - 5430000), 'yyyymmdd'), 'MON', 'nls_date_language = English') )
                                END ) as DisplayDate
                        FROM
                            lib_nddpointdeliver
                        WHERE
                            status = '1'
                            AND officerid = :officerid
                            AND delivertype = 1
                        GROUP BY
                            deliverdate
                        ORDER BY
                            deliverdate"
            Dim db As New db
            dt = db.GetDatatable(strSQL, New SQLParam(":officerid", officerid, OracleDbType.Varchar2, 100))
        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Counts the officer's open status 1, delivertype 1 deliver rows per point and delivery time
    ''' for one date, joins lib_nddpoint for the point name, and orders by time. Errors set Errmsg_
    ''' and return the table as it stands.
    ''' </summary>
    Public Function GetIntransitlistbyDate(officerid As String, deliverdate As String) As DataTable
        Dim dt As New DataTable
        ' Server date in yyyyMMdd; undated rows are counted only when the requested date equals it
        ' exactly.
        Dim Today As String = GlobalVar.GetServerDateTime("yyyyMMdd", True)
        Dim lstOfSQLParameters As New List(Of SQLParam)
        Try
            strSQL = "SELECT
                        TO_CHAR(npd.pointid) as pointid,
                        pointname,
                        delivertime,
                        TO_CHAR(COUNT(npd.pointid)) As OrderinPoint
                    FROM
                        lib_nddpointdeliver   npd
                        INNER JOIN lib_nddpoint          np ON npd.pointid = np.pointid
                    WHERE
                        npd.status = '1'
                        AND officerid = :officerid
                        AND delivertype = 1"
            lstOfSQLParameters.Add(New SQLParam(":officerid", officerid, OracleDbType.Varchar2, 100))

            If Today = deliverdate Then
                ' deliverdate is matched with LIKE, so % or _ in the caller's value act as
                ' wildcards, while a plain date matches exactly.
                strSQL &= " AND (deliverdate LIKE :deliverdate
                         OR deliverdate IS NULL )"
            Else
                strSQL &= " AND deliverdate LIKE :deliverdate"
            End If
            lstOfSQLParameters.Add(New SQLParam(":deliverdate", deliverdate, OracleDbType.Varchar2, 100))

            strSQL &= " GROUP BY
                        npd.pointid,
                        pointname,
                        delivertime
                    ORDER BY
                        delivertime"

            Dim db As New db
            dt = db.GetDatatable(strSQL, lstOfSQLParameters.ToArray)
        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Total count of the officer's open status 1, delivertype 1 deliver rows, as text; an empty
    ''' string if the query throws.
    ''' </summary>
    Public Function GetOrderIntransitbyOfficer(officerid As String) As String
        Dim db As New db
        Dim orderCount As String = ""
        Try
            strSQL = "SELECT
                            TO_CHAR(COUNT(DELIVERID)) As OrderIntransit
                        FROM
                            lib_nddpointdeliver
                        WHERE
                            status = '1'
                            AND officerid = :officerid
                            AND delivertype = 1"
            orderCount = db.GetString(strSQL, New SQLParam(":officerid", officerid, OracleDbType.Varchar2, 100))
        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try
        Return orderCount
    End Function

    ''' <summary>
    ''' Reads OFFICERNOTE for the request only while its REQUESTSTATUS is 1. Because requestid is an
    ''' Integer, it enters the SQL text as plain digits through String.Format.
    ''' </summary>
    Public Function getStaffNote(requestid As Integer) As String
        Dim db As New db
        Dim Note As String = ""

        Try
            Errmsg_ = ""

            strSQL = String.Format("SELECT
                            OFFICERNOTE
                        FROM
                            LIB_NDDREQUEST
                        WHERE
                            REQUESTSTATUS = 1
                            AND REQUESTID = {0}
                        ", requestid)

            Note = db.GetString(strSQL)

        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try

        Return Note
    End Function

    ''' <summary>
    ''' Looks up REQUESTID by REQUESTCODE and returns it as text, or an empty string if the query
    ''' throws.
    ''' </summary>
    Public Function getRequestId(requestCode As String) As String
        Dim db As New db
        Dim requestid As String = ""

        Try
            Errmsg_ = ""

            strSQL = "SELECT
                            REQUESTID
                        FROM
                            LIB_NDDREQUEST
                        WHERE
                            REQUESTCODE = :requestcode
                        "

            requestid = db.GetString(strSQL, New SQLParam(":requestcode", requestCode, OracleDbType.Varchar2, 100))

        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try

        Return requestid
    End Function

    ''' <summary>
    ''' True only when the request's RQCURRENTPROCESS is 10. Any other value and any exception both
    ''' give False, and Errmsg_ is not set here, so False covers both cases.
    ''' </summary>
    Public Function CheckDelivered(requestcode As String) As Boolean
        Dim result As Boolean = False
        Try
            strSQL = "SELECT RQCURRENTPROCESS FROM LIB_NDDREQUEST"
            strSQL &= " WHERE REQUESTCODE=:requestcode"
            Dim db As New db
            Dim currentprocess As String = db.GetString(strSQL, New SQLParam(":requestcode", requestcode, OracleDbType.Varchar2, 100))
            If currentprocess = "10" Then
                result = True 'delivered
            End If
        Catch ex As Exception

        End Try
        Return result

    End Function

    ''' <summary>
    ''' Lets the owner withdraw a request still at process 1, in one transaction. Items at process
    ''' 1, 5 or 11 go to process 3 with rdstatus 0 and get a history row with actid 2. A linked
    ''' lib_item at status 27 returns to status 1. A request history row with condid 4 is written,
    ''' and the request moves to process 2 with requeststatus 1.
    ''' </summary>
    Friend Function RejectRequest(userid As String, requestid As String) As Boolean
        ' reject request (คืนเอกสาร)
        Dim RejectRequeste As Boolean = False
        Dim DbConn As New Database.DbConnection
        ' Started before the Try, so every statement below belongs to this one transaction.
        DbConn.TransactionStart()

        Try
            Errmsg_ = ""
            strSQL = "select * from lib_nddrequest where requestid = :requestid "
            Dim dtreq As DataTable = DbConn.TransGetRows(strSQL,
                                                          New SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100))
            If IsNothing(dtreq) OrElse dtreq.Rows.Count = 0 Then
                Errmsg_ = "No request found."
                GoTo L1
            End If
            If dtreq.Rows(0)("rqcurrentprocess").ToString <> "1" Then
                Errmsg_ = "Current process must be order sent to reject request."
                GoTo L1
            End If
            ' Only the request's own user may reject it; the check is an exact string comparison.
            If dtreq.Rows(0)("userid").ToString <> userid Then
                Errmsg_ = "Userid not accepts, the request must rejected by owner"
                GoTo L1
            End If
            strSQL = "select * from lib_nddreqitem where requestid = :requestid and rdcurrentprocess in (1,5,11) "
            Dim dtre As DataTable = DbConn.TransGetRows(strSQL,
                                                          New SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100))
            If DbConn.getError <> "" Then
                Errmsg_ = DbConn.getError
                If Errmsg_ <> "" Then
                    GoTo L1
                End If
            End If

            ' An empty item set skips the loop, and the request is still moved to process 2.
            For Each drre As DataRow In dtre.Rows
                strSQL = "update lib_nddreqitem set rdcurrentprocess = :rdcurrentprocess, rdstatus=:rdstatus where rditemid = :rditemid "

                DbConn.TransExecute(strSQL, New SQLParams(":rdcurrentprocess", "3", OracleDbType.Varchar2, 100),
                                             New SQLParams(":rdstatus", "0", OracleDbType.Varchar2, 100),
                                   New SQLParams(":rditemid", drre("rditemid").ToString, OracleDbType.Varchar2, 100))
                If DbConn.getError <> "" Then
                    Errmsg_ = DbConn.getError
                    If Errmsg_ <> "" Then

                        GoTo L1
                    End If
                End If
                ' -- 2.2.12	Insert lib_ndditemhistory

                strSQL = "insert into lib_ndditemhistory (userflag, actid, rditemid, actpersonid)"
                strSQL &= " values(2, 2, :rditemid, :userid)"

                DbConn.TransExecute(strSQL, New SQLParams(":rditemid", drre("rditemid").ToString, OracleDbType.Varchar2, 100),
                                                 New SQLParams(":userid", userid, OracleDbType.Varchar2, 100))
                If DbConn.getError <> "" Then
                    Errmsg_ = DbConn.getError
                    If Errmsg_ <> "" Then
                        GoTo L1
                    End If
                End If
                ' Items with no itemid skip the catalogue update; the itemstatusid = 27 guard
                ' leaves items in any other state unchanged.
                If drre("itemid").ToString <> "" Then
                    strSQL = "update lib_item set itemstatusid = 1"
                    strSQL &= " where itemid = :itemid and itemstatusid = 27"
                    DbConn.TransExecute(strSQL,
                   New SQLParams("itemid", drre("itemid").ToString, OracleDbType.Varchar2, 100))
                    If DbConn.getError <> "" Then
                        Errmsg_ = DbConn.getError
                        If Errmsg_ <> "" Then
                            GoTo L1
                        End If
                    End If

                End If

            Next



            strSQL = " insert into lib_nddreqhistory (userflag, requestid, actpersonid, condid)"
            strSQL &= " values(2, :requestid, :userid, :condid)"

            DbConn.TransExecute(strSQL, New SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100),
                                             New SQLParams(":userid", userid, OracleDbType.Varchar2, 100),
                                            New SQLParams(":condid", "4", OracleDbType.Varchar2, 100))

            If DbConn.getError <> "" Then
                Errmsg_ = DbConn.getError
                If Errmsg_ <> "" Then
                    GoTo L1
                End If
            End If

            ' -- 2.1.4	update lib_nddrequest rqcurrentprocess=  :rqcurrentprocess where requestid = :requestid 
            strSQL = " update lib_nddrequest set rqcurrentprocess = :rqcurrentprocess ,requeststatus=:requeststatus where requestid = :requestid "

            DbConn.TransExecute(strSQL, New SQLParams(":rqcurrentprocess", "2", OracleDbType.Varchar2, 100),
                                          New SQLParams(":requeststatus", "1", OracleDbType.Varchar2, 100),
                                          New SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100))
            If DbConn.getError <> "" Then
                Errmsg_ = DbConn.getError
                If Errmsg_ <> "" Then
                    GoTo L1
                End If
            End If
' Both the commit-or-rollback choice and the returned flag follow Errmsg_ alone.
L1:
            If Errmsg_ = "" Then
                DbConn.TransactionCommit()
                RejectRequeste = True
            Else
                DbConn.TransactionRollback()
                RejectRequeste = False
            End If
        Catch ex As Exception
            ' An exception skips L1 and returns False with the exception message.
            Errmsg_ = ex.Message
            Return False
        End Try

        Return RejectRequeste
    End Function

    ''' <summary>
    ''' Lists points with pointtype 1 and status 1 as text ids and names, sorted by name, in a table
    ''' named Results. On an exception the empty table is returned, with Errmsg_ set.
    ''' </summary>
    Friend Function GetDeliveryPoint() As DataTable
        Dim dt As New DataTable

        Try
            Dim db As New db

            strSQL = "SELECT
                            TO_CHAR(pointid) as pointid,
                            pointname
                        FROM
                            lib_nddpoint
                        WHERE
                            pointtype = 1
                            AND status = 1
                        ORDER BY
                            pointname ASC"

            dt = db.GetDatatable(strSQL)
            dt.TableName = "Results"


        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try

        Return dt
    End Function


End Class
