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
            Throw New NotImplementedException("issue 6")
        End Get
    End Property

    Public ReadOnly Property LocationID As String
        Get
            Throw New NotImplementedException("issue 6")
        End Get
    End Property

    Public Sub CheckBlock(ByVal userid As String)
        ' temporary body for issue 10's tests (issue 5 writes CheckBlock): an inactive patron is hard-blocked
        Dim _db As New db
        dtHardBlock = _db.GetDatatable("select userid from lib_ptuser where userid = :userid and nvl(userstatus,1) <> 1",
                                       New SQLParam(":userid", userid, OracleDbType.Varchar2, 100))
        If dtHardBlock Is Nothing Then dtHardBlock = New DataTable
    End Sub

    Public Function getNotice(ByVal userid As Integer, ByRef noNotice As Boolean) As DataSet
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function getCheckoutQuota(ByVal itemclassid As String) As DataTable
        Throw New NotImplementedException("issue 5")
    End Function

    Public Function IsItemInCirRenew(ByVal itemid As String) As Boolean
        Throw New NotImplementedException("issue 6")
    End Function

End Class
