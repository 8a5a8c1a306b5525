Imports Oracle.ManagedDataAccess.Client   '## OracleClient
Imports Oracle.ManagedDataAccess.Types    '## OracleClient

Public Class ItemBringout
    Private strSQL As String
    ''' <summary>
    ''' Checkout
    ''' </summary>
    Public Function Bringout(Barcode As String, gate As String) As String
        ' The result is a status string, not a Boolean: it stays "true" unless the query reports
        ' an error or throws, and then becomes "Save error".
        Bringout = "true"
        ' The format holds one space, so Split yields two parts: index 0 is the date as yyyyMMdd
        ' and index 1 is the time as hh24miss.
        Dim datetime() As String = GetServerDateTime("yyyyMMdd hh24miss", True).Split(" ")
        strSQL = "insert into lib_itembringout(barcode,itembringoutdate,itembringouttime,gate)"
        strSQL &= " values(:barcode, :bringoutdate,:bringouttime, :gate)"
        Try
            Dim _db As New db
            _db.Execute(strSQL, New SQLParam() {
                New SQLParam(":barcode", Barcode, OracleDbType.Varchar2, 100),
                New SQLParam(":bringoutdate", datetime(0), OracleDbType.Varchar2, 100),
                New SQLParam(":bringouttime", datetime(1), OracleDbType.Varchar2, 100),
                New SQLParam(":gate", gate, OracleDbType.Varchar2, 100)
            })
            ' A failed insert can be reported through ErrorMsg without an exception, so both this
            ' check and the Catch map to the same result.
            If _db.ErrorMsg <> "" Then
                Bringout = "Save error"
            End If
        Catch ex As Exception
            Bringout = "Save error"
        End Try
    End Function

End Class
