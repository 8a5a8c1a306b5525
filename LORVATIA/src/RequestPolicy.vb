' Holds the Document Delivery rules for one patron type and item class. Constructing an instance
' loads the fee rate and fee type from the first active lib_ddcosttype row. getRule then needs
' pttype and itemclass set. It fills MAXDELIVERY, Priority and AllowBorrow, and puts a user-facing
' reason in ThrowMessage when delivery is refused. Both loaders report lookup success through
' their Boolean result rather than the permission itself.
Imports Oracle.ManagedDataAccess.Client

Public Class RequestPolicy
    Const FormID As Integer = 33
    Dim strSQL As String
    Public ThrowMessage As String = ""

    ''' <summary>
    ''' feetypeid takes its value from ddcosttypeid and is read against these codes.
    ''' </summary>
    Public Enum FeeType As Integer
        None = 0
        PerItem = 1
        PerTime = 2
    End Enum

    Private pttypeid As String
    Public Property pttype() As String
        Get
            Return pttypeid
        End Get
        Set(ByVal value As String)
            pttypeid = value
        End Set
    End Property

    Private itemclassid As String
    Public Property itemclass() As String
        Get
            Return itemclassid
        End Get
        Set(ByVal value As String)
            itemclassid = value
        End Set
    End Property

    Public AllowBorrow As Boolean
    Public Priority As Integer

    Public feerate As Double
    Public feetypeid As FeeType
    Public MAXDELIVERY As Integer


    ''' <summary>
    ''' The constructor discards getDDCostRule's result. When no active cost type exists, Rows(0)
    ''' throws inside it, and feerate and feetypeid keep their defaults of zero.
    ''' </summary>
    Public Sub New()
        getDDCostRule()
    End Sub

    Public Sub New(ByVal _pttypeid As String, ByVal _itemclassid As String)
        pttypeid = _pttypeid
        itemclassid = _itemclassid
        getDDCostRule()
    End Sub

    Public Function getDDCostRule() As Boolean
        Dim bresult As Boolean = True

        Dim dtCostType As New DataTable
        Try
            strSQL = "SELECT ddcosttypeid, ddcosttype, ddcosttyperate FROM  lib_ddcosttype "
            strSQL &= " WHERE ddcosttypeactive = 1"

            Try
                Dim db As New db
                dtCostType = db.GetDatatable(strSQL)
            Catch ex As Exception
                dtCostType = Nothing
            End Try
            ' A failed query returns False here. An empty table instead fails at Rows(0) below and
            ' is caught by the outer handler, which also returns False.
            If (dtCostType Is Nothing) Then Return False

            ' Only the first active row is used, so with several active cost types the one the
            ' query returns first wins.
            feerate = If(dtCostType.Rows(0)("ddcosttyperate") <> "", dtCostType.Rows(0)("ddcosttyperate"), "0")
            feetypeid = If(dtCostType.Rows(0)("ddcosttypeid") <> "", dtCostType.Rows(0)("ddcosttypeid"), "0")
        Catch ex As Exception
            Return False
        End Try

        Return bresult
    End Function

    'เช็คจำนวนที่สามารถยืมได้
    Public Function getRule() As Boolean
        Dim bresult As Boolean = True

        Dim dtPrivilege As New DataTable
        Dim tmpitemclass As New DataTable
        Try
            strSQL = "select * from lib_ddprivilege where pttypeid =:pttypeid"
            Try
                Dim db As New db
                dtPrivilege = db.GetDatatable(strSQL, New SQLParam(":pttypeid", pttypeid, OracleDbType.Varchar2, 100))
            Catch ex As Exception
                dtPrivilege = Nothing
            End Try
            If (dtPrivilege Is Nothing) Then Return False
            ' No privilege row for the patron type means delivery is not allowed at all.
            If (dtPrivilege.Rows.Count <= 0) Then
                ThrowMessage = "ไม่อนุญาตให้ขอยืม Document Delivery "
                Return False
            End If

            'เช็ค maxdelivery ปกติ_______________________
            If dtPrivilege.Rows.Count > 0 Then
                ' Only the first privilege row counts if several exist for one patron type.
                MAXDELIVERY = dtPrivilege.Rows(0)("MAXDELIVERY")
                Priority = dtPrivilege.Rows(0)("ddlevelid")
            End If
        Catch ex As Exception
            Return False
        End Try

        'สามารถขอยืมได้หรือไม่
        Try
            strSQL = "select DDSTATUS from lib_itemclass where itemclassid = :itemclassid"
            Try
                Dim db As New db
                tmpitemclass = db.GetDatatable(strSQL, New SQLParam(":itemclassid", itemclassid, OracleDbType.Varchar2, 100))
            Catch ex As Exception
                tmpitemclass = Nothing
            End Try
            If (tmpitemclass Is Nothing) Then Return False
            'canrequest
            If tmpitemclass.Rows.Count = 1 Then
                ' Reached only when the class matches exactly one row; otherwise AllowBorrow is
                ' set False. A DDSTATUS other than 1 or 0 leaves AllowBorrow as it was.
                If tmpitemclass.Rows(0)("DDSTATUS").ToString() = "1" Then   ' Can Delivery
                    AllowBorrow = True
                ElseIf tmpitemclass.Rows(0)("DDSTATUS").ToString() = "0" Then ' Can Not Delivery
                    AllowBorrow = False
                    ThrowMessage = "ไม่อนุญาตให้ขอยืม Document Delivery "
                End If
            Else
                AllowBorrow = False
            End If
        Catch ex As Exception
            Return False
        End Try

        ' True here means the lookups ran, not that borrowing is allowed; check AllowBorrow for
        ' that.
        Return bresult
    End Function

End Class
