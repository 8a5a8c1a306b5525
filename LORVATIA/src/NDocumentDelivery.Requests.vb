' Creates delivery requests from a user's basket rows and reads them back. AddRequest checks the
' user and the input, then groups the chosen basket rows by format group and location. Inside one
' transaction it writes one request for each group, with its items and history rows, marks the
' items and basket rows as taken, and returns the new request ids. The Get functions read
' requests, request details and request items as DataTables. Every method reports failure through
' the class's shared Errmsg_ field and builds its SQL in the shared strSQL field, so callers check
' Errmsg_ after each call; GetRequestDetailsByCode looks requests up by the RD code that
' AddRequest builds.
Imports System.Text.RegularExpressions
Imports Oracle.ManagedDataAccess.Client

Partial Public Class NDocumentDelivery

    ''' <summary>
    ''' On success this returns the new request ids joined with commas, e.g. "101,102". Validation
    ''' failures return the message itself, but database failures return "" and leave the message in
    ''' Errmsg_, so callers cannot rely on the return value alone.
    ''' </summary>
    Friend Function AddRequest(ByVal id As String, ByVal ddbasketid As String, ByVal reqdata As NDDRequestData) As String
        Dim result As String = ""

        Dim Cpat As New CirPatron(id)
        ' The block check runs before dtHardBlock is read, and any row in that table rejects the
        ' request before the database is touched.
        Cpat.CheckBlock(id)

        If Cpat.dtHardBlock.Rows.Count > 0 Then
            Errmsg_ = "Delivery request is not allowed for user"
            Return Errmsg_
        End If

        ' Stripping spaces and commas catches input such as " , ", which holds separators but no
        ' id.
        If Replace(Replace(ddbasketid, " ", ""), ",", "") = "" Then
            Errmsg_ = "ddbasketid must contain at least one ddbasketid. (ex. 1, 2)"
            Return Errmsg_
        End If

        ' Only digits, whitespace and commas pass, so "1, 2" is accepted and "1;2" is not. This
        ' check limits what is later spliced into the IN lists of the SQL below to numbers and
        ' separators.
        If Not Regex.IsMatch(ddbasketid, "^[0-9\s,]+$") Then
            Errmsg_ = "ddbasketid must contain only numbers separated by commas. (ex. 1, 2)"
            Return Errmsg_
        End If

        Dim validDDType As New List(Of Integer) From {1, 2, 3}

        ' Only DDTYPEID values 1, 2 and 3 are accepted; Nothing or any other value returns
        ' "ddformat not accept".
        If IsNothing(reqdata.DDTYPEID) OrElse Not validDDType.Contains(reqdata.DDTYPEID) Then
            Errmsg_ = "ddformat not accept"
            Return Errmsg_
        End If

        ' CheckMaxRequest returns "" when the request is allowed and a message otherwise; that
        ' message is passed back as is.
        Dim ChkMaxReq As String = CheckMaxRequest(id, ddbasketid)
        If ChkMaxReq <> "" Then
            Errmsg_ = ChkMaxReq
            Return Errmsg_
        End If

        Dim listReqID As New List(Of String)

        Dim DDReq As DataTable
        Dim DBConn As New Database.DbConnection
        ' Every write below shares this transaction. It is committed only when Errmsg_ is still
        ' empty at the end, so a failure in any group rolls back every request made by the call.
        DBConn.TransactionStart()
        Try
            ' Do...Loop While False runs once. Exit Do anywhere inside, even from within the
            ' nested For Each loops, jumps straight to the commit-or-rollback decision.
            Do
                strSQL = " WITH W AS ("
                ' Formats 1 and 2 share group 1 and format 3 forms group 3. For example, baskets 5
                ' (format 1), 6 (format 2) and 7 (format 3) at one location give two rows, one
                ' listing "5, 6" and one listing "7", and each row becomes one request.
                strSQL &= " SELECT CASE DDFORMAT WHEN 1 THEN 1 WHEN 2 THEN 1 WHEN 3 THEN 3 END AS DDFORMATGRP, DDFORMAT, LOCATIONID, DDINBASKETID, INBASKETST, USERID"
                strSQL &= " FROM LIB_NDDBASKET"
                strSQL &= " )SELECT DISTINCT DDFORMATGRP, W.LOCATIONID, l.shippingcost, LISTAGG(DDINBASKETID, ', ')"
                strSQL &= "          WITHIN GROUP (ORDER BY DDFORMATGRP, W.LOCATIONID) OVER (PARTITION BY DDFORMATGRP, W.LOCATIONID) AS ""DDINBASKETIDLST"""
                strSQL &= " FROM W left join lib_nddlocation l on w.locationid = l.locationid"
                strSQL &= " WHERE USERID = :USERID"
                strSQL &= " AND INBASKETST = 1"
                ' Only this user's basket rows still at INBASKETST 1 are picked. Ids that do not
                ' match are dropped without a message, and only an empty result is reported.
                strSQL &= " AND DDINBASKETID IN (" & ddbasketid & ")"

                DDReq = DBConn.GetRows(strSQL,
                                New Database.SQLParams() {
                                        New Database.SQLParams(":USERID", id, OracleDbType.Varchar2, 100)})

                If DBConn.getError <> "" Then
                    Errmsg_ = DBConn.getError
                    If Errmsg_ <> "" Then Exit Do
                End If

                If DDReq.Rows.Count = 0 Then
                    Errmsg_ = "DDINBASKETID not found or DDINBASKETID not active "
                    Exit Do
                End If

                Dim reqhead As String
                Dim reqid As String = ""
                ' REQUESTID comes from the sequence and is read back through :OREQUESTID. Status
                ' and current process start at 1, and the TOTALCOST written here is replaced by
                ' the computed total at the end of the group.
                reqhead = " INSERT INTO LIB_NDDREQUEST (REQUESTID,REQUESTCODE,DELIVERYDATE,DELIVERYTIME,"
                reqhead &= " REQUESTSTATUS,RQCURRENTPROCESS,"
                reqhead &= " ADDRESS,DISTRICTID,PROVINCEID,POSTCODE,SENDFILEEMAIL,"
                reqhead &= " POINTID, POINTNAME, MAPPATH, POINTDELVDATE, POINTDELVTIME,"
                reqhead &= " SHIPPINGCOST,TOTALCOST,PAYMENTSTATUS,"
                reqhead &= " USERID,DDTYPEID,LOCATIONID,TEL)"
                reqhead &= " VALUES ( LIB_NDDREQUEST_SEQ.NEXTVAL , :REQUESTCODE, :DELIVERYDATE, :DELIVERYTIME,"
                reqhead &= " 1,1,"
                reqhead &= " :ADDRESS,:DISTRICTID,:PROVINCEID,:POSTCODE,:SENDFILEEMAIL,"
                reqhead &= " :POINTID, :POINTNAME, :MAPPATH, :POINTDELVDATE, :POINTDELVTIME,"
                reqhead &= " :SHIPPINGCOST,:TOTALCOST,:PAYMENTSTATUS,"
                reqhead &= " :USERID,:DDTYPEID,:LOCATIONID,:TEL) RETURNING REQUESTID INTO :OREQUESTID"

                For Each R As DataRow In DDReq.Rows
                    Dim shippingcost As Double = 0
                    Dim totalcost As Double = 0
                    ' A null shipping cost from the left join turns into "", which fails to parse
                    ' and leaves the cost at 0.
                    Double.TryParse(R("shippingcost").ToString(), shippingcost)

                    'ต้องเช็ค itemid ก่อนว่า itemstatusid = 2 (In Service)
                    strSQL = " select count(*) from lib_nddbasket b left join lib_item i on b.itemid = i.itemid "
                    strSQL &= " where userid = :userid And ddinbasketid In (" & ddbasketid & ")"
                    strSQL &= " And i.itemstatusid = 2"
                    ' The count covers all requested basket ids, not just this group's. Any match
                    ' with itemstatusid 2 stops the whole call with "out of service" and a
                    ' rollback.
                    Dim cnt As Integer = DBConn.ExecuteScalar(strSQL, New Database.SQLParams() {New Database.SQLParams(":userid", id, OracleDbType.Varchar2, 100)})
                    Errmsg_ = DBConn.getError
                    If Errmsg_ <> "" Then Exit Do
                    If cnt > 0 Then
                        Errmsg_ = "out of service"
                        Exit Do
                    End If

                    strSQL = "select nvl(max(substr(requestcode,-5)),0)+1 requestcode from lib_nddrequest "

                    ' The next number is the largest last-five-characters part of any existing
                    ' request code, plus one, counted across all locations. The code is then "RD",
                    ' the location id padded to two digits and the number padded to five: location
                    ' 3 with a current highest of 00041 gives "RD0300042", and an empty location
                    ' id gives "00".
                    Dim lRqCode As String = DBConn.GetResult(strSQL, New Database.SQLParams() {})
                    If DBConn.getError <> "" Then
                        Errmsg_ = DBConn.getError
                        If Errmsg_ <> "" Then Exit Do
                    End If

                    'สำหรับ Item จาก LocationID เดียวกัน

                    reqdata.REQUESTCODE = "RD" & CInt(If(R("locationid").ToString() <> "", R("locationid"), "0")).ToString("00") & CInt(lRqCode).ToString("00000")

                    reqid = ""
                    ' Delivery date and time start empty, payment status starts at "0", and the
                    ' shipping cost comes from the group's location row.
                    Dim param As Database.SQLParams() = New Database.SQLParams() {
                                New Database.SQLParams(":REQUESTCODE", reqdata.REQUESTCODE, OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":DELIVERYDATE", "", OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":DELIVERYTIME", "", OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":ADDRESS", reqdata.ADDRESS, OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":DISTRICTID", reqdata.DISTRICTID, OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":PROVINCEID", reqdata.PROVINCEID, OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":POSTCODE", reqdata.POSTCODE, OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":SENDFILEEMAIL", reqdata.EMAIL, OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":POINTID", reqdata.POINTID, OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":POINTNAME", reqdata.POINTNAME, OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":MAPPATH", reqdata.MAPPATH, OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":POINTDELVDATE", reqdata.POINTDELIVERDATE, OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":POINTDELVTIME", reqdata.POINTDELIVERTIME, OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":SHIPPINGCOST", R("shippingcost").ToString, OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":TOTALCOST", reqdata.TOTALCOST.ToString(), OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":PAYMENTSTATUS", "0", OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":USERID", id, OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":DDTYPEID", reqdata.DDTYPEID, OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":LOCATIONID", R("locationid").ToString, OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":TEL", reqdata.TEL, OracleDbType.Varchar2, 100)
                                }

                    'หลังจาก Insert เสร็จจะใส่ค่าที่ OutboundsResult (:OREQUESTID)
                    Dim retVal As Dictionary(Of String, String) = DBConn.TransExecuteReturn(reqhead, param, New Database.SQLParams() {New Database.SQLParams(":OREQUESTID", reqid, OracleDbType.Varchar2, 100)})
                    Errmsg_ = DBConn.getError
                    If Errmsg_ <> "" Then Exit Do
                    'ต้องได้เลขที่ของการส่ง (requestid) ขึ้นมาก่อนถึงจะลง Inboud ต่อได้
                    reqid = retVal(":OREQUESTID")
                    listReqID.Add(reqid)

                    'Insert into lib_nddreqhistory
                    strSQL = " INSERT INTO LIB_NDDREQHISTORY(USERFLAG, CONDID, REQUESTID, ACTPERSONID) "
                    strSQL &= " VALUES(2, 1,:REQUESTID, :USERID)"

                    ' One header history row is written for each request, with the requesting user
                    ' as the actor.
                    DBConn.Execute(strSQL,
                            New Database.SQLParams() {
                                New Database.SQLParams(":REQUESTID", reqid, OracleDbType.Varchar2, 100),
                                New Database.SQLParams(":USERID", id, OracleDbType.Varchar2, 100)
                            })

                    Errmsg_ = DBConn.getError
                    If Errmsg_ <> "" Then Exit Do

                    ' The aggregated ids were joined with ", ", so after splitting on "," every id
                    ' except the first keeps a leading space.
                    Dim ListDDInBaskID() = Split(R("DDINBASKETIDLST").ToString(), ",")

                    ' Each basket row in the group becomes one request item.
                    For Each ddib As String In ListDDInBaskID
                        Dim fee As Double = 0.0
                        Dim itemid As String = ""
                        strSQL = "select itemid, fee from lib_nddbasket where ddinbasketid = :ddinbasketid and inbasketst = 1"
                        Dim feedt = DBConn.GetRows(strSQL, New Database.SQLParams() {
                                                   New Database.SQLParams("ddinbasketid", ddib, OracleDbType.Varchar2, 100)})

                        ' Only an active basket row adds its fee to the total and has its item and
                        ' basket status changed below; otherwise itemid stays "".
                        If feedt.Rows.Count > 0 Then
                            itemid = feedt.Rows(0)("itemid").ToString()
                            Double.TryParse(feedt.Rows(0)("fee"), fee)
                            totalcost += fee
                        End If

                        ' The item id is taken from the sequence first, so the same value can go
                        ' into both the item row and its history row.
                        Dim ditemid As String = DBConn.GetResult("select lib_nddreqitem_seq.nextval from dual", New Database.SQLParams() {})

                        If DBConn.getError <> "" Then
                            Errmsg_ = DBConn.getError
                            If Errmsg_ <> "" Then Exit Do
                        End If

                        strSQL = "insert into lib_nddreqitem(rditemid, ddreqtypeid, page, copynum, feeprice, rdstatus, rdcurrentprocess, requestid, itemid, jmarcid, mattypeid)"
                        ' The item row copies format, page, copy count, fee, item, jmarcid and
                        ' material type from the basket row, with status and current process set
                        ' to 1.
                        strSQL &= " select :rditemid ,ddformat, page,copynum,fee,1,1 , :requestid ,itemid,jmarcid,mattypeid"
                        strSQL &= " from lib_nddbasket"
                        strSQL &= " where ddinbasketid = :ddinbasketid"

                        DBConn.Execute(strSQL, New Database.SQLParams() {
                                       New Database.SQLParams(":rditemid", ditemid, OracleDbType.Varchar2, 100),
                                       New Database.SQLParams(":requestid", reqid, OracleDbType.Varchar2, 100),
                                       New Database.SQLParams(":ddinbasketid", ddib, OracleDbType.Varchar2, 100)
                                       })

                        If DBConn.getError <> "" Then
                            Errmsg_ = DBConn.getError
                            If Errmsg_ <> "" Then Exit Do
                        End If

                        strSQL = " insert into lib_ndditemhistory(userflag, actid, rditemid, actpersonid) "
                        strSQL &= " values(2,1,:rditemid, :userid)"

                        DBConn.Execute(strSQL, New Database.SQLParams() {
                                       New Database.SQLParams(":rditemid", ditemid, OracleDbType.Varchar2, 100),
                                       New Database.SQLParams(":userid", id, OracleDbType.Varchar2, 100)
                                       })

                        Errmsg_ = DBConn.getError
                        If Errmsg_ <> "" Then Exit Do

                        If feedt.Rows.Count > 0 Then
                            'Update lib_item Set itemstatusid = 27 (In Delivery)
                            strSQL = "update lib_item set itemstatusid = 27 where itemid = :itemid "
                            ' The item is moved to itemstatusid 27 inside the same transaction, so
                            ' a rollback restores its earlier status.
                            DBConn.Execute(strSQL, New Database.SQLParams() {New Database.SQLParams(":itemid", itemid, OracleDbType.Varchar2, 100)})
                            If DBConn.getError <> "" Then
                                Errmsg_ = DBConn.getError
                                If Errmsg_ <> "" Then Exit Do
                            End If

                            'Update lib_nddbasket set inbasketst = 2 (status 2 คือ add to cart)
                            strSQL = "update lib_nddbasket set inbasketst = 2 where ddinbasketid =:ddinbasketid"
                            ' Moving the basket row to status 2 takes it out of the INBASKETST = 1
                            ' rows that the grouping query reads, so a repeat call with the same
                            ' ids ends with the "not found" message.
                            DBConn.Execute(strSQL, New Database.SQLParams() {New Database.SQLParams(":ddinbasketid", ddib, OracleDbType.Varchar2, 100)})
                            If DBConn.getError <> "" Then
                                Errmsg_ = DBConn.getError
                                If Errmsg_ <> "" Then Exit Do
                            End If
                        End If

                    Next

                    'เอาแค่ totalcost ของ requestid นั้นๆ
                    strSQL = "update lib_nddrequest set totalcost =:totalcost where requestid = :requestid "

                    ' The final total is the sum of this group's fees plus its location's shipping
                    ' cost. For example, fees 20 and 30 with shipping 50 are stored as "100".
                    DBConn.Execute(strSQL, New Database.SQLParams() {New Database.SQLParams(":totalcost", (totalcost + shippingcost).ToString(), OracleDbType.Varchar2, 100), New Database.SQLParams(":requestid", reqid, OracleDbType.Varchar2, 100)})
                    Errmsg_ = DBConn.getError
                    If Errmsg_ <> "" Then Exit Do
                Next
            Loop While False

            If Errmsg_ = "" Then
                DBConn.TransactionCommit()
                ' The ids appear in the order in which the groups were read.
                result = String.Join(",", listReqID)
            Else
                DBConn.TransactionRollback()
            End If

        Catch ex As Exception
            ' An exception only sets Errmsg_, so result stays "", and Finally still closes the
            ' connection.
            Errmsg_ = ex.Message
        Finally
            DBConn.CloseConn(Nothing)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the user's requests that have requeststatus 1, newest first. requestid may be "" to
    ''' get all of them, or a comma list of ids; a list with any other characters returns an empty
    ''' table and "requestid not accept". OnlyActive keeps only requests whose current process row
    ''' has remarkstatus 1.
    ''' </summary>
    Friend Function GetRequestHeader(ByVal id As String, ByVal requestid As String, Optional ByVal OnlyActive As Boolean = False) As DataTable
        Dim DT As New DataTable
        Try
            Dim db As New db
            ' headerdsp reads like "<type> From <location>". It uses the English type name and the
            ' location initial when present, and the Thai names otherwise.
            strSQL = " select nvl(T.DDTYPENAMEENG,t.ddtypenamethai) || ' From ' || nvl(L.LOCATIONINITIAL ,L.LOCATIONNAMETHAI) headerdsp, n.ddtypeid, "
            strSQL &= " n.requestid, n.requestcode, N.REQUESTDATE, N.REQUESTTIME,n.rqcurrentprocess, p.reqprocess"
            strSQL &= " from lib_nddrequest n"
            strSQL &= " left join lib_nddtype t on n.ddtypeid = t.ddtypeid"
            strSQL &= " left join lib_location l on n.locationid = l.locationid"
            strSQL &= " left join lib_nddreqprocess p on n.rqcurrentprocess = p.reqprocessid "
            strSQL &= " where requeststatus = 1"
            If requestid <> "" Then
                If Not Regex.IsMatch(requestid, "^[0-9\s,]+$") Then
                    Errmsg_ = "requestid not accept"
                    Return DT
                End If
                ' The id list is spliced into the SQL only after the regex check above has passed.
                strSQL &= " and requestid in (" & requestid & ")"
            End If
            strSQL &= " and userid = :userid"
            If OnlyActive Then
                strSQL &= " and p.remarkstatus = 1"
            End If
            strSQL &= " order by requestdate desc, requesttime desc"

            DT = db.GetDatatable(strSQL, New SQLParam() {New SQLParam(":userid", id, OracleDbType.Varchar2, 100)})
            If db.ErrorMsg <> "" Then
                Errmsg_ = db.ErrorMsg
            End If
        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try
        Return DT
    End Function

    ''' <summary>
    ''' Returns every request column plus display names for type, process, province, district and
    ''' logistics company, matched by request id alone.
    ''' </summary>
    Friend Function GetRequestDetails(ByVal requestid As String) As DataTable
        Dim DT As New DataTable
        Dim imgUrl = System.Configuration.ConfigurationManager.AppSettings("ImageUrl")
        Dim imgDir = System.Configuration.ConfigurationManager.AppSettings("ImageDir")
        Try
            Dim db As New db
            strSQL = " select nvl(T.DDTYPENAMEENG,t.ddtypenamethai) || ' From ' || nvl(L.LOCATIONINITIAL ,L.LOCATIONNAMETHAI) headerdsp"
            strSQL &= " ,p.reqprocess,ap.provincename, d.districtname , g.logisticcompname, g.trackinglink,"
            ' The slip link is ImageUrl, "/", ImageDir, "/" and then the stored path. With
            ' ImageUrl "u", ImageDir "d" and path "p.jpg" it becomes "u/d/p.jpg"; a null path
            ' gives ''. The e-mail address is also exposed under the name email.
            strSQL &= "  case when n.PAYMENTEVIDENCEPATH is not null then '" & imgUrl & "/" & imgDir & "/'|| n.PAYMENTEVIDENCEPATH else '' end as paymentslip , n.* ,n.sendfileemail email"
            strSQL &= " from lib_nddrequest n"
            strSQL &= " left join lib_nddtype t on n.ddtypeid = t.ddtypeid"
            strSQL &= " left join lib_location l on n.locationid = l.locationid"
            strSQL &= " left join lib_nddreqprocess p on n.rqcurrentprocess = p.reqprocessid"
            strSQL &= " left join lib_addprovince ap on n.provinceid = ap.provinceid"
            strSQL &= " left join lib_adddistrict d on n.districtid = d.districtid "
            strSQL &= " left join lib_nddlogisticcomp g on n.logisticcompid = g.logisticcompid"
            strSQL &= " left join lib_nddcontact c on n.userid= c.userid"
            strSQL &= " where requestid = :requestid"
            DT = db.GetDatatable(strSQL, New SQLParam() {New SQLParam(":requestid", requestid, OracleDbType.Varchar2, 100)})
            If db.ErrorMsg <> "" Then
                Errmsg_ = db.ErrorMsg
            End If
        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try
        Return DT
    End Function

    ''' <summary>
    ''' Looks a request up by its RD code and returns its id, code, pickup point, and pickup date
    ''' and time formatted for display.
    ''' </summary>
    Friend Function GetRequestDetailsByCode(ByVal requestCode As String) As DataTable
        Dim DT As New DataTable
        Try
            Dim db As New db
            ' A null POINTDELVDATE or one equal to the compared value shows as TODAY. Any other
            ' Buddhist-era yyyymmdd value, 543 years taken off, shows as weekday, day and month, all
            ' in English whatever the session language.
            strSQL = "select REQUESTID,REQUESTCODE,POINTID,POINTNAME, (CASE 
                                    WHEN POINTDELVDATE = to_char(to_char(trunc(sysdate), 'yyyymmdd', 'nls_date_language = English') + 5430000) THEN
                                        'TODAY'
                                    WHEN POINTDELVDATE IS NULL then
                                        'TODAY'
                                    ELSE
                                       ( to_char(to_date(to_char(POINTDELVDATE - 5430000), 'yyyymmdd'), 'DY', 'nls_date_language = English')
                                      || ' '
                                      || substr(POINTDELVDATE, 7, 2)
                                      || ' '
                                      || to_char(to_date(to_char(POINTDELVDATE - 5430000), 'yyyymmdd'), 'MON', 'nls_date_language = English') )
                                END ) as POINTDELVDATE,POINTDELVTIME"
            ' Adding 5430000 to a yyyymmdd number adds 543 to its year digits only. This puts
            ' today in the same era as the stored value for the comparison, while substr(7, 2)
            ' takes the stored day digits directly.
            strSQL &= " from lib_nddrequest"
            strSQL &= " where requestcode = :requestcode"
            DT = db.GetDatatable(strSQL, New SQLParam() {New SQLParam(":requestcode", requestCode, OracleDbType.Varchar2, 100)})
            If db.ErrorMsg <> "" Then
                Errmsg_ = db.ErrorMsg
            End If
        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try
        Return DT
    End Function

    ''' <summary>
    ''' Returns one row for each item of the request, with its type, process detail, cover image
    ''' url, shelf display and title next to all item columns.
    ''' </summary>
    Friend Function GetItemList(ByVal requestid As String) As DataTable
        Dim DT As New DataTable
        Try
            Dim db As New db
            strSQL = " select t.ddreqtype, barcode"
            ' The cover url is the bookcoverurl parameter followed by the bibid, with "b" removed
            ' and read as a number, used twice: bibid "b0001234" gives ".../1234/1234-fc-t.gif".
            strSQL &= " ,(select value from lib_parameter where lower(key) = 'bookcoverurl' ) || '/'  || "
            strSQL &= " to_number(REPLACE(i.bibid,'b','')) || '/' || to_number(REPLACE(i.bibid,'b','')) || '-fc-t.gif'  url "
            ' For rows with an item, callno is followed by the unit, written bare after "/" when
            ' it starts with a letter and as "/Unit n" otherwise, and then by "/Copy n" unless
            ' copy is 0. Callno "QA76" with unit "2" and copy 1 gives "QA76/Unit 2/Copy 1", and
            ' unit "v.3" with copy 0 gives "QA76/v.3". A blank unit adds nothing, and rows without
            ' an item show their jmarcid.
            strSQL &= " ,case when r.itemid is not null then i.callno || decode(length(trim(i.unit)), null, '', decode(regexp_instr(trim(i.unit), '[[:alpha:]]'), 1, '/'|| trim(i.unit), '/Unit '||trim(i.unit))) ||decode(i.copy, 0, '', '/Copy '||trim(i.copy)) "
            strSQL &= " else r.jmarcid end as callnoshow,"
            ' Item rows take their title from lib_bibinfo through the item's bibid; other rows
            ' take it from lib_srljfilter by jmarcid.
            strSQL &= " case when r.itemid is null then j.title else f.title end as title, P.ACTDETAIL, r.* from lib_nddreqitem r"
            strSQL &= " left join lib_item i on r.itemid = i.itemid "
            strSQL &= " left join lib_bibinfo f on f.bibid= i.bibid "
            strSQL &= " left join lib_nddrequesttype t on t.ddreqtypeid = R.DDREQTYPEID"
            strSQL &= " left join lib_srljfilter j on j.jmarcid = r.jmarcid "
            strSQL &= " left join lib_nddprocess p on R.RDCURRENTPROCESS = P.PROCESSID "
            strSQL &= " where r.requestid = :requestid"
            DT = db.GetDatatable(strSQL, New SQLParam() {New SQLParam(":requestid", requestid, OracleDbType.Varchar2, 100)})
            If db.ErrorMsg <> "" Then
                Errmsg_ = db.ErrorMsg
            End If
        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try
        Return DT
    End Function


End Class
