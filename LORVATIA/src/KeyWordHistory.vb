''' <summary>
''' Records each catalogue search term in LIB_KEYWORDHISTORY, stamped with the database server's
''' date in the Thai Buddhist calendar and its time.
''' </summary>
Public Class KeyWordHistory

    ''' <summary>
    ''' Logs one searched term with its field and source ("1" = OPAC) in LIB_KEYWORDHISTORY.
    ''' </summary>
    Public Sub AddKeyWord(ByVal Ntt As String, ByVal Ntk As String, ByVal source As String)
        Dim _db As New db
        Dim strSQL As String = "insert into lib_keywordhistory(khid, keyword, keyfield, source, searchdate, searchtime)"
        strSQL &= " values(lib_keywordhistory_seq.nextval, :keyword, :keyfield, :source, :searchdate, :searchtime)"
        ' The date and the time come from two separate server queries. A failed insert is only
        ' logged, so the caller never sees it.
        _db.Execute(strSQL, New SQLParam() {
            New SQLParam(":keyword", Ntt, OracleDbType.Varchar2, 4000),
            New SQLParam(":keyfield", Ntk, OracleDbType.Varchar2, 100),
            New SQLParam(":source", source, OracleDbType.Varchar2, 100),
            New SQLParam(":searchdate", GetServerDateTime("yyyyMMdd", True), OracleDbType.Varchar2, 100),
            New SQLParam(":searchtime", GetServerTime(), OracleDbType.Varchar2, 100)
        })
        If _db.ErrorMsg <> "" Then _log.Log("AddKeyWord: " & _db.ErrorMsg)
    End Sub

End Class
