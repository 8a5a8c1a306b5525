' Checks whether a DD location is open by reading its status row, and records a DD request in one
' transaction: it inserts a request row with status "0", then sets the item's status to 27.
' IsDDLocationOpened is shared and queries through its own db object. AddDD opens a DbConnection
' and runs both statements on it. It commits only when no error was collected, so the request row
' and the item update are kept or discarded together.
Imports Oracle.ManagedDataAccess.Client
Public Class DDRequest
    Public ThrowMessage As String = ""


    Public Shared Function IsDDLocationOpened(ByVal ddlocationid As String) As Boolean

        ' Starts as True, and only a missing row or a status of "0" turns it False, so any other
        ' status value, even an empty one, counts as open; for example, status "1" returns True.
        Dim bRet As Boolean = True
        Dim sql As String = ""
        sql = " select ddlocationid, ddlocationstatus " & _
                " from lib_ddlocation where ddlocationid = :ddlocationid"


        Dim objdt As New DataTable
        Try
            Dim db As New db()
            objdt = db.GetDatatable(sql, New SQLParam() {
                                    New SQLParam(":ddlocationid", ddlocationid, OracleDbType.Varchar2, 100)
                                    })
        Catch ex As Exception
            ' A failed query is treated like a missing location, so the caller gets False instead
            ' of an exception.
            objdt = Nothing
        End Try


        If objdt Is Nothing OrElse objdt.Rows.Count <= 0 Then
            '  ไม่พบข้อมูล DD Location
            bRet = False
        Else
            ' Only the first returned row is examined.
            If objdt.Rows(0)("ddlocationstatus").ToString = "0" Then
                '  DD Location ยังไม่เปิด (ถูกปิดแล้ว)
                bRet = False
            End If
        End If


        Return bRet
    End Function


    Friend Function AddDD(objDDrequest As GlobalVar.sDDRequest) As Boolean
        Dim bRet As Boolean = False
        ' The server date-time string is split at the space: part 0 becomes ddreqdate and part 1
        ' becomes ddreqtime, both stored as text.
        Dim sysdate() As String = GlobalVar.GetServerDateTime("yyyyMMdd hh24miss", True).Split(" "c)

        Dim sql As String = ""


        Dim Errtext As String = ""
        Dim conn As New LORVATIA.Database.DbConnection()
        ' The transaction starts before the Try so that the commit or rollback after EndSub covers
        ' both statements.
        conn.TransactionStart()
        Try
            sql = "insert into lib_ddrequest (userid,itemid,ddreqdate,ddreqtime,ddlocationid,ddreqstatus) "
            sql &= " values (:userid,:itemid,:ddreqdate,:ddreqtime,:ddlocationid,:ddreqstatus)"

            conn.TransExecute(sql, New LORVATIA.Database.SQLParams() {
                        New LORVATIA.Database.SQLParams(":userid", objDDrequest.userid, OracleDbType.Varchar2, 100),
                        New LORVATIA.Database.SQLParams(":itemid", objDDrequest.itemid, OracleDbType.Varchar2, 100),
                        New LORVATIA.Database.SQLParams(":ddreqdate", sysdate(0), OracleDbType.Varchar2, 100),
                        New LORVATIA.Database.SQLParams(":ddreqtime", sysdate(1), OracleDbType.Varchar2, 100),
                        New LORVATIA.Database.SQLParams(":ddlocationid", objDDrequest.DDLOCID, OracleDbType.Varchar2, 100),
                        New LORVATIA.Database.SQLParams(":ddreqstatus", "0", OracleDbType.Varchar2, 100)
                    })
            ' Statement errors are read back from the connection rather than raised, so they are
            ' checked after each call.
            Errtext = conn.getError

            If Errtext <> "" Then
                ' Skips the item update, so the inserted request is rolled back and the item
                ' status stays unchanged.
                GoTo EndSub
            End If

            sql = "update lib_item set itemstatusid = 27 "
            sql &= " where itemid = :itemid "
            conn.TransExecute(sql, New LORVATIA.Database.SQLParams() {
                                            New LORVATIA.Database.SQLParams(":itemid", objDDrequest.itemid, OracleDbType.Varchar2, 100)
                                        })

            Errtext = conn.getError
            If Errtext <> "" Then
            End If

        Catch ex As Exception
            bRet = False
            ' The exception message makes Errtext non-empty, which forces the rollback below.
            Errtext = ex.Message
        End Try
EndSub:

        ' Commit or rollback is decided only by Errtext, the error read from the connection after
        ' each statement or the message of an exception.
        If (Errtext = "") Then
            conn.TransactionCommit()
            bRet = True
        Else
            conn.TransactionRollback()
            bRet = False
        End If
        Return bRet

    End Function

End Class
