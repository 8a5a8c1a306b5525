''' <summary>
''' A patron's holds on items, rows of lib_ciritemrequest. A pending hold has requestflag 0, an
''' informed one requestflag 1.
''' </summary>
Public Class Hold

    Private patron_ As CirPatron
    ''' <summary>
    ''' PrepareHoldItem sets userid_ and itemid_, and HoldItem inserts them. PrepareHoldItem must
    ''' therefore run first on the same instance; otherwise HoldItem inserts empty strings.
    ''' </summary>
    Private userid_ As String = ""
    Private itemid_ As String = ""
    ''' <summary>
    ''' Holds the reason for the last failure. Every reason set here begins with a space. It is
    ''' never cleared on success, so it keeps the last failure until ThrowMessage reads it.
    ''' </summary>
    Private message_ As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal patron As CirPatron)
        patron_ = patron
    End Sub

    ''' <summary>
    ''' True when the patron may hold the item: no hold of his on it yet, not on loan to him, and
    ''' fewer holds on items of its class than the policy's maxhold.
    ''' </summary>
    Public Function PrepareHoldItem(ByVal userid As String, ByVal itemid As String, ByVal policy As HoldPolicy) As Boolean
        ' The ids are stored before any check, so they stay set even when a check refuses the
        ' hold.
        userid_ = userid
        itemid_ = itemid
        Dim strSQL As String
        Dim db As New db

        ' Flags 0 (pending) and 1 (informed) both count, so any open hold of this patron on the
        ' item refuses a second one.
        strSQL = "select count(*) from lib_ciritemrequest where itemid = :itemid and userid = :userid and requestflag in (0,1)"
        If db.ExecuteScalar(strSQL, New SQLParam(":itemid", itemid, OracleDbType.Varchar2, 100), New SQLParam(":userid", userid, OracleDbType.Varchar2, 100)) > 0 Then
            message_ = " เนื่องจากจองทรัพยากรรายการนี้ไว้แล้ว"
            Return False
        End If

        ' A loan is still open while returndate is null.
        strSQL = "select count(*) from lib_circulation where itemid = :itemid and userid = :userid and returndate is null"
        If db.ExecuteScalar(strSQL, New SQLParam(":itemid", itemid, OracleDbType.Varchar2, 100), New SQLParam(":userid", userid, OracleDbType.Varchar2, 100)) > 0 Then
            message_ = " เนื่องจากยืมทรัพยากรรายการนี้อยู่แล้ว"
            Return False
        End If

        ' Counts this patron's open holds on every item of the same item class as the requested
        ' item; the subquery finds that class.
        strSQL = "select count(*) from lib_ciritemrequest r join lib_item i on r.itemid = i.itemid"
        strSQL &= " where r.userid = :userid and r.requestflag in (0,1)"
        strSQL &= " and i.itemclassid = (select itemclassid from lib_item where itemid = :itemid)"
        Dim cnt As Integer = db.ExecuteScalar(strSQL, New SQLParam(":userid", userid, OracleDbType.Varchar2, 100), New SQLParam(":itemid", itemid, OracleDbType.Varchar2, 100))
        ' Only this third count checks ErrorMsg; a failed query makes the database message the
        ' reason.
        If db.ErrorMsg <> "" Then
            message_ = " " & db.ErrorMsg
            Return False
        End If
        ' With maxhold 3, a patron who already holds 3 items of the class is refused (3 >= 3), and
        ' one with 2 may take a third. A maxhold of 0, the field's starting value, refuses every
        ' hold.
        If cnt >= policy.maxhold Then
            message_ = String.Format(" เนื่องจากจองทรัพยากรประเภทนี้ครบ {0} รายการแล้ว", policy.maxhold)
            Return False
        End If
        Return True
    End Function

    Public Function HoldItem(ByVal note As String) As Boolean
        Dim strSQL As String
        strSQL = "insert into lib_ciritemrequest (requestid, itemid, userid, requestflag, requestdate, requesttime, requestnote)"
        ' The request number comes from the sequence. The new hold starts pending (flag 0). Date
        ' and time come from the database clock: yyyymmdd in the Thai Buddhist calendar, and
        ' hh24miss.
        strSQL &= " values (lib_ciritemrequest_seq.nextval, :itemid, :userid, 0, to_char(sysdate, 'yyyymmdd', 'NLS_CALENDAR=''THAI BUDDHA'''), to_char(sysdate, 'hh24miss'), :requestnote)"
        Dim db As New db
        If Not db.Execute(strSQL, New SQLParam(":itemid", itemid_, OracleDbType.Varchar2, 100),
                          New SQLParam(":userid", userid_, OracleDbType.Varchar2, 100),
                          New SQLParam(":requestnote", note, OracleDbType.Varchar2, 4000)) Then
            message_ = " " & db.ErrorMsg
            _log.Log("HoldItem: " & db.ErrorMsg)
            Return False
        End If
        Return True
    End Function

    Public Function ThrowMessage() As String
        Return message_
    End Function

    ''' <summary>
    ''' Removes the hold; "true" when done, otherwise the reason.
    ''' </summary>
    Public Function CancelItemHold(ByVal holdid As String) As String
        Dim db As New db
        ' A missing request gives a Thai not-found reason instead of a delete that touches
        ' nothing. If the count query itself failed, its error text is returned instead.
        If db.ExecuteScalar("select count(*) from lib_ciritemrequest where requestid = :requestid", New SQLParam(":requestid", holdid, OracleDbType.Varchar2, 100)) = 0 Then
            Return If(db.ErrorMsg <> "", db.ErrorMsg, "ไม่พบรายการจอง")
        End If
        If Not db.Execute("delete from lib_ciritemrequest where requestid = :requestid", New SQLParam(":requestid", holdid, OracleDbType.Varchar2, 100)) Then
            Return db.ErrorMsg
        End If
        ' Success is the literal string "true", so callers tell it apart from any reason text.
        Return "true"
    End Function

End Class
