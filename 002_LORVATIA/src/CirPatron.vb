Public Class CirPatron

    Private userid_ As String

    Public dtSoftBlock As New DataTable
    Public dtHardBlock As New DataTable
    Public throwMessage As String = ""

    Public Sub New(ByVal userid As String)
        userid_ = userid
    End Sub

    Public ReadOnly Property PatrontypeID As String
        Get
            Dim db As New db
            Return db.GetString("select pttypeid from lib_ptuser where userid = :userid", New SQLParam(":userid", userid_, OracleDbType.Varchar2, 100))
        End Get
    End Property

    Public ReadOnly Property LocationID As String
        Get
            Dim db As New db
            Return db.GetString("select locationid from lib_ptuser where userid = :userid", New SQLParam(":userid", userid_, OracleDbType.Varchar2, 100))
        End Get
    End Property

    Public Sub CheckBlock(ByVal userid As String)
        Dim db As New db
        dtHardBlock = db.GetDatatable("select cirid from lib_circulation where userid = :userid and returndate is null and duedate < to_char(sysdate, 'yyyymmdd', 'NLS_CALENDAR=''THAI BUDDHA''')", New SQLParam(":userid", userid, OracleDbType.Varchar2, 100))
        If dtHardBlock.Rows.Count > 0 Then throwMessage = "มีทรัพยากรค้างส่ง"
    End Sub

    Public Function getNotice(ByVal userid As Integer, ByRef noNotice As Boolean) As DataSet
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function getCheckoutQuota(ByVal itemclassid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    ''' <summary>
    ''' True when the item is on loan to this patron (an open row of lib_circulation).
    ''' </summary>
    Public Function IsItemInCirRenew(ByVal itemid As String) As Boolean
        Dim db As New db
        Return db.ExecuteScalar("select count(*) from lib_circulation where userid = :userid and itemid = :itemid and returndate is null",
                                New SQLParam(":userid", userid_, OracleDbType.Varchar2, 100),
                                New SQLParam(":itemid", itemid, OracleDbType.Varchar2, 100)) > 0
    End Function

End Class
