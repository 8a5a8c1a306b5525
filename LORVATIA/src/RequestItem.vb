' Fetches the request rows for one item from LIB_CIRITEMREQUEST, split into requests not yet
' informed (no InformDate, requestflag 0) and informed ones (InformDate set, requestflag 1). Both
' shared functions return Nothing when the query throws, so callers must test for Nothing as well
' as for zero rows.
Imports Oracle.ManagedDataAccess.Client

Public Class RequestItem
    Public Shared Function GetCurrentItemRequest(ByVal ItemID As String) As DataTable
        Dim StrSql As String
        GetCurrentItemRequest = New DataTable
        StrSql = "select  *  from LIB_CIRITEMREQUEST"
        StrSql = StrSql & " where(ItemID= :itemid)"
        StrSql = StrSql & " And(InformDate is Null)"
        StrSql = StrSql & " and( requestflag = 0 )"
        ' Sorting on date, then time, puts the latest request at row 0.
        StrSql = StrSql & " Order by RequestDate desc,RequestTime desc"
        Try
            Dim db As New db
            Return db.GetDatatable(StrSql, New SQLParam(":itemid", ItemID, OracleDbType.Varchar2, 100))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function GetCurrentInformedItemRequest(ByVal ItemID As String) As DataTable
        Dim StrSql As String
        GetCurrentInformedItemRequest = New DataTable
        StrSql = "select  *  from LIB_CIRITEMREQUEST"
        StrSql = StrSql & " where(ItemID= :itemid)"
        StrSql = StrSql & " And(InformDate is not Null)"
        StrSql = StrSql & " And( requestflag = 1 )"
        StrSql = StrSql & "  Order by RequestDate desc,RequestTime desc"
        Try
            Dim db As New db
            Return db.GetDatatable(StrSql, New SQLParam(":itemid", ItemID, OracleDbType.Varchar2, 100))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
