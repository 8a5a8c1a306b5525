Public Class Circulation

    Public throwMessage As String = ""

    Public Enum Ciraction
        Hold
        CheckOut
    End Enum

    Public Shared Sub Lastaction(ByVal userid As String, ByVal action As Ciraction)
        Throw New NotImplementedException("issue 6")
    End Sub

    Public Function PatronDetail(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function GetMemberData(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function getPublicPatronData(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function GetPatronType() As DataTable
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function UpdatePatronData(ByVal userid As Integer, ByVal fname As String, ByVal lname As String, ByVal mobile As String, ByVal email As String, ByVal privacy As String) As String
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function UpdateUsernameAndPass(ByVal userid As Integer, ByVal username As String, ByVal password As String) As String
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function checkPrivacy(ByVal userid As String) As Object
        Throw New NotImplementedException("issue 4")
    End Function

    Public Function ConfigPrivacy(ByVal userid As Integer, ByVal flag As Integer) As Boolean
        Throw New NotImplementedException("issue 4")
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
        Dim db As New db
        Dim dt As DataTable = db.GetDatatable(strSQL, New SQLParam(":userid", userid, OracleDbType.Varchar2, 100))
        If IsNothing(dt) Then
            _log.Log("Circulation: " & db.ErrorMsg)
            dt = New DataTable
        End If
        Return dt
    End Function

    Public Function ableTocheckout(ByVal userid As String, ByVal barcode As String) As DataSet
        Throw New NotImplementedException("issue 6")
    End Function

    Public Function MobileCheckout(ByVal userid As String, ByVal barcode As String) As DataSet
        Throw New NotImplementedException("issue 6")
    End Function

    Public Function setproperty(ByVal patron As CirPatron, ByVal item As CirItem) As Boolean
        Throw New NotImplementedException("issue 6")
    End Function

    Public Function Checkout() As Boolean
        Throw New NotImplementedException("issue 6")
    End Function

    Public Function GetItemHold(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 6")
    End Function

    Public Function DDrequestItem(ByVal userid As String, ByVal itemid As String) As String
        Throw New NotImplementedException("issue 6")
    End Function

End Class
