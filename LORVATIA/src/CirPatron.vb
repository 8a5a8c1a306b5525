Public Class CirPatron

    Private userid_ As String
    Private pttypeid_ As String = ""
    Private locationid_ As String = ""

    Public dtSoftBlock As New DataTable
    Public dtHardBlock As New DataTable
    Public throwMessage As String = ""

    ''' <summary>
    ''' Reads the patron type and home location of the patron from LIB_PTUSER. An unknown userid
    ''' leaves both "".
    ''' </summary>
    Public Sub New(ByVal userid As String)
        userid_ = userid
        Dim strSQL As String = "select to_char(pttypeid) as pttypeid, to_char(locationid) as locationid from lib_ptuser where userid = :userid"
        Dim db As New db
        Dim dt As DataTable = db.GetDatatable(strSQL, New SQLParam(":userid", userid, OracleDbType.Varchar2, 100))
        If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
            pttypeid_ = dt.Rows(0)("pttypeid").ToString
            locationid_ = dt.Rows(0)("locationid").ToString
        End If
    End Sub

    Public ReadOnly Property PatrontypeID As String
        Get
            Return pttypeid_
        End Get
    End Property

    Public ReadOnly Property LocationID As String
        Get
            Return locationid_
        End Get
    End Property

    ''' <summary>
    ''' Hard blocks stop renewing and requests: one row per loan past its due date (today not
    ''' counted). Soft blocks only warn: one row with the fines still unpaid. throwMessage gets the
    ''' reason of the hard block.
    ''' </summary>
    Public Sub CheckBlock(ByVal userid As String)
        Dim db As New db
        Dim strSQL As String
        dtSoftBlock = New DataTable("SoftBlock")
        dtSoftBlock.Columns.Add("blockcode")
        dtSoftBlock.Columns.Add("blocknote")
        dtHardBlock = New DataTable("HardBlock")
        dtHardBlock.Columns.Add("blockcode")
        dtHardBlock.Columns.Add("blocknote")
        throwMessage = ""

        strSQL = "select i.barcode, c.duedate from lib_circulation c left join lib_item i on c.itemid = i.itemid "
        strSQL &= " where c.userid = :userid and c.returndate is null "
        strSQL &= " and substr(c.duedate,1,8) < to_char(sysdate,'yyyymmdd','NLS_CALENDAR=''THAI BUDDHA''') order by c.duedate"
        Dim dt As DataTable = db.GetDatatable(strSQL, New SQLParam(":userid", userid, OracleDbType.Varchar2, 100))
        If Not IsNothing(dt) Then
            For Each dr As DataRow In dt.Rows
                dtHardBlock.Rows.Add("overdue", "ทรัพยากรบาร์โค้ด " & dr("barcode").ToString & " เกินกำหนดส่ง (" & dr("duedate").ToString & ")")
            Next
            If dt.Rows.Count > 0 Then throwMessage = "มีทรัพยากรเกินกำหนดส่ง " & dt.Rows.Count & " รายการ"
        End If

        strSQL = "select nvl(sum(fineamount - nvl(payamount,0)),0) from lib_cirfine where userid = :userid"
        Dim fine As String = db.GetString(strSQL, New SQLParam(":userid", userid, OracleDbType.Varchar2, 100))
        If fine <> "" AndAlso CDec(fine) > 0 Then
            dtSoftBlock.Rows.Add("fine", "มีค่าปรับค้างชำระ " & CDec(fine).ToString("0.00") & " บาท")
        End If
    End Sub

    ''' <summary>
    ''' Counts of every notice of the patron: table Counts holds the total and table Notice one row
    ''' per kind. noNotice becomes True when there is none at all.
    ''' </summary>
    Public Function getNotice(ByVal userid As Integer, ByRef noNotice As Boolean) As DataSet
        Dim ds As New DataSet
        Dim cc As New Circulation
        Dim id As String = userid.ToString
        Dim dt As New DataTable("Notice")
        dt.Columns.Add("notice")
        dt.Columns.Add("num", GetType(Integer))

        CheckBlock(id)
        dt.Rows.Add("duedate", cc.DuedateNotice(id).Rows.Count)
        dt.Rows.Add("beforedue", cc.getBeforeDuedateNotice(id).Rows.Count)
        dt.Rows.Add("overdue", cc.GetOverDuebyUser(id).Rows.Count)
        dt.Rows.Add("hold", cc.Holdnotice(id).Rows.Count)
        dt.Rows.Add("ill", cc.BorrowOtherLocation(id).Rows.Count)
        dt.Rows.Add("ddrequest", cc.getDDRequestNotice(id).Rows.Count)
        dt.Rows.Add("block", dtSoftBlock.Rows.Count + dtHardBlock.Rows.Count)

        Dim total As Integer = dt.AsEnumerable().Sum(Function(r) r.Field(Of Integer)("num"))
        Dim dtCount As New DataTable("Counts")
        dtCount.Columns.Add("num")
        dtCount.Rows.Add(total)
        ds.Tables.Add(dtCount)
        ds.Tables.Add(dt)
        noNotice = (total = 0)
        Return ds
    End Function

    ''' <summary>
    ''' Loan quota of the patron type at the patron's location, per item class from LIB_PTPOLICY,
    ''' or per class group from LIB_ITEMCLASSGRPOCCUP when grpsumcir is on (itemclassid then lists
    ''' the group's classes, such as "3, 4"), against the loans not yet returned.
    ''' An itemclassid limits the list to that class.
    ''' </summary>
    Public Function getCheckoutQuota(ByVal itemclassid As String) As DataTable
        Dim strSQL As String
        Dim param As New List(Of SQLParam)
        param.Add(New SQLParam(":userid", userid_, OracleDbType.Varchar2, 100))
        param.Add(New SQLParam(":locationid", locationid_, OracleDbType.Varchar2, 100))
        param.Add(New SQLParam(":pttypeid", pttypeid_, OracleDbType.Varchar2, 100))
        If GlobalVar.getParameterbool("grpsumcir") Then
            strSQL = "select v.itemclassid, to_char(r.grpid) as grpid, nvl(r.maxcirnum,0) as maxcirnum, "
            strSQL &= " (select count(*) from lib_circulation c join lib_item i on c.itemid = i.itemid join lib_itemclass k on i.itemclassid = k.itemclassid "
            strSQL &= " where c.returndate is null and c.userid = :userid and k.grpid = r.grpid) as borrownum "
            strSQL &= " from lib_itemclassgrpoccup r, "
            strSQL &= " (select grpid, LISTAGG(itemclassid, ', ') WITHIN GROUP (ORDER BY itemclassid) as itemclassid from lib_itemclass where grpid <> 0 group by grpid) v "
            strSQL &= " where v.grpid = r.grpid and r.locationid = :locationid and r.pttypeid = :pttypeid "
            If itemclassid <> "" Then
                strSQL &= " and r.grpid = (select grpid from lib_itemclass where itemclassid = :itemclassid) "
                param.Add(New SQLParam(":itemclassid", itemclassid, OracleDbType.Varchar2, 100))
            End If
            strSQL &= " order by r.grpid"
        Else
            strSQL = "select to_char(p.itemclassid) as itemclassid, c.itemclassname, nvl(p.maxoccup,0) as maxcirnum, "
            strSQL &= " (select count(*) from lib_circulation r join lib_item i on r.itemid = i.itemid "
            strSQL &= " where r.returndate is null and r.userid = :userid and i.itemclassid = p.itemclassid) as borrownum "
            strSQL &= " from lib_ptpolicy p left join lib_itemclass c on p.itemclassid = c.itemclassid "
            strSQL &= " where p.locationid = :locationid and p.pttypeid = :pttypeid "
            If itemclassid <> "" Then
                strSQL &= " and p.itemclassid = :itemclassid "
                param.Add(New SQLParam(":itemclassid", itemclassid, OracleDbType.Varchar2, 100))
            End If
            strSQL &= " order by p.itemclassid"
        End If
        strSQL = "select q.*, q.maxcirnum - q.borrownum as remain from (" & strSQL & ") q"

        Return GetRowsOrEmpty("getCheckoutQuota", strSQL, param.ToArray)
    End Function

    ''' <summary>
    ''' True when the item is on loan to this patron and not yet returned.
    ''' </summary>
    Public Function IsItemInCirRenew(ByVal itemid As String) As Boolean
        Dim strSQL As String = "select count(*) from lib_circulation where userid = :userid and itemid = :itemid and returndate is null"
        Dim db As New db
        Return db.ExecuteScalar(strSQL, New SQLParam(":userid", userid_, OracleDbType.Varchar2, 100), New SQLParam(":itemid", itemid, OracleDbType.Varchar2, 100)) > 0
    End Function

End Class
