' Supports a member's handling of changes to a delivery request, plus lookups used around that
' step. It lists a request's items and its history, decides which request and delivery types are
' available, and lets the member accept or reject a proposed change. Every method builds its SQL
' in the shared strSQL field and reports failure through the shared Errmsg_ field, so callers
' should read Errmsg_ after each call. The two change methods run all their steps in one
' transaction. They commit only when Errmsg_ is still empty at the EndTransaction label, and
' otherwise they roll back.
Imports LORVATIA.Database
Imports OracleDB = Oracle.ManagedDataAccess.Client

Partial Public Class NDocumentDelivery

    ''' <summary>
    ''' Resolves the request code to a request id with getRequestId, then returns one row per item
    ''' of that request. If the query fails or throws, the table stays empty and the message is kept
    ''' in Errmsg_.
    ''' </summary>
    Friend Function GetItemListByRequestCode(requestCode As String) As DataTable
        Dim dt As New DataTable
        Dim requestId As String = getRequestId(requestCode)
        Try
            Dim db As New DB
            strSQL = " select t.ddreqtype, barcode"
            ' The cover URL is built from the bookcoverurl parameter plus the numeric part of
            ' bibid, used twice. For example, bibid 'b00123' with base X gives
            ' 'X/123/123-fc-t.gif', because to_number drops the leading zeros.
            strSQL &= " ,(select value from lib_parameter where lower(key) = 'bookcoverurl' ) || '/'  || "
            strSQL &= " to_number(REPLACE(i.bibid,'b','')) || '/' || to_number(REPLACE(i.bibid,'b','')) || '-fc-t.gif'  url "
            ' For rows with an item, the call number gets the unit and copy appended. A unit that
            ' starts with a letter is added as '/v.2', while any other non-empty unit is added as
            ' '/Unit 2'. A copy of 0 adds nothing. So callno 'QA76' with unit '2' and copy 1 gives
            ' 'QA76/Unit 2/Copy 1'. Rows with no itemid show jmarcid and the journal-filter title
            ' instead.
            strSQL &= " ,case when r.itemid is not null then i.callno || decode(length(trim(i.unit)), null, '', decode(regexp_instr(trim(i.unit), '[[:alpha:]]'), 1, '/'|| trim(i.unit), '/Unit '||trim(i.unit))) ||decode(i.copy, 0, '', '/Copy '||trim(i.copy)) "
            strSQL &= " else r.jmarcid end as callnoshow,"
            ' r.* comes after the computed columns, so every lib_nddreqitem column follows
            ' callnoshow, title and ACTDETAIL in the result.
            strSQL &= " case when r.itemid is null then j.title else f.title end as title, P.ACTDETAIL, r.* from lib_nddreqitem r"
            strSQL &= " left join lib_item i on r.itemid = i.itemid "
            strSQL &= " left join lib_bibinfo f on f.bibid= i.bibid "
            strSQL &= " left join lib_nddrequesttype t on t.ddreqtypeid = R.DDREQTYPEID"
            strSQL &= " left join lib_srljfilter j on j.jmarcid = r.jmarcid "
            strSQL &= " left join lib_nddprocess p on R.RDCURRENTPROCESS = P.PROCESSID "
            strSQL &= " where r.requestid = :requestid"
            dt = db.GetDatatable(strSQL, New SQLParam() {
                 New SQLParam(":requestid", requestId, OracleDB.OracleDbType.Varchar2, 100)
             })
            ' Database errors are read from db.ErrorMsg and copied to Errmsg_, but whatever table
            ' came back is still returned.
            If db.ErrorMsg <> "" Then
                Errmsg_ = db.ErrorMsg
            End If
        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns a request's history rows, with the condition action and process text joined in. Each
    ''' row also gets an iconflag that groups process ids.
    ''' </summary>
    Friend Function GetNDDTracking(requestid As String) As DataTable
        Dim dt As New DataTable
        Try
            Dim db As New DB
            strSQL = " select h.*,c.action, p.reqprocess,p.remarkstatus, "
            ' The grouping is 5 and 6 to 1, 2 and 3 to 2, and 7, 8 and 10 to 3. Everything else
            ' gets 0, including history rows whose condition has no matching process (a null id
            ' falls to the else branch).
            strSQL &= " case when p.reqprocessid in (5,6) then 1"
            strSQL &= " when p.reqprocessid in (2,3) then 2"
            strSQL &= " when p.reqprocessid in (7,8,10) then 3 "
            strSQL &= " else 0 end as iconflag "
            strSQL &= " from lib_nddreqhistory h"
            strSQL &= " left join lib_nddreqcondition c on h.condid = c.condid"
            strSQL &= " left join lib_nddreqprocess p on c.reqprocessid= p.reqprocessid"
            strSQL &= " where requestid = :requestid"
            ' The newest entry comes first, sorted by date and then by time within the same date.
            strSQL &= " order by hisdate desc, h.histime desc"

            dt = db.GetDatatable(strSQL, New SQLParam() {
                                     New SQLParam(":requestid", requestid, OracleDB.OracleDbType.Varchar2, 100)
                                    })

            If db.ErrorMsg <> "" Then
                Errmsg_ = db.ErrorMsg
            End If
        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Accepts the pending change for a request as the member. It returns True only when every step
    ''' succeeded and the transaction was committed. A guard failure, a database error or an
    ''' exception all give False.
    ''' </summary>
    Friend Function MemberApproveChange(id As String) As Boolean
        Dim inTrans As Boolean = False
        Dim db As New Database.DbConnection
        Try
            ' This must be cleared first. The EndTransaction label decides between commit and
            ' rollback only by this field, so a message left from an earlier call would force a
            ' rollback.
            Errmsg_ = ""
            db.TransactionStart()
            strSQL = "select userid from lib_nddrequest where requestid = :requestid and rqcurrentprocess=5"
            Dim uId = db.GetResult(strSQL, New Database.SQLParams() {New Database.SQLParams(":requestid", id, OracleDB.OracleDbType.Varchar2, 100)})
            ' An empty userid result is treated as the request not being at process 5. The method
            ' then skips to a rollback without touching any item.
            If (uId = "") Then
                Errmsg_ = "current process not accept for member approve change"
                GoTo EndTransaction
            End If
            ' Items at process 3 or 5 are loaded once. Inside the loop, each update repeats its
            ' own process condition, so at most one of the two updates changes a given item. An
            ' item at 5 goes to 12, and an item at 3 with changeflag 1 has its flags reset. An
            ' item at 3 with changeflag 0 is left as is but still gets a history row.
            strSQL = "select * from lib_nddreqitem where requestid = :requestid and rdcurrentprocess in (3,5) "
            Dim dtItems = db.GetRows(strSQL, New Database.SQLParams() {New Database.SQLParams(":requestid", id, OracleDB.OracleDbType.Varchar2, 100)})
            If db.getError <> "" Then
                Errmsg_ = db.getError
                If Errmsg_ <> "" Then GoTo EndTransaction
            End If
            For Each item As DataRow In dtItems.Rows
                'ผู้ใช้กดยืนยันการเปลี่ยนแปลง (rdcurrentprocess = 5)
                'ใ้ห้สถานะเป็น ยกเลิกจากผู้ใช้ (rdcurrentprocess = 12)
                strSQL = "update lib_nddreqitem set rdcurrentprocess = 12, changeflag =0 where rditemid = :rditemid and rdcurrentprocess = 5"
                db.Execute(strSQL, New Database.SQLParams() {New Database.SQLParams(":rditemid", item("rditemid").ToString, OracleDB.OracleDbType.Varchar2, 100)})
                If db.getError <> "" Then
                    Errmsg_ = db.getError
                    If Errmsg_ <> "" Then GoTo EndTransaction
                End If
                'ผู้ใช้กดยืนยันการเปลี่ยนแปลง (3,5)
                'ยกเลิก flag แจ้งแก้ไขข้อมูล
                strSQL = "update lib_nddreqitem set changeflag =0,rdstatus = 0 where rditemid = :rditemid and rdcurrentprocess = 3 and changeflag =1 "
                db.Execute(strSQL, New Database.SQLParams() {New Database.SQLParams(":rditemid", item("rditemid").ToString, OracleDB.OracleDbType.Varchar2, 100)})
                If db.getError <> "" Then
                    Errmsg_ = db.getError
                    If Errmsg_ <> "" Then GoTo EndTransaction
                End If
                'insert lib_ndditemhistory
                strSQL = "insert into lib_ndditemhistory (userflag, actid, rditemid, actpersonid)"
                strSQL &= " values(2, 6, :rditemid, :userid)"
                ' An item history row with userflag 2 and actid 6 is written for every loaded
                ' item, whether or not either update changed it. The acting person is the
                ' request's own user read by the guard.
                db.Execute(strSQL, New Database.SQLParams() {New Database.SQLParams(":rditemid", item("rditemid").ToString, OracleDB.OracleDbType.Varchar2, 100),
                                                             New Database.SQLParams(":userid", uId, OracleDB.OracleDbType.Varchar2, 100)
                                                            })
                If db.getError <> "" Then
                    Errmsg_ = db.getError
                    If Errmsg_ <> "" Then GoTo EndTransaction
                End If

            Next
            'insert  lib_nddreqhistory
            strSQL = " insert into lib_nddreqhistory (userflag, requestid, actpersonid, condid)"
            strSQL &= " values(2, :requestid,:userid, 7)"
            ' One request-level history row with condid 7 is written after all items are handled.
            db.Execute(strSQL, New Database.SQLParams() {New Database.SQLParams(":requestid", id, OracleDB.OracleDbType.Varchar2, 100),
                                                         New Database.SQLParams(":userid", uId, OracleDB.OracleDbType.Varchar2, 100)
                                                        })
            If db.getError <> "" Then
                Errmsg_ = db.getError
                If Errmsg_ <> "" Then GoTo EndTransaction
            End If
            'update lib_request
            strSQL = " update lib_nddrequest set rqcurrentprocess = 4 ,changeflag =0 where requestid = :requestid And rqcurrentprocess = 5"
            db.Execute(strSQL, New Database.SQLParams() {New Database.SQLParams(":requestid", id, OracleDB.OracleDbType.Varchar2, 100)})
            If db.getError <> "" Then
                Errmsg_ = db.getError
                If Errmsg_ <> "" Then GoTo EndTransaction
            End If

