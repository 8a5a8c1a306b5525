' Checks whether a patron may place document delivery requests. checkNotPay reads a library
' parameter, then counts the patron's unpaid requests that carry a cost. CheckMaxRequest loads the
' chosen basket rows and tests each delivery format against its quota. Both functions read the
' database through db. checkNotPay reports errors through Errmsg_, while CheckMaxRequest returns a
' message, or an empty string when every format passes.
Imports Oracle.ManagedDataAccess.Client
Imports System.Web

Partial Public Class NDocumentDelivery

    ''' <summary>
    ''' Returns True when the patron has no outstanding costed request, or when the
    ''' CONTINUEIFNOTPAID parameter turns that check off.
    ''' </summary>
    Friend Function checkNotPay(id As String) As Boolean
        checkNotPay = False
        Try
            Dim _db As New db
            Dim sql As String = "select value from lib_parameter where upper(key) ='CONTINUEIFNOTPAID' "

            ' The parameter value is converted implicitly to Boolean, and a value that converts to
            ' True skips the unpaid check.
            If _db.GetString(sql) Then
                Return True
            End If
            ' Counts the user's requests with a cost above zero and a payment status other than 2,
            ' where the current process has a remark status other than 0.
            sql = " select count(*) from lib_nddrequest r left join lib_nddreqprocess p on r.rqcurrentprocess = p.reqprocessid
