Imports System.Configuration
Imports Oracle.ManagedDataAccess.Client

Public Class Officer

    ''' <summary>
    ''' Login, SetUserOnline and OfficerData all write this field, and SetUserOnline decides whether
    ''' to commit or roll back by whether it is empty. Nothing in this class resets it to empty.
    ''' </summary>
    Private _errMsg As String = ""

    Private officername As String = ""
    ''' <summary>
    ''' Login sets this, and SetUserOnline reads it to identify the officer's session rows, so Login
    ''' must have succeeded on this instance first.
    ''' </summary>
    Private officerid_ As String = ""
    Private lockflag_ As String = ""
    Private status_ As String = ""
    Private _picpath As String = ""

    Public Property ErrMsg As String
        Get
            Return _errMsg
        End Get
        Set(value As String)
            _errMsg = value
        End Set
    End Property

    Public Property OfficerFullname() As String
        Get
            Return officername
        End Get
        Set(value As String)
            officername = value
        End Set
    End Property

    Public Property OfficerID() As String
        Get
            Return officerid_
        End Get
        Set(value As String)
            officerid_ = value
        End Set
    End Property

    Public Property LockFlag() As String
        Get
            Return lockflag_
        End Get
        Set(value As String)
            lockflag_ = value
        End Set
    End Property

    Public Property Status() As String
        Get
            Return status_
        End Get
        Set(value As String)
            status_ = value
        End Set
    End Property

    Public Property PicPath() As String
        Get
            Return _picpath
        End Get
        Set(value As String)
            _picpath = value
        End Set
    End Property

    ''' <summary>
    ''' The credential and account checks run in a fixed order, and the first one that fails sets
    ''' _errMsg and returns Nothing. Only after all of them pass does it record the session through
    ''' SetUserOnline and return a one-row table.
    ''' </summary>
    Public Function Login(username As String, password As String, IP As String) As DataTable
        Dim datatab As DataTable
        ' These seven columns match the table that OfficerData builds, so callers can read either
        ' result the same way. Columns added by name alone hold strings.
        Dim dataall As New DataTable
        dataall.Columns.Add("officerid")
        dataall.Columns.Add("Fullname")
        dataall.Columns.Add("lockflag")
        dataall.Columns.Add("lockflagname")
        dataall.Columns.Add("status")
        dataall.Columns.Add("statusname")
        dataall.Columns.Add("picpath")

        ' VB string comparison treats Nothing as equal to "", so a Nothing username or password
        ' also takes this branch.
        If username = "" Or password = "" Then
            _errMsg = "กรุณากรอกชื่อผุ้ใช้และรหัสผ่าน"
            Return Nothing
        End If

        ' The list is split on commas without trimming, so "1, 2" yields " 2", and that never
        ' matches a group id of "2".
        Dim allowoffgrpid As String() = ConfigurationManager.AppSettings("offgrpid").Split(",")
        Dim _db As New db
        Try
            Dim sql As String = "select a.officerid, a.username, a.password, a.lockflag, a.offgrpid, a.officerstatus "
            ' With Oracle's ||, a null picpath leaves just the image server prefix, whereas
            ' OfficerData appends default.jpg in that case.
            sql &= ",  b.fnamethai, b.lnamethai, b.fnameeng, b.lnameeng, '" & FindImageServer(7) & "'|| b.picpath picpath"
            sql &= " from lib_ptofficer a left join lib_ptmember b on a.memberid=b.memberid"
            ' Both sides are lower-cased, so the match ignores case. If several rows match, only
            ' Rows(0) is used.
            sql &= " where lower(a.username)=:username "

            datatab = _db.GetDatatable(sql, New SQLParam() {
                New SQLParam(":username", username.ToLower, OracleDbType.Varchar2, 100)
            })

            ' Nothing signals a query failure, while zero rows means the username is unknown. Each
            ' case gets its own message.
            If datatab Is Nothing Then
                _errMsg = "500"
                _log.Log("login1: " & _db.ErrorMsg)
                Return Nothing
            End If
            If datatab.Rows.Count = 0 Then
                _errMsg = "ชื่อผู้ใช้ไม่ถูกต้อง"
                Return Nothing
            End If
            ' The stored value is compared with MD5.GetHast(password) as an exact, case-sensitive
            ' string.
            If datatab.Rows(0).Item("password").ToString <> MD5.GetHast(password) Then
                _errMsg = "รหัสผ่านไม่ถูกต้อง"
                Return Nothing
            End If
            ' Status is checked before the lock flag, so an officer who is both inactive and
            ' locked gets the inactive message. Only "1" counts as active, while only "1" blocks
            ' as locked, so a null lockflag passes.
            If datatab.Rows(0).Item("officerstatus").ToString <> "1" Then
                _errMsg = "ชื่อผู้ใช้นี้ถูกยกเลิกการใช้งานแล้ว"
                Return Nothing
            End If
            If datatab.Rows(0).Item("lockflag").ToString = "1" Then
                _errMsg = "ชื่อผู้ใช้ถูกล็อก กรุณาติดต่อผู้ดูแลระบบ"
                Return Nothing
            End If
            If Not allowoffgrpid.Contains(datatab.Rows(0).Item("offgrpid").ToString) Then
                _errMsg = "ชื่อผู้ใช้ไม่มีสิทธิ์เข้าใช้งาน"
                Return Nothing
            End If


            ' These instance values must be set before SetUserOnline runs, since it builds its SQL
            ' from officerid_.
            OfficerID = datatab.Rows(0).Item("officerid").ToString
            OfficerFullname = datatab.Rows(0).Item("fnamethai").ToString & " " & datatab.Rows(0).Item("lnamethai").ToString

            With datatab.Rows(0)
                ' Any row that reaches this point has already passed the checks above, so here
                ' lockflagname is always "Normal" and statusname always "Active".
                dataall.Rows.Add(.Item("officerid").ToString, OfficerFullname,
                                 .Item("lockflag").ToString, If(.Item("lockflag").ToString = "1", "Locked", "Normal"),
                                 .Item("officerstatus").ToString, If(.Item("officerstatus").ToString = "1", "Active",
                                    "Removed/Expired"), .Item("picpath").ToString)
            End With
        Catch ex As Exception
            ErrMsg = "500"
            _log.Log("login2" & ex.Message)
            Return Nothing
        End Try
        ' The Boolean result is ignored, so Login returns the table even if recording the session
        ' failed.
        SetUserOnline(IP)
        Return dataall
    End Function

    ''' <summary>
    ''' Two statements share one transaction. The first marks this officer's open type-2 sessions
    ''' (logoffdate null), and the second inserts a new type-2 session row. The method returns True
    ''' only when it commits.
    ''' </summary>
    Public Function SetUserOnline(ByVal IP As String) As Boolean
        Dim _conn As New LORVATIA.Database.DbConnection()
        Dim sql As String = String.Empty
        Dim ret As Boolean = False
        If IP.Trim = "" Then IP = "0.0.0.0"
        _conn.TransactionStart()
        Try
            sql = "update lib_useronline set note='ไม่ได้ออกจากระบบ' "
            ' Values are placed into the SQL as literals with single quotes doubled rather than as
            ' bind parameters.
            sql &= "where officerid='" & officerid_.Replace("'", "''") & "' and logintypeid =2 and logoffdate is null "
            _conn.TransExecute(sql)
            If _conn.getError <> "" Then
                _errMsg = _conn.getError
            Else
                ' The new id comes from a subquery: for example, a max of 41 gives 42, and an
                ' empty table gives nvl(null,0)+1 = 1.
                sql = "insert into LIB_USERONLINE(USERONLINEID, OFFICERID, IPADDRESS, logintypeid) values((select nvl(max(USERONLINEID),0) + 1 from LIB_USERONLINE), '" & officerid_.Replace("'", "''") & "','" & IP.Replace("'", "''") & "', '2')"
                _conn.TransExecute(sql)
                If _conn.getError <> "" Then _errMsg = _conn.getError
            End If

            If _errMsg = "" Then
                _conn.TransactionCommit()
                ret = True
            Else
                _log.Log("SetUserOnline" & _errMsg)
                _conn.TransactionRollback()
                ret = False
            End If
            _conn.CloseConn(Nothing)
        Catch ex As Exception
            ' If an exception occurs, ret keeps its initial False.
            _log.Log("SetUserOnline" & _errMsg)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' The officer is looked up by id with no password, status, lock or group checks. The result
    ''' has the same seven-column shape as Login's.
    ''' </summary>
    Public Function OfficerData(officerid As String) As DataTable
        Dim _db As New db
        Dim dataall As New DataTable
        dataall.Columns.Add("officerid")
        dataall.Columns.Add("Fullname")
        dataall.Columns.Add("lockflag")
        dataall.Columns.Add("lockflagname")
        dataall.Columns.Add("status")
        dataall.Columns.Add("statusname")
        dataall.Columns.Add("picpath")
        Dim imageserver As String = FindImageServer(7)

        Try
            Dim sql As String = "select a.officerid, a.username, a.password, a.lockflag, a.offgrpid, a.officerstatus "
            sql &= ",  b.fnamethai, b.lnamethai, b.fnameeng, b.lnameeng, case when b.picpath is null then '" & imageserver & "' || 'default.jpg' else '" & imageserver & "' || b.picpath end as picpath"
            sql &= " from lib_ptofficer a left join lib_ptmember b on a.memberid=b.memberid"
            sql &= " where officerid=:officerid "

            Dim datatab As DataTable = _db.GetDatatable(sql, New SQLParam() {
                New SQLParam(":officerid", officerid, OracleDbType.Varchar2, 100)
            })
            ' A zero-row result passes this check, and Rows(0) then throws. The Catch handles it,
            ' and an empty table is returned without its TableName set.
            If datatab Is Nothing Then
                _errMsg = _db.ErrorMsg
                Return Nothing
            End If
            OfficerFullname = datatab.Rows(0).Item("fnamethai").ToString & " " & datatab.Rows(0).Item("lnamethai").ToString

            With datatab.Rows(0)
                dataall.Rows.Add(.Item("officerid").ToString, OfficerFullname,
                                 .Item("lockflag").ToString, If(.Item("lockflag").ToString = "1", "Locked", "Normal"),
                                 .Item("officerstatus").ToString, If(.Item("officerstatus").ToString = "1", "Active",
                                    "Removed/Expired"), .Item("picpath").ToString)
            End With
            dataall.TableName = "officer"
        Catch ex As Exception
            ' Exceptions are logged and swallowed, so callers get whatever dataall holds at that
            ' point and not Nothing.
            _log.Log("login" & ex.Message)
        End Try
        Return dataall
    End Function

End Class