' Every error path jumps here. Commit happens only with an empty Errmsg_, and inTrans records
' whether it did.
EndTransaction:
            If Errmsg_ = "" Then
                db.TransactionCommit()
                inTrans = True
            Else
                db.TransactionRollback()
                inTrans = False
            End If
        Catch ex As Exception
            Errmsg_ = ex.Message
        Finally
            ' Runs on commit, on rollback and after an exception, so the connection is released in
            ' each case.
            db.CloseConn(Nothing)
        End Try
        Return inTrans
    End Function


    ''' <summary>
    ''' Rejects the pending change for a request as the member. It uses the same guard as the
    ''' approve path (the request must be at process 5). It then resets items according to their
    ''' current process, writes history, frees reserved physical items and sends the request back to
    ''' process 2.
    ''' </summary>
    Friend Function MemberRejectChange(id As String) As Boolean
        Dim inTrans As Boolean = False
        Dim db As New Database.DbConnection
        Try
            Errmsg_ = ""
            db.TransactionStart()
            strSQL = "select userid from lib_nddrequest where requestid = :requestid and rqcurrentprocess=5"
            Dim uId = db.GetResult(strSQL, New Database.SQLParams() {New Database.SQLParams(":requestid", id, OracleDB.OracleDbType.Varchar2, 100)})
            If (uId = "") Then
                Errmsg_ = "current process not accept for member approve change"
                GoTo EndTransaction
            End If
            ' Loads items at processes 1, 3, 4 and 5. Items at any other process are not touched
            ' and get no history row.
            strSQL = "select * from lib_nddreqitem where requestid = :requestid and rdcurrentprocess in (1,4,5,3) "
            Dim dtItems = db.GetRows(strSQL, New Database.SQLParams() {New Database.SQLParams(":requestid", id, OracleDB.OracleDbType.Varchar2, 100)})
            If db.getError <> "" Then
                Errmsg_ = db.getError
                If Errmsg_ <> "" Then GoTo EndTransaction
            End If
            For Each item As DataRow In dtItems.Rows
                'ผู้ใช้กดปฎิเสธ (rdcurrentprocess = 1,4)
                'ใ้ห้สถานะเปันสถานะนัดหมายแจ้ง
                Select Case item("rdcurrentprocess").ToString
                    Case "1", "4"
                        strSQL = "update lib_nddreqitem set rdcurrentprocess = 2, changeflag = 1 , rdstatus =0 where rditemid = :rditemid and rdcurrentprocess in (1,4)"
                        db.Execute(strSQL, New Database.SQLParams() {New Database.SQLParams(":rditemid", item("rditemid").ToString, OracleDB.OracleDbType.Varchar2, 100)})
                        If db.getError <> "" Then
                            Errmsg_ = db.getError
                            If Errmsg_ <> "" Then GoTo EndTransaction
                        End If
                    Case "5"
                        'ผู้ใช้กดปฎิเสธ(rdcurrentprocess = 5)
                        'ใ้ห้กลับไปเป็นสถานะ แจ้งแก้ไข rdcurrentprocess = 2
                        strSQL = "update lib_nddreqitem set rdcurrentprocess = 2, rdstatus =0 where rditemid = :rditemid and rdcurrentprocess = 5"
                        db.Execute(strSQL, New Database.SQLParams() {New Database.SQLParams(":rditemid", item("rditemid").ToString, OracleDB.OracleDbType.Varchar2, 100)})
                        If db.getError <> "" Then
                            Errmsg_ = db.getError
                            If Errmsg_ <> "" Then GoTo EndTransaction
                        End If
                    Case "3"
                        strSQL = "update lib_nddreqitem set rdstatus = 0 where rditemid = :rditemid and rdcurrentprocess = 3 and changeflag =1 "
                        db.Execute(strSQL, New Database.SQLParams() {New Database.SQLParams(":rditemid", item("rditemid").ToString, OracleDB.OracleDbType.Varchar2, 100)})
                        If db.getError <> "" Then
                            Errmsg_ = db.getError
                            If Errmsg_ <> "" Then GoTo EndTransaction
                        End If
                End Select
                'insert lib_ndditemhistory
                strSQL = "insert into lib_ndditemhistory (userflag, actid, rditemid, actpersonid)"
                strSQL &= " values(2, 2, :rditemid, :userid)"
                ' Item history here uses actid 2, one row per loaded item, with the request's user
                ' as the acting person.
                db.Execute(strSQL, New Database.SQLParams() {New Database.SQLParams(":rditemid", item("rditemid").ToString, OracleDB.OracleDbType.Varchar2, 100),
                                                             New Database.SQLParams(":userid", uId, OracleDB.OracleDbType.Varchar2, 100)
                                                            })
                If db.getError <> "" Then
                    Errmsg_ = db.getError
                    If Errmsg_ <> "" Then GoTo EndTransaction
                End If
                'update lib_item 
                If item("itemid").ToString <> "" Then
                    strSQL = "update lib_item set itemstatusid = 1"
                    strSQL &= " where itemid = :itemid and itemstatusid = 27"
                    db.Execute(strSQL, New Database.SQLParams() {New Database.SQLParams(":itemid", item("itemid").ToString, OracleDB.OracleDbType.Varchar2, 100)})
                    If db.getError <> "" Then
                        Errmsg_ = db.getError
                        If Errmsg_ <> "" Then GoTo EndTransaction
                    End If
                End If
            Next
            'insert  lib_nddreqhistory
            strSQL = " insert into lib_nddreqhistory (userflag, requestid, actpersonid, condid)"
            strSQL &= " values(2, :requestid,:userid, 4)"
            ' The request-level history for a rejection uses condid 4.
            db.Execute(strSQL, New Database.SQLParams() {New Database.SQLParams(":requestid", id, OracleDB.OracleDbType.Varchar2, 100),
                                                         New Database.SQLParams(":userid", uId, OracleDB.OracleDbType.Varchar2, 100)
                                                        })
            If db.getError <> "" Then
                Errmsg_ = db.getError
                If Errmsg_ <> "" Then GoTo EndTransaction
            End If
            'update lib_request
            strSQL = " update lib_nddrequest set rqcurrentprocess = 2,requeststatus= 1 where requestid = :requestid "
            db.Execute(strSQL, New Database.SQLParams() {New Database.SQLParams(":requestid", id, OracleDB.OracleDbType.Varchar2, 100)})
            If db.getError <> "" Then
                Errmsg_ = db.getError
                If Errmsg_ <> "" Then GoTo EndTransaction
            End If