where totalcost > 0 and paymentstatus <> 2 
and p.remarkstatus <> 0
and userid = :userid "
            Dim cnt As Integer = _db.ExecuteScalar(sql, New SQLParam(":userid", id, OracleDbType.Varchar2, 100))
            If _db.ErrorMsg <> "" Then Errmsg_ = _db.ErrorMsg
            ' A single such request is enough to block the patron.
            Return If(cnt > 0, False, True)
        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try

        ' Reached only after an exception, and Nothing converts to False, so a failure blocks the
        ' patron.
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns the quota message at the first format found over its limit, or an empty string when
    ''' every format passes.
    ''' </summary>
    Friend Function CheckMaxRequest(id As String, ddbasketid As String) As String
        Dim res As String
        ' A null id list becomes one empty id, so the IN list below always has at least one bind.
        Dim basketIds = If(ddbasketid, "").Split(","c)
        Dim basketParams As New List(Of SQLParam)
        Dim basketNames As New List(Of String)
        basketParams.Add(New SQLParam("userid", id, OracleDbType.Varchar2, 100))
        ' Each basket id gets its own bind name, so "7, 9" gives :ddbasketid0 = "7" and
        ' :ddbasketid1 = "9", and the ids stay out of the SQL text.
        For n = 0 To basketIds.Length - 1
            basketNames.Add(":ddbasketid" & n)
            basketParams.Add(New SQLParam("ddbasketid" & n, basketIds(n).Trim, OracleDbType.Varchar2, 100))
        Next
        Dim sql As String = ("select b.*,i.locationid itemlocationid,i.itemclassid, u.pttypeid , u.locationid userlocationid from lib_nddbasket b
             left join lib_item i on b.itemid = i.itemid 
             left join lib_ptuser u on u.userid = b.userid
            WHERE b.USERID = :userid
             AND INBASKETST = 1
             AND DDINBASKETID IN (" & String.Join(",", basketNames) & ")")
        Dim _db As New db
        Dim dt = _db.GetDatatable(sql, basketParams.ToArray())

        ' Number of real-item basket rows per item class; those of a policy's classes are added to
        ' the patron's existing load below.
        Dim datagrp = From r In dt.AsEnumerable() Where r("DDFORMAT").ToString = "1"
                      Group By itemclassid = r("itemclassid").ToString Into Group
                      Select itemclassid, countval = Group.Count()

        Dim doclist As List(Of String)
        ' Each distinct format in the basket is checked once by the loop below.
        doclist = dt.AsEnumerable().Select(Function(r) r.Field(Of Short)("DDFORMAT").ToString).Distinct.ToList

        For Each curformat In doclist
            Select Case curformat
                Case "1"
                    ' With grpsumcir on, each policy row holds a comma-separated list of a group's
                    ' classes, so one limit covers the whole group. Otherwise each row has a
                    ' single class with its MAXOCCUP.
                    If GlobalVar.getParameterbool("grpsumcir") = True Then
                        sql =
                            ("select v.itemclassid,r.maxcirnum 
                         from lib_itemclassgrpoccup r , (
                        select grpid,LISTAGG(itemclassid, ', ') WITHIN GROUP (ORDER BY grpid) as itemclassid
                         from
                         (select nvl(g.grpid,0) as grpid , c.itemclassid
                         from lib_itemclass c left join lib_itemclassgrp g on c.grpid = g.grpid
                         where c.itemclassid <> 0  and c.grpid <> 0
                         order by g.grpid)x
                         GROUP BY grpid
                         ) v where v.grpid = r.grpid 
                         and locationid = :locationid
                         and pttypeid = :pttypeid")
                    Else
                        sql =
                            ("select itemclassid, nvl(MAXOCCUP,0) as maxcirnum from lib_ptpolicy 
                         where  locationid = :locationid
                        and pttypeid = :pttypeid")

                    End If

                    ' Location and patron type are taken from the first basket row only.
                    Dim dtl = New db().GetDatatable(sql, New SQLParam("locationid", dt.Rows(0).Item("itemlocationid").ToString, OracleDbType.Varchar2, 100),
                                                     New SQLParam("pttypeid", dt.Rows(0).Item("pttypeid").ToString, OracleDbType.Varchar2, 100))

                    For Each itm In datagrp
                        ' Keeps the policy rows whose class list contains this class, and only the
                        ' first of them is used.
                        Dim itmPoly = dtl.AsEnumerable.Where(Function(a) Split(a("itemclassid").ToString, ", ").Contains(itm.itemclassid))

                        sql = String.Format(" select count(*) from lib_circulation c left join lib_item i on c.itemid = i.itemid 
 where c.returndate is null and c.userid = :userid
 and i.itemclassid in ({0})", itmPoly(0)("itemclassid").ToString)

                        Dim cnt = _db.ExecuteScalar(sql, New SQLParam("userid", id, OracleDbType.Varchar2, 100))

                        sql = String.Format("select count(i.itemid) from lib_nddrequest r 
join lib_nddreqitem i on r.requestid = i.requestid 
left join lib_item t on t.itemid = i.itemid
where r.userid = :userid
and r.rqcurrentprocess in (1,4) and i.cirid is null
and i.rdcurrentprocess in (1,4) and i.ddreqtypeid = 1
and t.itemclassid in ({0})", itmPoly(0)("itemclassid").ToString)

                        Dim req = _db.ExecuteScalar(sql, New SQLParam("userid", id, OracleDbType.Varchar2, 100))

                        ' Loans still out, plus pending type-1 request items (process 1 or 4, no
                        ' circulation yet), plus basket items in the same classes must not exceed
                        ' the limit. With a limit of 5, 2 loans, 1 pending item and 3 basket items
                        ' total 6 and fail, while a total of 5 passes.
                        If CInt(itmPoly(0)("maxcirnum").ToString) < cnt + req + datagrp.Where(Function(g) Split(itmPoly(0)("itemclassid").ToString, ", ").Contains(g.itemclassid)).Sum(Function(g) g.countval) Then
                            res = "The request exceed the maximum number of quota."
                            GoTo exitOut
                        End If
                    Next
                    ' Real items are fully checked above, so the per-type limit below is skipped
                    ' for them.
                    Continue For
                Case "2", "3"
                    ' Formats 2 and 3 go on to the per-type limit below, and any other format is
                    ' not checked.
                    GoTo nextstep
                Case Else
                    Continue For
            End Select
nextstep:
            strSQL = "select maxrequest from lib_nddrequesttype where ddreqtypeid =:nddtype"

            ' The format code is used as the request type id.
            Dim maxdata = New db().GetString(strSQL, New SQLParam(":nddtype", curformat, OracleDbType.Varchar2, 100))
            Dim itmlist = dt.AsEnumerable().Where(Function(r) r.Field(Of Short)("ddformat") = curformat)
            ' When no maxrequest value comes back, this format has no limit.
            If maxdata <> "" Then
                If itmlist.Count > CInt(maxdata) Then
                    res = "The request exceed the maximum number of quota."
                    GoTo exitOut
                End If
            End If
        Next

        ' Every format in the basket is within its quota.
        Return ""
exitOut:
        Return res

    End Function
End Class
