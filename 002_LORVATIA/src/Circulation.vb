Public Class Circulation

    Public throwMessage As String = ""

    Public Enum Ciraction
        Hold
        CheckOut
    End Enum

    Public Shared Sub Lastaction(ByVal userid As String, ByVal action As Ciraction)
        Throw New NotImplementedException("issue 6")
    End Sub

    ''' <summary>
    ''' The patron's own profile, in the fields that UpdatePatronData changes.
    ''' </summary>
    Public Function PatronDetail(ByVal userid As String) As DataTable
        Dim _db As New db
        Dim imageserver As String = FindImageServer(7)
        Dim strSQL As String = ""
        strSQL = "select u.userid, u.username, m.fnamethai as fname, m.lnamethai as lname, m.mobile, m.email, u.privacyflag, "
        strSQL &= " case when m.picpath is null then '" & imageserver & "' || 'default.jpg' else '" & imageserver & "' || m.picpath end as picpath"
        strSQL &= " from lib_ptuser u left join lib_ptmember m on u.memberid = m.memberid"
        strSQL &= " where u.userid = :userid"
        Dim dt As DataTable = _db.GetDatatable(strSQL, New SQLParam(":userid", userid, OracleDbType.Varchar2, 100))
        If dt Is Nothing Then
            _log.Log("PatronDetail: " & _db.ErrorMsg)
            dt = New DataTable
        End If
        dt.TableName = "patron"
        Return dt
    End Function

    ''' <summary>
    ''' The patron's membership: names, patron type, home location, status and expiry date.
    ''' </summary>
    Public Function GetMemberData(ByVal userid As String) As DataTable
        Dim _db As New db
        Dim imageserver As String = FindImageServer(7)
        Dim strSQL As String = ""
        strSQL = "select u.userid, m.fnamethai, m.lnamethai, m.fnameeng, m.lnameeng, u.pttypeid, t.pttypename, u.locationid, l.locationnamethai, "
        strSQL &= " u.userstatus, u.expiredate, case when m.picpath is null then '" & imageserver & "' || 'default.jpg' else '" & imageserver & "' || m.picpath end as picpath"
        strSQL &= " from lib_ptuser u left join lib_ptmember m on u.memberid = m.memberid"
        strSQL &= " left join lib_pttype t on u.pttypeid = t.pttypeid"
        strSQL &= " left join lib_location l on u.locationid = l.locationid"
        strSQL &= " where u.userid = :userid"
        Dim dt As DataTable = _db.GetDatatable(strSQL, New SQLParam(":userid", userid, OracleDbType.Varchar2, 100))
        If dt Is Nothing Then
            _log.Log("GetMemberData: " & _db.ErrorMsg)
            dt = New DataTable
        End If
        dt.TableName = "member"
        Return dt
    End Function

    ''' <summary>
    ''' What others may see of a patron: name, patron type and picture.
    ''' </summary>
    Public Function getPublicPatronData(ByVal userid As String) As DataTable
        Dim _db As New db
        Dim imageserver As String = FindImageServer(7)
        Dim strSQL As String = ""
        strSQL = "select u.userid, m.fnamethai, m.lnamethai, m.fnameeng, m.lnameeng, t.pttypename, "
        strSQL &= " case when m.picpath is null then '" & imageserver & "' || 'default.jpg' else '" & imageserver & "' || m.picpath end as picpath"
        strSQL &= " from lib_ptuser u left join lib_ptmember m on u.memberid = m.memberid"
        strSQL &= " left join lib_pttype t on u.pttypeid = t.pttypeid"
        strSQL &= " where u.userid = :userid"
        Dim dt As DataTable = _db.GetDatatable(strSQL, New SQLParam(":userid", userid, OracleDbType.Varchar2, 100))
        If dt Is Nothing Then
            _log.Log("getPublicPatronData: " & _db.ErrorMsg)
            dt = New DataTable
        End If
        dt.TableName = "patron"
        Return dt
    End Function

    Public Function GetPatronType() As DataTable
        Dim _db As New db
        Dim dt As DataTable = _db.GetDatatable("select pttypeid, pttypename from lib_pttype order by pttypeid")
        If dt Is Nothing Then
            _log.Log("GetPatronType: " & _db.ErrorMsg)
            dt = New DataTable
        End If
        dt.TableName = "pttype"
        Return dt
    End Function

    ''' <summary>
    ''' Saves the patron's name, mobile, e-mail and privacy flag; "true", or the reason it was refused.
    ''' </summary>
    Public Function UpdatePatronData(ByVal userid As Integer, ByVal fname As String, ByVal lname As String, ByVal mobile As String, ByVal email As String, ByVal privacy As String) As String
        If Trim(fname) = "" Or Trim(lname) = "" Then Return "กรุณากรอกชื่อและนามสกุล"
        If mobile <> "" AndAlso Not mobile Like "##########" AndAlso Not mobile Like "#########" Then Return "หมายเลขโทรศัพท์ไม่ถูกต้อง"
        If email <> "" AndAlso Not email Like "?*@?*.?*" Then Return "อีเมลไม่ถูกต้อง"
        If privacy <> "0" And privacy <> "1" Then Return "ค่าความเป็นส่วนตัวไม่ถูกต้อง"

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
        Dim used As Integer = _db.ExecuteScalar("select count(*) from lib_ptuser where lower(username) = :username and userid <> :userid", New SQLParam() {
            New SQLParam(":username", username.Trim.ToLower, OracleDbType.Varchar2, 100),
            New SQLParam(":userid", userid.ToString, OracleDbType.Varchar2, 100)
        })
        If _db.ErrorMsg <> "" Then
            _log.Log("UpdateUsernameAndPass: " & _db.ErrorMsg)
            Return "ไม่สามารถบันทึกข้อมูลได้"
        End If
        If used > 0 Then Return "ชื่อผู้ใช้นี้มีผู้ใช้งานแล้ว"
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

    Public Function PatronBorrow(ByVal userid As String, ByVal sort As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function PatronHistory(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function PatronRFine(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function PatronLostItem(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function getCurrentDeposit(ByVal userid As Integer) As Object
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function getLowerDepositNotice(ByVal userid As Integer) As Decimal
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function DuedateNotice(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function getBeforeDuedateNotice(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function GetOverDuebyUser(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function Holdnotice(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function BorrowOtherLocation(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function getDDRequestNotice(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function getDDRequestHistory(ByVal userid As String) As DataTable
        Throw New NotImplementedException("issue 5")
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