' Same commit or rollback decision as the approve path. True is returned only after a commit.
EndTransaction:
            If Errmsg_ = "" Then
                db.TransactionCommit()
                inTrans = True
            Else
                db.TransactionRollback()
                inTrans = False
            End If
        Catch ex As Exception
            Errmsg_ = ex.Message
        Finally
            db.CloseConn(Nothing)
        End Try
        Return inTrans
    End Function

    ''' <summary>
    ''' For one item, returns whether real-item, copy and file requests are allowed. Each flag is 1
    ''' only when both the item's class row and its collection row have that flag at 1.
    ''' </summary>
    Friend Function GetRequestTypeRequestAllow(itemid As String) As DataTable
        Dim dt As New DataTable
        Try
            ' A missing class or collection row leaves its flag null through the left join, so the
            ' result is 0. For example, class copyflag 1 with collection copyflag 0 gives copyflag
            ' 0. An unknown itemid returns no rows at all.
            strSQL = "select  i.itemclassid, i.collectionid, case when nc.realitemflag = 1 and ic.realitemflag = 1 then 1 else 0 end as realitemflag,"
            strSQL &= " case when nc.copyflag = 1 and ic.copyflag = 1 then 1 else 0 end as copyflag,"
            strSQL &= " case when nc.fileflag = 1 and ic.fileflag = 1 then 1 else 0 end as fileflag"

            strSQL &= " from lib_item i "
            strSQL &= " left join lib_ndditemclass ic on i.itemclassid = ic.itemclassid"
            strSQL &= " left join lib_nddcollection nc on i.collectionid = nc.collectionid"
            strSQL &= " where i.itemid = :itemid"

            Dim db As New DB
            dt = db.GetDatatable(strSQL, New SQLParam() {
                                     New SQLParam(":itemid", itemid, OracleDB.OracleDbType.Varchar2, 100)
                                    })
            If db.ErrorMsg <> "" Then
                Errmsg_ = db.ErrorMsg
            End If

        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Builds a single-row table of request-type flags for the case with no physical item.
    ''' realitemflag is always "0". copyflag and fileflag are "1" only when request type 2 or 3
    ''' respectively has a row with statusid 1.
    ''' </summary>
    Friend Function GetrequestTypeRequestAllowJ() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("realitemflag")
        dt.Columns.Add("copyflag")
        dt.Columns.Add("fileflag")
        Dim dtcheck As New Data.DataTable
        Try
            Dim copydel As String = "0"
            Dim filedel As String = "0"
            strSQL = " select * from lib_nddrequesttype where ddreqtypeid = 2 and statusid = 1 "
            Dim db As New Database.DbConnection
            dtcheck = db.GetRows(strSQL, New Database.SQLParams() {})
            ' An error is stored but the method carries on. The second query still runs and the
            ' row is still added, so a flag whose query failed or found nothing keeps its default
            ' "0".
            If db.getError <> "" Then
                Errmsg_ = db.getError
            End If
            If Not IsNothing(dtcheck) Then
                If dtcheck.Rows.Count > 0 Then
                    copydel = "1"
                End If
            End If
            strSQL = " select * from lib_nddrequesttype where ddreqtypeid = 3 and statusid = 1 "
            dtcheck = db.GetRows(strSQL, New Database.SQLParams() {})
            If db.getError <> "" Then
                Errmsg_ = db.getError
            End If
            If Not IsNothing(dtcheck) Then
                If dtcheck.Rows.Count > 0 Then
                    filedel = "1"
                End If
            End If
            ' The value order matches the column order added above: realitemflag, copyflag,
            ' fileflag.
            dt.Rows.Add(New Object() {"0", copydel, filedel})
            db.CloseConn(Nothing)

        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns, for each given location, whether home, point and file delivery are open. A location
    ''' flag is only kept when the matching global delivery type is also open. If the global status
    ''' query fails, the method returns Nothing instead of a table.
    ''' </summary>
    Friend Function GetNDDTypeOpen(locationid As List(Of String)) As DataTable
        Dim dt As New DataTable
        Try
            Dim homedel As String = "0"
            Dim filedel As String = "0"
            Dim pointdel As String = "0"
            strSQL = " select  ddtypeid, statusid from lib_nddtype"
            Dim db As New DB
            Dim dtStatus = db.GetDatatable(strSQL, New SQLParam() {})
            If db.ErrorMsg <> "" Then
                Errmsg_ = db.ErrorMsg
                Return Nothing
            End If
            ' ddtypeid 1 maps to file, 2 to point and 3 to home. A type with no row keeps its
            ' default "0" and is therefore treated as closed for every location.
            For Each row As DataRow In dtStatus.Rows
                Select Case row("ddtypeid").ToString
                    Case "1"
                        filedel = row("statusid").ToString
                    Case "2"
                        pointdel = row("statusid").ToString
                    Case "3"
                        homedel = row("statusid").ToString
                    Case Else
                        Continue For
                End Select
            Next
            ' The global statuses are passed as bind values and compared with '0' in SQL. Any
            ' other value, such as '1', lets the location's own flag through.
            Dim sqlParams As New List(Of SQLParam) From {
                                     New SQLParam(":homeflag", homedel, OracleDB.OracleDbType.Varchar2, 100),
                                        New SQLParam(":pointflag", pointdel, OracleDB.OracleDbType.Varchar2, 100),
                                        New SQLParam(":fileflag", filedel, OracleDB.OracleDbType.Varchar2, 100)
                                    }
            Dim locationNames As New List(Of String)
            ' Creates one bind name per location, so the IN list holds only generated names and
            ' never the ids themselves. Two ids give "in (:loc0,:loc1)" with the values bound
            ' separately.
            For idx As Integer = 0 To locationid.Count - 1
                locationNames.Add(":loc" & idx)
                sqlParams.Add(New SQLParam(":loc" & idx, locationid(idx), OracleDB.OracleDbType.Varchar2, 100))
            Next
            strSQL = " select v.locationid,locationname"
            strSQL &= " ,case :homeflag  when '0' then 0 else homedelflag end as homedelflag"
            ' Point delivery also needs at least one linked point. The subquery counts linked
            ' points only for locations whose pointdelflag is '1', and a location with no count
            ' gets 0. For example, a flag of 1 with 3 linked points returns the location's flag,
            ' while 0 linked points returns 0.
            strSQL &= " ,case when :pointflag = '0' then 0 when nvl(a.cnpoint,0) = 0 then 0 else pointdelflag end as pointdelflag "
            strSQL &= " ,case :fileflag  when '0' then 0 else filedelflag end as filedelflag  "
            strSQL &= " from ("
            strSQL &= " select n.locationid,l.locationinitial locationname,homedelflag,pointdelflag ,filedelflag  "
            strSQL &= " from lib_nddlocation n left join lib_location l on n.locationid = l.locationid"
            strSQL &= " where n.locationid in (" & String.Join(",", locationNames) & ")"
            strSQL &= " ) v  left join ("
            strSQL &= " select l.locationid,count(*) cnpoint from lib_nddpoint p "
            strSQL &= " left join lib_nddpointlink pl on p.pointid = pl.pointid"
            strSQL &= " left join lib_nddlocation l on l.locationid = pl.locationid"
            strSQL &= " where l.pointdelflag = '1' "
            strSQL &= " group by l.locationid )"
            strSQL &= " a on v.locationid = a.locationid"
            ' The global-status parameters come first in the array, followed by the :locN
            ' parameters in the same order as the ids in locationid.
            dt = db.GetDatatable(strSQL, sqlParams.ToArray())
            If db.ErrorMsg <> "" Then
                Errmsg_ = db.ErrorMsg
            End If
        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try
        Return dt
    End Function


End Class
