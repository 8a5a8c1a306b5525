' Reads library document-delivery data from an Oracle database: a user's delivery records, one
' record's details and its action history, address lookups, delivery and request types, and
' per-user quota, priority and fee figures. Each method builds its SQL into the shared strSQL
' field, binds parameters, runs the SQL through a fresh db instance, and returns a DataTable,
' string or number. Most methods catch and discard exceptions, so callers receive an empty table,
' empty string, zero or Nothing instead of an error. Two methods derive values: getServiceDateTime
' expands a pickup point's weekly schedule into future time slots, and CalProcessFee turns a
' per-copy rate and a cap into a fee.
Imports Oracle.ManagedDataAccess.Client

Partial Public Class NDocumentDelivery

    ''' <summary>
    ''' Every query method overwrites this one field before running, so a single instance must not
    ''' run two calls at the same time.
    ''' </summary>
    Private strSQL As String
    Dim Errmsg_ As String

    Public ReadOnly Property ErrorMsg() As String
        Get
            Return Errmsg_
        End Get
    End Property

    ''' <summary>
    ''' Returns all delivery records for the user, with item, title, pickup point, process, address
    ''' and logistics names joined in. editflag and deleteflag are fixed to '1' here, whereas
    ''' GetDDRequestInfo reads them from the current process row. On any error the empty DataTable
    ''' created above is returned.
    ''' </summary>
    Public Function GetDDRequestList(userid As String) As DataTable
        Dim DT As New DataTable
        Try
            strSQL = "select n.ddrecid, i.barcode,i.bibid, f.title, ddrecstatus, requestdate,requesttime,"
            strSQL &= " deliverdate,delivertime, n.requestcode,n.ddtypeid,n.ddcost, n.paymentstatus,n.downloadlink,"
            strSQL &= " pt.ddpointname, n.ddaddress, t.districtname dddistrictname,"
            strSQL &= " v.provincename ddprovincename, ddpostcode,"
            strSQL &= " ddgeneralnote, ddofficernote,ddreqtypeid, logisticcompname,ddtrackingcode,"
            strSQL &= " p.ddactdetail ddcurrentprocess,"
            strSQL &= " '1' editflag, '1' deleteflag, "
            ' Builds the cover image URL from the 'bookcoverurl' parameter and the numeric part of
            ' bibid. For example, bibid 'b00123' becomes 123 through to_number, giving
            ' base/123/123-fc-t.gif. A bibid holding other non-digits makes to_number fail, so the
            ' whole query fails and an empty table is returned.
            strSQL &= "(select value from lib_parameter where lower(key) = 'bookcoverurl' ) || '/'  || "
            strSQL &= " to_number(REPLACE(i.bibid,'b','')) || '/' || to_number(REPLACE(i.bibid,'b','')) || '-fc-t.gif'  url "
            strSQL &= " from lib_nddrecord n "
            ' Left joins keep a record even when its item, point, process or address row is
            ' missing; those columns come back null.
            strSQL &= " left join lib_item i on n.itemid = i.itemid"
            strSQL &= " left join lib_bibinfo f on i.bibid = f.bibid"
            strSQL &= " left join lib_nddpoint pt on n.ddpointid =pt.ddpointid"
            strSQL &= " left join lib_nddprocess p on n.ddcurrentprocess = p.ddprocessid"
            strSQL &= " left join lib_addprovince v on n.ddprovince = v.provinceid"
            strSQL &= " left join lib_adddistrict t on n.dddistrict = t.districtid"
            strSQL &= " left join lib_nddlogisticcomp l on n.logisticcompid =l.logisticcompid"
            strSQL &= " where n.userid = :userid "

            Dim db As New db
            DT = db.GetDatatable(strSQL, New SQLParam() {New SQLParam(":userid", userid, OracleDbType.Varchar2, 100)})

        Catch ex As Exception

        End Try
        Return DT
    End Function


    ''' <summary>
    ''' Loads one record with its payment, copy count, download and email fields. Unlike
    ''' GetDDRequestList, editflag and deleteflag come from the record's current process row. If the
    ''' query throws, the exception is swallowed and the function ends without a Return, so the
    ''' caller gets Nothing.
    ''' </summary>
    Public Function GetDDRequestInfo(ddrecid As String) As DataTable
        Dim DT As DataTable
        Try


            strSQL = " select i.barcode,i.bibid, f.title, ddrecstatus, requestdate,requesttime,"
            strSQL &= " deliverdate,delivertime,n.ddpointid, pt.ddpointname, ddreceiveflag,"
            strSQL &= " ddgeneralnote, ddofficernote, ddreqtypeid, n.requestcode,n.ddtypeid,nt.ddtypenamethai,n.ddcost, n.paymentstatus,n.paymentevidentpath,"
            strSQL &= " n.copynumber,"
            strSQL &= " n.downloadlink, n.sendfileemail,"
            strSQL &= " n.ddaddress, t.districtname dddistrictname, v.provincename ddprovincename, ddpostcode, "
            strSQL &= " n.logisticcompid, l.logisticcompname,ddtrackingcode,"
            strSQL &= " p.ddactdetail ddcurrentprocess,"
            strSQL &= " p.editflag, p.deleteflag, "
            strSQL &= " (select value from lib_parameter where lower(key) = 'bookcoverurl' ) || '/'  || "
            strSQL &= " to_number(REPLACE(i.bibid,'b','')) || '/' || to_number(REPLACE(i.bibid,'b','')) || '-fc-t.gif'  url "
            strSQL &= " from lib_nddrecord n "
            strSQL &= " left join lib_item i on n.itemid = i.itemid"
            strSQL &= " left join lib_bibinfo f on i.bibid = f.bibid"
            strSQL &= " left join lib_nddtype nt on n.ddtypeid = nt.ddtypeid"
            strSQL &= " left join lib_nddpoint pt on n.ddpointid =pt.ddpointid"
            strSQL &= " left join lib_nddprocess p on n.ddcurrentprocess = p.ddprocessid"
            strSQL &= " left join lib_addprovince v on n.ddprovince = v.provinceid"
            strSQL &= " left join lib_adddistrict t on n.dddistrict = t.districtid"
            strSQL &= " left join lib_nddlogisticcomp l on n.logisticcompid =l.logisticcompid"
            strSQL &= " where n.ddrecid = :ddrecid"

            Dim db As New db
            DT = db.GetDatatable(strSQL, New SQLParam() {New SQLParam(":ddrecid", ddrecid, OracleDbType.Varchar2, 100)})
            Return DT

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Looks up a record id by its request code. It returns "" if the lookup throws.
    ''' </summary>
    Public Function GetDDrecid(requestcode As String) As String
        Dim ddrecid As String = ""
        Try
            strSQL = "select ddrecid from lib_nddrecord"
            strSQL &= " where requestcode=:requestcode"

            Dim db As New db
            ddrecid = db.GetString(strSQL, New SQLParam() {New SQLParam(":requestcode", requestcode, OracleDbType.Varchar2, 100)})
        Catch ex As Exception

        End Try
        Return ddrecid
    End Function

    ''' <summary>
    ''' Returns the record's history, newest first, with an icon group number and a display string
    ''' naming the person who acted. On error it returns Nothing, because control falls off the end
    ''' of the function.
    ''' </summary>
    Public Function GetDDTracking(ddrecid As String) As DataTable
        Dim DT As DataTable
        Try

            strSQL = " select h.ddhisdate, h.userflag, h.ddhistime, h.actpersonid, p.ddactdetail, "
            ' Groups action ids into icon numbers: 2→1, 3→2, 5→3, 7 or 10→4, 8, 9 or 11→5, and any
            ' other id→0.
            strSQL &= " case when h.ddactid = 2 Then 1"
            strSQL &= " when h.ddactid=3 then 2"
            strSQL &= " when h.ddactid=5 then 3"
            strSQL &= " when h.ddactid in (7,10) then 4"
            strSQL &= " when h.ddactid in (8,9,11) then 5"
            strSQL &= " else 0 end as iconflag,"

            ' userflag decides how actpersonid is read: 1 resolves it as an officer id through
            ' lib_ptofficer, and 2 as a user id through lib_ptuser. Both joins run for every row
            ' and the CASE picks one name. Any other userflag gives a null actperson.
            strSQL &= " case h.userflag when 1 then p.displaytext || ' ' ||  mf.fnamethai || ' ' || mf.lnamethai "
            strSQL &= " when 2 then p.displaytext || ' ' || mu.fnamethai || ' ' || mu.lnamethai "
            strSQL &= " end as actperson"

            strSQL &= " from lib_nddhistory h"
            strSQL &= " left join lib_nddprocess p on h.ddprocessid = p.ddprocessid"
            strSQL &= " left join lib_ptofficer f on f.officerid = h.actpersonid"
            strSQL &= " left join lib_ptmember mf on f.memberid = mf.memberid "
            strSQL &= " left join lib_ptuser u on u.userid = h.actpersonid "
            strSQL &= " left join lib_ptmember mu on u.memberid = mu.memberid"

            strSQL &= " where h.ddrecid = :ddrecid"
            strSQL &= " order by ddhisdate desc, ddhistime desc"

            Dim db As New db
            DT = db.GetDatatable(strSQL, New SQLParam() {New SQLParam(":ddrecid", ddrecid, OracleDbType.Varchar2, 100)})
            Return DT

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' With an id it returns that province unordered; with no id it returns all provinces sorted by
    ''' name.
    ''' </summary>
    Public Function GetProvince(Optional id As String = "") As DataTable
        Dim DT As New DataTable
        Dim params As New List(Of SQLParam)
        Try
            strSQL = "select * from lib_addprovince "
            If id <> "" Then
                strSQL &= " where provinceid = :provinceid"
                params.Add(New SQLParam(":provinceid", id, OracleDbType.Varchar2, 100))
            Else
                strSQL &= " order by provincename"
            End If
            Dim db As New db
            DT = db.GetDatatable(strSQL, params.ToArray)

        Catch ex As Exception

        End Try
        Return DT
    End Function
    ''' <summary>
    ''' With a districtid it returns that district's postcodes; otherwise it returns every postcode
    ''' sorted by code.
    ''' </summary>
    Public Function GetPostcode(Optional districtid As String = "") As DataTable
        Dim DT As New DataTable
        Dim params As New List(Of SQLParam)
        Try
            strSQL = "select postcode, districtid from lib_addpostcode"
            If districtid <> "" Then
                strSQL &= " where districtid = :districtid"
                params.Add(New SQLParam(":districtid", districtid, OracleDbType.Varchar2, 100))
            Else
                strSQL &= " order by postcode"
            End If
            Dim db As New db
            DT = db.GetDatatable(strSQL, params.ToArray)

        Catch ex As Exception

        End Try
        Return DT
    End Function

    ''' <summary>
    ''' districtid takes precedence over provinceid when both are given. If both are empty, all
    ''' districts are returned. Results are sorted by name in every case.
    ''' </summary>
    Public Function GetDistrict(Optional districtid As String = "", Optional provinceid As String = "") As DataTable
        Dim DT As New DataTable
        Dim params As New List(Of SQLParam)
        Try
            strSQL = "select districtid, districtname, provinceid from lib_adddistrict"
            If districtid <> "" Then
                strSQL &= " where districtid = :districtid"
                params.Add(New SQLParam(":districtid", districtid, OracleDbType.Varchar2, 100))
            ElseIf provinceid <> "" Then
                strSQL &= " where provinceid = :provinceid"
                params.Add(New SQLParam(":provinceid", provinceid, OracleDbType.Varchar2, 100))
            End If
            strSQL &= " order by districtname"
            Dim db As New db
            DT = db.GetDatatable(strSQL, params.ToArray)

        Catch ex As Exception

        End Try
        Return DT
    End Function


    ''' <summary>
    ''' Returns only active delivery types (statusid = 1), optionally narrowed to one id, ordered by
    ''' id.
    ''' </summary>
    Public Function GetNDDType(Optional id As String = "") As DataTable
        Dim DT As New DataTable
        Dim params As New List(Of SQLParam)
        Try
            strSQL = "select ddtypeid, ddtypenamethai, ddtypenameeng from lib_nddtype "
            strSQL &= " where statusid = 1"
            If id <> "" Then
                strSQL &= " and ddtypeid = :ddtypeid"
                params.Add(New SQLParam(":ddtypeid", id, OracleDbType.Varchar2, 100))
            End If
            strSQL &= " order by ddtypeid"
            Dim db As New db
            DT = db.GetDatatable(strSQL, params.ToArray)

        Catch ex As Exception

        End Try
        Return DT
    End Function
    ''' <summary>
    ''' Returns only active request types (statusid = 1), optionally narrowed to one id, ordered by
    ''' id.
    ''' </summary>
    Public Function GetNDDRequestType(Optional id As String = "") As DataTable
        Dim DT As New DataTable
        Dim params As New List(Of SQLParam)
        Try
            strSQL = "select ddreqtypeid, ddreqtype, ddreqtypedesc from lib_nddrequesttype "
            strSQL &= " where statusid = 1"
            If id <> "" Then
                strSQL &= " and ddreqtypeid = :ddreqtypeid"
                params.Add(New SQLParam(":ddreqtypeid", id, OracleDbType.Varchar2, 100))
            End If
            strSQL &= " order by ddreqtypeid"
            Dim db As New db
            DT = db.GetDatatable(strSQL, params.ToArray)

        Catch ex As Exception

        End Try
        Return DT
    End Function

    ''' <summary>
    ''' Returns the agreement text for a request type, or "" if the lookup throws.
    ''' </summary>
    Public Function GetAgreement(ddreqtypeid As String) As String
        Dim ddagreement As String = ""
        Try
            strSQL = "select ddagreement from lib_nddrequesttype "
            strSQL &= " where ddreqtypeid = :ddreqtypeid"
            Dim db As New db
            ddagreement = db.GetString(strSQL, New SQLParam() {New SQLParam("ddreqtypeid", ddreqtypeid, OracleDbType.Varchar2, 100)})
        Catch ex As Exception

        End Try
        Return ddagreement
    End Function

    ''' <summary>
    ''' Turns a pickup point's weekly schedule into concrete future slots formatted "yyyyMMdd
    ''' HHmmss". The scan starts at server time plus the 'ddtimeelapsed' parameter in hours (a blank
    ''' parameter counts as 0) and walks forward one day at a time. The query here sits outside any
    ''' Try, so its exceptions reach the caller.
    ''' </summary>
    Friend Function getServiceDateTime(ddpointid As Integer, rowcount As Integer) As DataTable
        Dim DT As New DataTable
        ' Runs before GlobalVar.dateserver is read below, because both the start date and the
        ' future-slot check use it.
        GlobalVar.TimeServer()
        strSQL = " select p.ddpointid, p.ddpointname,s.*  from lib_nddpoint p "
        strSQL &= " left join lib_nddpointschedule s on (p.ddpointid = s.ddpointid)"
        strSQL &= " where p.ddpointid =:ddpointid"

        Dim db As New db
        DT = db.GetDatatable(strSQL, New SQLParam() {New SQLParam(":ddpointid", ddpointid.ToString, OracleDbType.Varchar2, 100)})
        ' If the query returns Nothing, the caller gets Nothing rather than an empty slot table.
        If IsNothing(DT) Then
            Return Nothing
        Else
            Dim dvtime As DateTime
            Dim d As DataTable = New DataTable()
            Dim rw As DataRow

            d.Columns.Add("valuesdate")

            Dim ddtimeelapsed = GlobalVar.getParameter("ddtimeelapsed")
            Dim tempdate = GlobalVar.dateserver.AddHours(CInt(If(ddtimeelapsed.Trim = "", 0, ddtimeelapsed)))
            Try
                ' Without any schedule row that has a dayofweek, no date could ever match, so a
                ' single empty row is returned instead of looping. When at least one weekday
                ' exists, each week adds slots, so the loop ends.
                If DT.Select("dayofweek is not null").Length > 0 Then
                    ' Loops while the count is <= rowcount, so at least rowcount + 1 slots are
                    ' collected. Because a whole day's slots are added before the check, the
                    ' result can hold more than that.
                    Do While (d.Rows.Count <= rowcount)
                        ' Uses .NET DayOfWeek numbering (Sunday = 0), so schedule dayofweek values
                        ' must follow the same numbering to match.
                        Dim dayval As Integer = tempdate.DayOfWeek

                        Dim rws = DT.Select("dayofweek = " & dayval, "deliverytime ASC")
                        For Each rw In rws
                            ' Joins the scanned day with deliverytime read as HHmmss; for example,
                            ' '143000' gives 14:30:00 on that day. A deliverytime that is not six
                            ' digits makes ParseExact throw, and the Catch then returns only the
                            ' slots gathered so far.
                            dvtime = DateTime.ParseExact(tempdate.ToString("yyyyMMdd", System.Globalization.CultureInfo.CurrentCulture) & " " & rw.Item("deliverytime").ToString(), "yyyyMMdd HHmmss", Globalization.CultureInfo.CurrentCulture)
                            ' Keeps a slot only if it lies after the current server time, by whole
                            ' days, hours or minutes. The check compares against dateserver, not
                            ' tempdate. For example, with now at 09:30 and a 2-hour offset,
                            ' scanning starts at 11:30, yet a 10:00 slot that same day is still
                            ' kept.
                            If DateDiff(DateInterval.Day, GlobalVar.dateserver, dvtime) > 0 _
                                OrElse DateDiff(DateInterval.Hour, GlobalVar.dateserver, dvtime) > 0 _
                                OrElse DateDiff(DateInterval.Minute, GlobalVar.dateserver, dvtime) > 0 Then
                                d.Rows.Add(dvtime.ToString("yyyyMMdd HHmmss", System.Threading.Thread.CurrentThread.CurrentCulture))
                            End If
                        Next
                        tempdate = tempdate.AddDays(1)
                    Loop
                Else
                    d.Rows.Add("")
                End If
            Catch ex As Exception

            End Try
            Return d
        End If
    End Function

    ''' <summary>
    ''' Returns MAXDELIVERY for the user's patron type. The WHERE on u.userid drops rows with no
    ''' matching user, so the left join acts as an inner join. No row or any error gives 0.
    ''' </summary>
    Friend Function getUserQuota(userid As String) As Integer
        Dim quota As String = ""
        Try
            strSQL = " select MAXDELIVERY from lib_ddprivilege p "
            strSQL &= " left join lib_ptuser u on u.pttypeid = p.pttypeid "
            strSQL &= " where u.userid = :userid"

            Dim db As New db
            quota = db.GetString(strSQL, New SQLParam() {New SQLParam(":userid", userid, OracleDbType.Varchar2, 100)})

        Catch ex As Exception

        End Try
        If quota <> "" Then
            Return CInt(quota)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Counts the user's basket rows with inbasketst = 1. It returns 0 when the result is empty or
    ''' the query throws.
    ''' </summary>
    Friend Function getUserbasketCount(userid As String) As Integer
        Dim basketcount As String = ""
        Try
            strSQL = "SELECT
                        count(*) count
                    FROM
                        lib_nddbasket   b
                    WHERE
                            b.inbasketst = 1
                        AND b.userid = :userid"

            Dim db As New db
            basketcount = db.GetString(strSQL, New SQLParam() {New SQLParam(":userid", userid, OracleDbType.Varchar2, 100)})
        Catch ex As Exception

        End Try
        If basketcount <> "" Then
            Return CInt(basketcount)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Counts the user's lib_nddrequest rows with requeststatus = 1. It returns 0 when the result
    ''' is empty or the query throws.
    ''' </summary>
    Friend Function getUserrequestCount(userid As String) As Integer
        Dim requestcount As String = ""
        Try
            strSQL = "SELECT
                            count(n.requestid) count
                        FROM
                            lib_nddrequest    n
                        WHERE
                                requeststatus = 1
                            AND userid = :userid"

            Dim db As New db
            requestcount = db.GetString(strSQL, New SQLParam() {New SQLParam(":userid", userid, OracleDbType.Varchar2, 100)})

        Catch ex As Exception

        End Try
        If requestcount <> "" Then
            Return CInt(requestcount)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Shared, so callers need no instance; it uses a local SQL string instead of the strSQL field.
    ''' It returns True when the user's patron type has at least one lib_nddpatrontype row.
    ''' privilege starts at 0, so an error yields False.
    ''' </summary>
    Friend Shared Function getUserPrivilege(userid As String) As Boolean
        Dim privilege As Integer
        Try

            Dim strQuerySQL As String = " select count(np.patrontypeid) from lib_nddpatrontype np "
            strQuerySQL &= " left join lib_pttype t on np.patrontypeid = t.pttypeid"
            strQuerySQL &= " left join lib_ptuser u on np.patrontypeid  = u.pttypeid"
            strQuerySQL &= " where u.userid = :userid"

            Dim db As New db
            privilege = db.ExecuteScalar(strQuerySQL, New SQLParam() {New SQLParam(":userid", userid, OracleDbType.Varchar2, 100)})

        Catch ex As Exception

        End Try
        If privilege <> 0 Then
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' Remaining quota is the quota minus the user's records with ddrecstatus = 1. For example, a
    ''' quota of 5 with 2 such records gives 3. A quota of 0 returns at once without counting. A
    ''' count above the quota gives a negative result, such as 5 − 7 = −2.
    ''' </summary>
    Friend Function getUserRemainingQuota(userid As String) As Integer
        Dim requestcount = ""
        Dim userQuota = getUserQuota(userid)
        If userQuota = 0 Then
            Return 0
        End If

        Try
            strSQL = "select count(*) from lib_nddrecord where ddrecstatus = 1 and userid = :userid"
            Dim db As New db
            requestcount = CStr(db.ExecuteScalar(strSQL, New SQLParam() {New SQLParam(":userid", userid, OracleDbType.Varchar2, 100)}))

        Catch ex As Exception

        End Try
        Return userQuota - If(requestcount <> "", CInt(requestcount), 0)
    End Function


    ''' <summary>
    ''' Returns ddlevelid for the user's patron type. An empty result makes CInt throw, and that
    ''' exception is swallowed, so the method returns 0.
    ''' </summary>
    Friend Function getUserPriority(userid As String) As Integer
        Dim priority As Integer
        Try
            strSQL = " select ddlevelid from lib_ddprivilege p "
            strSQL &= " left join lib_ptuser u on u.pttypeid = p.pttypeid "
            strSQL &= " where u.userid = :userid"

            Dim db As New db
            priority = CInt(db.GetString(strSQL, New SQLParam() {New SQLParam(":userid", userid, OracleDbType.Varchar2, 100)}))

        Catch ex As Exception

        End Try
        Return priority

    End Function

    ''' <summary>
    ''' Returns active delivery types with their defaultcost. The :ddtypeid parameter is bound even
    ''' when the filter clause is not appended.
    ''' </summary>
    Friend Function getDefaultPayment(Optional ddtypeid As String = "") As DataTable
        Dim DT As New DataTable
        Try
            strSQL = " select ddtypeid, ddtypenamethai, defaultcost "
            strSQL &= " from lib_nddtype where statusid = 1 "
            If ddtypeid <> "" Then
                strSQL &= " and ddtypeid = :ddtypeid"
            End If
            Dim db As New db
            DT = db.GetDatatable(strSQL, New SQLParam() {New SQLParam(":ddtypeid", ddtypeid, OracleDbType.Varchar2, 100)})

        Catch ex As Exception

        End Try
        Return DT
    End Function

    ''' <summary>
    ''' nvl turns a missing rate or cap into 0. This is the only method here that logs, recording
    ''' both db.ErrorMsg and any exception message.
    ''' </summary>
    Friend Function getReqtypeFeePolicy(Optional ddreqtypeid As String = "") As DataTable
        Dim db As db
        Dim DT As New DataTable
        Try
            strSQL = " select ddreqtypeid, nvl(costrate,0) costrate, nvl(maxtotalcost,0) maxtotalcost "
            strSQL &= " from lib_nddrequesttype"
            strSQL &= " where statusid = 1"
            If ddreqtypeid <> "" Then
                strSQL &= " and ddreqtypeid = :ddreqtypeid"
            End If

            db = New db
            DT = db.GetDatatable(strSQL, New SQLParam() {New SQLParam(":ddreqtypeid", ddreqtypeid, OracleDbType.Varchar2, 100)})

            If db.ErrorMsg <> "" Then
                GlobalVar._log.Log(db.ErrorMsg)
            End If

        Catch ex As Exception
            GlobalVar._log.Log(ex.Message)
        End Try
        Return DT
    End Function

    ''' <summary>
    ''' Fee is the copy count times costrate, capped at maxtotalcost. For example, 4 copies at rate
    ''' 20 with cap 50 gives 80, which is capped to 50. The result table has one row of strings:
    ''' "True" plus the fee, or "False" plus "" when no active policy exists. An exception leaves
    ''' the table with its columns but no rows.
    ''' </summary>
    Friend Function CalProcessFee(reqtype As Double, cn As Integer) As DataTable
        Dim DT As New DataTable
        Dim fee As Double
        DT.Columns.Add("result")
        DT.Columns.Add("Fee")
        Try
            ' CStr of a whole-number Double gives the plain integer text, so 3.0 is passed as "3"
            ' to match ddreqtypeid.
            Dim reqtypepolicy As DataTable = getReqtypeFeePolicy(CStr(reqtype))
            If IsNothing(reqtypepolicy) OrElse reqtypepolicy.Rows.Count = 0 Then
                DT.Rows.Add("False", "")
            Else
                fee = cn * CDbl(reqtypepolicy.Rows(0).Item("costrate"))
                ' A cap of 0, which includes a null cap turned into 0 by nvl, reduces any positive
                ' fee to 0.
                If fee > CDbl(reqtypepolicy.Rows(0).Item("maxtotalcost")) Then
                    fee = CDbl(reqtypepolicy.Rows(0).Item("maxtotalcost"))
                End If
                DT.Rows.Add("True", fee.ToString())
            End If
        Catch ex As Exception
        End Try
        Return DT
    End Function

End Class
