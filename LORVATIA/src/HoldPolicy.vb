''' <summary>
''' The hold limit of lib_ptpolicy for a patron type and an item class at the item's location.
''' </summary>
Public Class HoldPolicy

    Private patronTypeID_, patronLocationID_, itemClassID_, itemLocationID_ As String

    Public maxhold As Integer = 0

    Public Sub New(ByVal patronTypeID As String, ByVal patronLocationID As String, ByVal itemClassID As String, ByVal itemLocationID As String)
        patronTypeID_ = patronTypeID
        patronLocationID_ = patronLocationID
        itemClassID_ = itemClassID
        itemLocationID_ = itemLocationID
    End Sub

    ''' <summary>
    ''' False when no policy row matches; otherwise fills maxhold.
    ''' </summary>
    Public Function getRule() As Boolean
        Dim strSQL As String = "select nvl(maxhold,0) as maxhold from lib_ptpolicy where pttypeid = :pttypeid and itemclassid = :itemclassid and locationid = :locationid"
        Dim db As New db
        Dim dt As DataTable = db.GetDatatable(strSQL, New SQLParam(":pttypeid", patronTypeID_, OracleDbType.Varchar2, 100),
                                              New SQLParam(":itemclassid", itemClassID_, OracleDbType.Varchar2, 100),
                                              New SQLParam(":locationid", itemLocationID_, OracleDbType.Varchar2, 100))
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return False
        maxhold = CInt(dt.Rows(0)("maxhold"))
        Return True
    End Function

End Class
