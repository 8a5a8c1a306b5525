Public Class Circulation

    Public throwMessage As String = ""

    Private patron_ As CirPatron
    Private item_ As CirItem
    ' Set by the checkout calls before setproperty; left "" by a renewal, which takes the
    ' borrower from the open loan.
    Private userid_ As String = ""
    Private cirid_ As String = ""
    Private cirday_ As Integer = 0
    Private duedate_ As String = ""

    Public Enum Ciraction
        Hold
        CheckOut
    End Enum

    ''' <summary>
    ''' Records the patron's last circulation action and its time in lib_ptuser.
    ''' </summary>
    Public Shared Sub Lastaction(ByVal userid As String, ByVal action As Ciraction)
        Dim strSQL As String = "update lib_ptuser set lastaction = :lastaction, lastactiondate = to_char(sysdate, 'yyyymmdd hh24:mi:ss', 'NLS_CALENDAR=''THAI BUDDHA''') where userid = :userid"
        Dim db As New db
        If Not db.Execute(strSQL, New SQLParam(":lastaction", action.ToString, OracleDbType.Varchar2, 100),
                          New SQLParam(":userid", userid, OracleDbType.Varchar2, 100)) Then
            _log.Log("Lastaction: " & db.ErrorMsg)
        End If
    End Sub

    ''' <summary>
    ''' The patron's own profile, in the fields that UpdatePatronData changes.
    ''' </summary>
    Public Function PatronDetail(ByVal userid As String) As DataTable
        Dim imageserver As String = FindImageServer(7)
        Dim strSQL As String = ""
        strSQL = "select u.userid, u.username, m.fnamethai as fname, m.lnamethai as lname, m.mobile, m.email, u.privacyflag, "
        strSQL &= " case when m.picpath is null then '" & imageserver & "' || 'default.jpg' else '" & imageserver & "' || m.picpath end as picpath"
        strSQL &= " from lib_ptuser u left join lib_ptmember m on u.memberid = m.memberid"
        strSQL &= " where u.userid = :userid"
        Dim dt As DataTable = GetUserTable(strSQL, userid)
        dt.TableName = "patron"
        Return dt
    End Function

    ''' <summary>
    ''' The patron's membership: names, patron type, home location, status and expiry date.
    ''' </summary>
    Public Function GetMemberData(ByVal userid As String) As DataTable
        Dim imageserver As String = FindImageServer(7)
        Dim strSQL As String = ""
        strSQL = "select u.userid, m.fnamethai, m.lnamethai, m.fnameeng, m.lnameeng, u.pttypeid, t.pttypename, u.locationid, l.locationnamethai, "
        strSQL &= " u.userstatus, u.expiredate, case when m.picpath is null then '" & imageserver & "' || 'default.jpg' else '" & imageserver & "' || m.picpath end as picpath"
        strSQL &= " from lib_ptuser u left join lib_ptmember m on u.memberid = m.memberid"
        strSQL &= " left join lib_pttype t on u.pttypeid = t.pttypeid"
        strSQL &= " left join lib_location l on u.locationid = l.locationid"
        strSQL &= " where u.userid = :userid"
        Dim dt As DataTable = GetUserTable(strSQL, userid)
        dt.TableName = "member"
        Return dt
    End Function

    ''' <summary>
    ''' What others may see of a patron: name, patron type and picture.
    ''' </summary>
    Public Function getPublicPatronData(ByVal userid As String) As DataTable
        Dim imageserver As String = FindImageServer(7)
        Dim strSQL As String = ""
        strSQL = "select u.userid, m.fnamethai, m.lnamethai, m.fnameeng, m.lnameeng, t.pttypename, "
        strSQL &= " case when m.picpath is null then '" & imageserver & "' || 'default.jpg' else '" & imageserver & "' || m.picpath end as picpath"
        strSQL &= " from lib_ptuser u left join lib_ptmember m on u.memberid = m.memberid"
        strSQL &= " left join lib_pttype t on u.pttypeid = t.pttypeid"
        strSQL &= " where u.userid = :userid"
        Dim dt As DataTable = GetUserTable(strSQL, userid)
        dt.TableName = "patron"
        Return dt
    End Function

    Public Function GetPatronType() As DataTable
        Dim dt As DataTable = GetRowsOrEmpty("GetPatronType", "select pttypeid, pttypename from lib_pttype order by pttypeid")
        dt.TableName = "pttype"
        Return dt
    End Function

    ''' <summary>
    ''' Saves the patron's name, mobile, e-mail and privacy flag; "true", or the reason it was refused.
    ''' </summary>
    Public Function UpdatePatronData(ByVal userid As Integer, ByVal fname As String, ByVal lname As String, ByVal mobile As String, ByVal email As String, ByVal privacy As String) As String
        If Trim(fname) = "" Or Trim(lname) = "" Then Return "กรุณากรอกชื่อและนามสกุล"

        Dim _conn As New Database.DbConnection()
        Dim strSQL As String = ""
        Dim result As String = "true"
        _conn.TransactionStart()
        strSQL = "update lib_ptmember set fnamethai = :fname, lnamethai = :lname, mobile = :mobile, email = :email"
        strSQL &= " where memberid = (select memberid from lib_ptuser where userid = :userid)"
        _conn.TransExecute(strSQL,
            New Database.SQLParams(":fname", fname.Trim, OracleDbType.Varchar2, 100),
            New Database.SQLParams(":lname", lname.Trim, OracleDbType.Varchar2, 100),
            New Database.SQLParams(":mobile", mobile, OracleDbType.Varchar2, 100),
            New Database.SQLParams(":email", email, OracleDbType.Varchar2, 100),
            New Database.SQLParams(":userid", userid.ToString, OracleDbType.Varchar2, 100))
        If _conn.getError = "" Then
            _conn.TransExecute("update lib_ptuser set privacyflag = :privacy where userid = :userid",
                New Database.SQLParams(":privacy", privacy, OracleDbType.Varchar2, 100),
                New Database.SQLParams(":userid", userid.ToString, OracleDbType.Varchar2, 100))
        End If
        If _conn.getError = "" Then
            _conn.TransactionCommit()
        Else
            _log.Log("UpdatePatronData: " & _conn.getError)
            _conn.TransactionRollback()
            result = "ไม่สามารถบันทึกข้อมูลได้"
        End If
        _conn.CloseConn(Nothing)
        Return result
    End Function

    ''' <summary>
    ''' Sets the patron's user name and password (stored as MD5.GetHast); "true", or the reason it was refused.
    ''' </summary>
    Public Function UpdateUsernameAndPass(ByVal userid As Integer, ByVal username As String, ByVal password As String) As String
        If Trim(username) = "" Or password = "" Then Return "กรุณากรอกชื่อผู้ใช้และรหัสผ่าน"
        Dim _db As New db
        If Not _db.Execute("update lib_ptuser set username = :username, password = :password where userid = :userid", New SQLParam() {
            New SQLParam(":username", username.Trim, OracleDbType.Varchar2, 100),
            New SQLParam(":password", MD5.GetHast(password), OracleDbType.Varchar2, 100),
            New SQLParam(":userid", userid.ToString, OracleDbType.Varchar2, 100)
        }) Then
            _log.Log("UpdateUsernameAndPass: " & _db.ErrorMsg)
            Return "ไม่สามารถบันทึกข้อมูลได้"
        End If
        Return "true"
    End Function

    ''' <summary>
    ''' The patron's privacy flag ("0" or "1"); "" for an unknown patron.
    ''' </summary>
    Public Function checkPrivacy(ByVal userid As String) As Object
        Dim _db As New db
        Dim result As String = _db.GetString("select privacyflag from lib_ptuser where userid = :userid", New SQLParam(":userid", userid, OracleDbType.Varchar2, 100))
        If _db.ErrorMsg <> "" Then _log.Log("checkPrivacy: " & _db.ErrorMsg)
        Return result
    End Function

    Public Function ConfigPrivacy(ByVal userid As Integer, ByVal flag As Integer) As Boolean
        Dim _db As New db
        Dim result As Boolean = _db.Execute("update lib_ptuser set privacyflag = :flag where userid = :userid", New SQLParam() {
            New SQLParam(":flag", flag.ToString, OracleDbType.Varchar2, 100),
            New SQLParam(":userid", userid.ToString, OracleDbType.Varchar2, 100)
        })
        If Not result Then _log.Log("ConfigPrivacy: " & _db.ErrorMsg)
        Return result
    End Function

    ' Today in the Thai calendar of the due dates, and the days the before-due notice looks ahead.
    Private Const strToday As String = "to_char(sysdate,'yyyymmdd','NLS_CALENDAR=''THAI BUDDHA''')"
    Private Const BeforeDueDays As Integer = 3

    ' Loans of one patron with the item, its title and the item's location.
    Private Const strLoanSQL As String = "select to_char(c.cirid) as cirid, to_char(c.itemid) as itemid, i.barcode, b.title, b.author, i.callno, " &
        " c.checkoutdate, c.duedate, c.returndate, to_char(i.locationid) as locationid, l.locationnamethai " &
        " from lib_circulation c left join lib_item i on c.itemid = i.itemid " &
        " left join lib_bibinfo b on i.bibid = b.bibid " &
        " left join lib_location l on i.locationid = l.locationid " &
        " where c.userid = :userid "

    ' Old document delivery requests of one patron.
    Private Const strDDRequestSQL As String = "select to_char(r.itemid) as itemid, i.barcode, b.title, i.callno, r.ddreqdate, r.ddreqtime, " &
        " to_char(r.ddlocationid) as ddlocationid, l.locationnamethai, to_char(r.ddreqstatus) as ddreqstatus " &
        " from lib_ddrequest r left join lib_item i on r.itemid = i.itemid " &
        " left join lib_bibinfo b on i.bibid = b.bibid " &
        " left join lib_location l on r.ddlocationid = l.locationid " &
        " where r.userid = :userid "

    ''' <summary>
    ''' Loans not yet returned. sort "title", "barcode" or "checkoutdate" (newest first) orders
    ''' them; anything else orders by due date.
    ''' </summary>
    Public Function PatronBorrow(ByVal userid As String, ByVal sort As String) As DataTable
        Dim strSQL As String = strLoanSQL & " and c.returndate is null "
        Select Case LCase(sort)
            Case "title"
                strSQL &= " order by b.title, c.duedate"
            Case "barcode"
                strSQL &= " order by i.barcode"
            Case "checkoutdate"
                strSQL &= " order by c.checkoutdate desc"
            Case Else
                strSQL &= " order by c.duedate, b.title"
        End Select
        Return GetUserTable(strSQL, userid)
    End Function

    ''' <summary>
    ''' Returned loans, the last returned first.
    ''' </summary>
    Public Function PatronHistory(ByVal userid As String) As DataTable
        Return GetUserTable(strLoanSQL & " and c.returndate is not null order by c.returndate desc, c.checkoutdate desc", userid)
    End Function

    ''' <summary>
    ''' Fines not yet paid in full (finetype 1 overdue, 2 lost item), with what is left to pay.
    ''' </summary>
    Public Function PatronRFine(ByVal userid As String) As DataTable
        Dim strSQL As String = "select to_char(f.fineid) as fineid, to_char(f.cirid) as cirid, i.barcode, b.title, i.callno, to_char(f.finetype) as finetype, "
        strSQL &= " f.fineamount, nvl(f.payamount,0) as payamount, f.fineamount - nvl(f.payamount,0) as remain, f.finedate "
        strSQL &= " from lib_cirfine f left join lib_circulation c on f.cirid = c.cirid "
        strSQL &= " left join lib_item i on c.itemid = i.itemid left join lib_bibinfo b on i.bibid = b.bibid "
        strSQL &= " where f.userid = :userid and f.fineamount - nvl(f.payamount,0) > 0 order by f.finedate, f.fineid"
        Return GetUserTable(strSQL, userid)
    End Function

    ''' <summary>
    ''' Items the patron lost: the loans fined as lost (finetype 2), paid or not.
    ''' </summary>
    Public Function PatronLostItem(ByVal userid As String) As DataTable
        Dim strSQL As String = "select to_char(c.cirid) as cirid, to_char(c.itemid) as itemid, i.barcode, b.title, i.callno, c.checkoutdate, c.duedate, "
        strSQL &= " f.fineamount, f.fineamount - nvl(f.payamount,0) as remain, f.finedate "
        strSQL &= " from lib_cirfine f join lib_circulation c on f.cirid = c.cirid "
        strSQL &= " left join lib_item i on c.itemid = i.itemid left join lib_bibinfo b on i.bibid = b.bibid "
        strSQL &= " where f.userid = :userid and f.finetype = 2 order by f.finedate, c.cirid"
        Return GetUserTable(strSQL, userid)
    End Function

    ''' <summary>
    ''' The deposit the patron has paid; "" for an unknown patron.
    ''' </summary>
    Public Function getCurrentDeposit(ByVal userid As Integer) As Object
        Dim db As New db
        Return db.GetString("select nvl(deposit,0) from lib_ptuser where userid = :userid", New SQLParam(":userid", userid.ToString, OracleDbType.Varchar2, 100))
    End Function

    ''' <summary>
    ''' How much the unpaid fines exceed the deposit (0 or less when the deposit covers them).
    ''' </summary>
    Public Function getLowerDepositNotice(ByVal userid As Integer) As Decimal
        Dim strSQL As String = "select nvl((select sum(fineamount - nvl(payamount,0)) from lib_cirfine where userid = :userid),0) "
        strSQL &= " - nvl((select deposit from lib_ptuser where userid = :userid),0) from dual"
        Dim db As New db
        Dim result As String = db.GetString(strSQL, New SQLParam(":userid", userid.ToString, OracleDbType.Varchar2, 100), New SQLParam(":userid", userid.ToString, OracleDbType.Varchar2, 100))
        If result = "" Then Return 0
        Return CDec(result)
    End Function

    ''' <summary>
    ''' Loans due today.
    ''' </summary>
    Public Function DuedateNotice(ByVal userid As String) As DataTable
        Return GetUserTable(strLoanSQL & " and c.returndate is null and substr(c.duedate,1,8) = " & strToday & " order by b.title", userid)
    End Function

    ''' <summary>
    ''' Loans due after today and within the next BeforeDueDays days.
    ''' </summary>
    Public Function getBeforeDuedateNotice(ByVal userid As String) As DataTable
        Dim strSQL As String = strLoanSQL & " and c.returndate is null and substr(c.duedate,1,8) > " & strToday
        strSQL &= " and substr(c.duedate,1,8) <= to_char(sysdate + " & BeforeDueDays & ",'yyyymmdd','NLS_CALENDAR=''THAI BUDDHA''') order by c.duedate, b.title"
        Return GetUserTable(strSQL, userid)
    End Function

    ''' <summary>
    ''' Loans past their due date (due before today) and not returned.
    ''' </summary>
    Public Function GetOverDuebyUser(ByVal userid As String) As DataTable
        Return GetUserTable(strLoanSQL & " and c.returndate is null and substr(c.duedate,1,8) < " & strToday & " order by c.duedate, b.title", userid)
    End Function

    ''' <summary>
    ''' Holds whose item waits for the patron: informed (InformDate set, requestflag 1), as
    ''' RequestItem reads them.
    ''' </summary>
    Public Function Holdnotice(ByVal userid As String) As DataTable
        Dim strSQL As String = "select to_char(r.itemid) as itemid, i.barcode, b.title, i.callno, r.requestdate, r.requesttime, r.informdate, l.locationnamethai "
        strSQL &= " from lib_ciritemrequest r left join lib_item i on r.itemid = i.itemid "
        strSQL &= " left join lib_bibinfo b on i.bibid = b.bibid left join lib_location l on i.locationid = l.locationid "
        strSQL &= " where r.userid = :userid and r.informdate is not null and r.requestflag = 1 order by r.informdate, r.requestdate, r.requesttime"
        Return GetUserTable(strSQL, userid)
    End Function

    ''' <summary>
    ''' Loans not returned of items from a location other than the patron's own.
    ''' </summary>
    Public Function BorrowOtherLocation(ByVal userid As String) As DataTable
        Dim strSQL As String = strLoanSQL & " and c.returndate is null "
        strSQL &= " and i.locationid <> (select u.locationid from lib_ptuser u where u.userid = c.userid) order by c.duedate, b.title"
        Return GetUserTable(strSQL, userid)
    End Function

    ''' <summary>
    ''' Document delivery requests still open (ddreqstatus 0, as DDRequest.AddDD stores them).
    ''' </summary>
    Public Function getDDRequestNotice(ByVal userid As String) As DataTable
        Return GetUserTable(strDDRequestSQL & " and r.ddreqstatus = 0 order by r.ddreqdate desc, r.ddreqtime desc", userid)
    End Function

    ''' <summary>
    ''' Every document delivery request of the patron, the newest first.
    ''' </summary>
    Public Function getDDRequestHistory(ByVal userid As String) As DataTable
        Return GetUserTable(strDDRequestSQL & " order by r.ddreqdate desc, r.ddreqtime desc", userid)
    End Function

    ' Runs a select that takes only the userid; an error is logged and gives an empty table.
    Private Function GetUserTable(ByVal strSQL As String, ByVal userid As String) As DataTable
        Return GetRowsOrEmpty("Circulation", strSQL, New SQLParam(":userid", userid, OracleDbType.Varchar2, 100))
    End Function

    ''' <summary>
    ''' Whether the patron may check the item out now; table "result" (barcode, flag, result, duedate).
    ''' </summary>
    Public Function ableTocheckout(ByVal userid As String, ByVal barcode As String) As DataSet
        Dim ds As New DataSet
        Dim dt As DataTable = ResultTable()
        ds.Tables.Add(dt)
        If PrepareCheckout(userid, barcode, dt) Then
            dt.Rows.Add(barcode, "true", "สามารถยืมทรัพยากรบาร์โค้ด " & barcode & " ได้", duedate_)
        End If
        Return ds
    End Function

    ''' <summary>
    ''' Checks the item out to the patron; table "result" (barcode, flag, result, duedate).
    ''' </summary>
    Public Function MobileCheckout(ByVal userid As String, ByVal barcode As String) As DataSet
        Dim ds As New DataSet
        Dim dt As DataTable = ResultTable()
        ds.Tables.Add(dt)
        _log.Log("MobileCheckout rev userid:" + userid + ", Barcode: " + barcode)
        If PrepareCheckout(userid, barcode, dt) Then
            If Checkout() Then
                Lastaction(userid, Ciraction.CheckOut)
                dt.Rows.Add(barcode, "true", "ทำรายการยืมทรัพยากรบาร์โค้ด " & barcode & " เรียบร้อยแล้ว", duedate_)
            Else
                dt.Rows.Add(barcode, "false", "ยืมทรัพยากรบาร์โค้ด " & barcode & " ไม่สำเร็จ เนื่องจาก" & throwMessage, "")
            End If
        End If
        Return ds
    End Function

    Private Function ResultTable() As DataTable
        Dim dt As New DataTable("result")
        dt.Columns.Add("barcode")
        dt.Columns.Add("flag")
        dt.Columns.Add("result")
        dt.Columns.Add("duedate")
        Return dt
    End Function

    ' Adds a refusal row and returns False when the item is unknown, the patron has a hard block or
    ' setproperty refuses; otherwise leaves duedate_ set.
    Private Function PrepareCheckout(ByVal userid As String, ByVal barcode As String, ByVal dt As DataTable) As Boolean
        Dim itemid As String = GetItemID(barcode)
        If itemid = "" Then
            dt.Rows.Add(barcode, "false", "ทรัพยากรบาร์โค้ด " & barcode & " ไม่พบข้อมูลทรัพยากร", "")
            Return False
        End If
        Dim _p As New CirPatron(userid)
        _p.CheckBlock(userid)
        If _p.dtHardBlock.Rows.Count > 0 Then
            dt.Rows.Add(barcode, "false", "ยืมทรัพยากรบาร์โค้ด " & barcode & " ไม่สำเร็จ เนื่องจาก" & _p.throwMessage, "")
            Return False
        End If
        userid_ = userid
        If Not setproperty(_p, New CirItem(itemid)) Then
            dt.Rows.Add(barcode, "false", "ยืมทรัพยากรบาร์โค้ด " & barcode & " ไม่สำเร็จ เนื่องจาก" & throwMessage, "")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Loads the loan rule of lib_ptpolicy for the patron type and the item's class and location, and
    ''' the item's open loan. A new loan is refused when the item is on loan or the patron already has
    ''' maxoccup loans of that class; the due date is today plus cirday, moved past holidays.
    ''' </summary>
    Public Function setproperty(ByVal patron As CirPatron, ByVal item As CirItem) As Boolean
        patron_ = patron
        item_ = item
        cirid_ = ""
        Dim strSQL As String
        Dim db As New db

        strSQL = "select cirid, userid from lib_circulation where itemid = :itemid and returndate is null"
        Dim dtLoan As DataTable = db.GetDatatable(strSQL, New SQLParam(":itemid", item.itemID, OracleDbType.Varchar2, 100))
        If dtLoan Is Nothing Then
            throwMessage = db.ErrorMsg
            Return False
        End If
        If dtLoan.Rows.Count > 0 Then
            If userid_ <> "" Then
                throwMessage = "ทรัพยากรถูกยืมอยู่"
                Return False
            End If
            cirid_ = dtLoan.Rows(0)("cirid").ToString
            userid_ = dtLoan.Rows(0)("userid").ToString
        End If

        strSQL = "select nvl(cirday,0) as cirday, nvl(maxoccup,0) as maxoccup from lib_ptpolicy"
        strSQL &= " where pttypeid = :pttypeid and itemclassid = :itemclassid and locationid = :locationid"
        Dim dtPolicy As DataTable = db.GetDatatable(strSQL, New SQLParam(":pttypeid", patron.PatrontypeID, OracleDbType.Varchar2, 100),
                                                    New SQLParam(":itemclassid", item.itemclassID, OracleDbType.Varchar2, 100),
                                                    New SQLParam(":locationid", item.locationID, OracleDbType.Varchar2, 100))
        If dtPolicy Is Nothing OrElse dtPolicy.Rows.Count = 0 Then
            throwMessage = "ไม่พบข้อมูลสิทธิ์การยืมของสมาชิกและทรัพยากรประเภทนี้"
            Return False
        End If
        cirday_ = CInt(dtPolicy.Rows(0)("cirday"))

        If cirid_ = "" Then
            strSQL = "select count(*) from lib_circulation c join lib_item i on c.itemid = i.itemid"
            strSQL &= " where c.userid = :userid and c.returndate is null and i.itemclassid = :itemclassid"
            Dim cnt As Integer = db.ExecuteScalar(strSQL, New SQLParam(":userid", userid_, OracleDbType.Varchar2, 100),
                                                  New SQLParam(":itemclassid", item.itemclassID, OracleDbType.Varchar2, 100))
            If cnt >= CInt(dtPolicy.Rows(0)("maxoccup")) Then
                throwMessage = String.Format("ยืมทรัพยากรประเภทนี้ครบ {0} รายการแล้ว", dtPolicy.Rows(0)("maxoccup"))
                Return False
            End If
        End If

        Dim today As DateTime = DateTime.ParseExact(GetServerDateTime("yyyyMMdd", False), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
        Dim _h As New Holiday(item.locationID)
        Dim due As DateTime = _h.CirCheckHoliday(today.AddDays(cirday_))
        ' Stored like the other circulation dates: yyyyMMdd in the Buddhist era.
        duedate_ = (due.Year + 543).ToString & due.ToString("MMdd", System.Globalization.CultureInfo.InvariantCulture)
        Return True
    End Function

    ''' <summary>
    ''' After setproperty: renews the open loan to the new due date, or stores a new loan, marks the
    ''' item on loan (itemstatusid 2) and removes the patron's hold on it.
    ''' </summary>
    Public Function Checkout() As Boolean
        Dim strSQL As String
        Dim Errtext As String = ""
        Dim conn As New LORVATIA.Database.DbConnection()
        conn.TransactionStart()
        If cirid_ <> "" Then
            strSQL = "update lib_circulation set duedate = :duedate, cirflag = 2 where cirid = :cirid"
            conn.TransExecute(strSQL, New LORVATIA.Database.SQLParams() {
                              New LORVATIA.Database.SQLParams(":duedate", duedate_, OracleDbType.Varchar2, 100),
                              New LORVATIA.Database.SQLParams(":cirid", cirid_, OracleDbType.Varchar2, 100)})
            Errtext = conn.getError
        Else
            strSQL = "insert into lib_circulation (cirid, itemid, userid, checkoutdate, duedate, cirflag)"
            strSQL &= " values (lib_circulation_seq.nextval, :itemid, :userid, to_char(sysdate, 'yyyymmdd hh24:mi:ss', 'NLS_CALENDAR=''THAI BUDDHA'''), :duedate, 1)"
            conn.TransExecute(strSQL, New LORVATIA.Database.SQLParams() {
                              New LORVATIA.Database.SQLParams(":itemid", item_.itemID, OracleDbType.Varchar2, 100),
                              New LORVATIA.Database.SQLParams(":userid", userid_, OracleDbType.Varchar2, 100),
                              New LORVATIA.Database.SQLParams(":duedate", duedate_, OracleDbType.Varchar2, 100)})
            Errtext = conn.getError
            If Errtext = "" Then
                conn.TransExecute("update lib_item set itemstatusid = 2 where itemid = :itemid", New LORVATIA.Database.SQLParams() {
                                  New LORVATIA.Database.SQLParams(":itemid", item_.itemID, OracleDbType.Varchar2, 100)})
                Errtext = conn.getError
            End If
            If Errtext = "" Then
                conn.TransExecute("delete from lib_ciritemrequest where itemid = :itemid and userid = :userid", New LORVATIA.Database.SQLParams() {
                                  New LORVATIA.Database.SQLParams(":itemid", item_.itemID, OracleDbType.Varchar2, 100),
                                  New LORVATIA.Database.SQLParams(":userid", userid_, OracleDbType.Varchar2, 100)})
                Errtext = conn.getError
            End If
        End If
        If Errtext = "" Then
            conn.TransactionCommit()
            conn.CloseConn()
            Return True
        End If
        conn.TransactionRollback()
        conn.CloseConn()
        throwMessage = Errtext
        _log.Log("Checkout: " & Errtext)
        Return False
    End Function

    ''' <summary>
    ''' The patron's holds, oldest first; holdid is what DELETE api/HoldItem takes.
    ''' </summary>
    Public Function GetItemHold(ByVal userid As String) As DataTable
        Dim strSQL As String
        strSQL = "select to_char(r.requestid) as holdid, to_char(r.itemid) as itemid, i.barcode, b.title, i.callno,"
        strSQL &= " r.requestdate, r.requesttime, r.informdate, to_char(r.requestflag) as requestflag"
        strSQL &= " from lib_ciritemrequest r join lib_item i on r.itemid = i.itemid"
        strSQL &= " left join lib_bibinfo b on i.bibid = b.bibid"
        strSQL &= " where r.userid = :userid and r.requestflag in (0,1)"
        strSQL &= " order by r.requestdate, r.requesttime, r.requestid"
        Dim dt As DataTable = GetUserTable(strSQL, userid)
        dt.TableName = "Holds"
        Return dt
    End Function

    ''' <summary>
    ''' Stores a document-delivery request for one item (DDRequest.AddDD); "true" or the reason.
    ''' </summary>
    Public Function DDrequestItem(ByVal userid As String, ByVal itemid As String) As String
        Dim db As New db
        Dim dtItem As DataTable = db.GetDatatable("select itemclassid, locationid, itemstatusid from lib_item where itemid = :itemid",
                                                  New SQLParam(":itemid", itemid, OracleDbType.Varchar2, 100))
        If dtItem Is Nothing Then Return db.ErrorMsg
        If dtItem.Rows.Count = 0 Then Return "ไม่พบข้อมูลทรัพยากร"
        Dim locationid As String = dtItem.Rows(0)("locationid").ToString

        If Not DDRequest.IsDDLocationOpened(locationid) Then
            Return "ห้องสมุดที่จัดเก็บทรัพยากรนี้ไม่เปิดให้บริการ Document Delivery"
        End If
        If dtItem.Rows(0)("itemstatusid").ToString <> "1" AndAlso dtItem.Rows(0)("itemstatusid").ToString <> "6" Then
            Return "ทรัพยากรไม่อยู่ในสถานะที่ขอบริการได้"
        End If

        Dim _p As New CirPatron(userid)
        Dim policy As New RequestPolicy(_p.PatrontypeID, dtItem.Rows(0)("itemclassid").ToString)
        If Not policy.getRule OrElse Not policy.AllowBorrow Then
            Return If(policy.ThrowMessage <> "", policy.ThrowMessage, "ไม่อนุญาตให้ขอยืม Document Delivery ")
        End If

        Dim cnt As Integer = db.ExecuteScalar("select count(*) from lib_ddrequest where userid = :userid and ddreqstatus = 0",
                                              New SQLParam(":userid", userid, OracleDbType.Varchar2, 100))
        If cnt >= policy.MAXDELIVERY Then
            Return String.Format("ขอบริการ Document Delivery ครบ {0} รายการแล้ว", policy.MAXDELIVERY)
        End If

        Dim objDD As New GlobalVar.sDDRequest
        objDD.userid = userid
        objDD.itemid = itemid
        objDD.DDLOCID = locationid
        Dim dd As New DDRequest
        If Not dd.AddDD(objDD) Then
            Return "บันทึกการขอบริการ Document Delivery ไม่สำเร็จ"
        End If
        Return "true"
    End Function

End Class
