' Handles a delivery point receiving requests that are in transit, and lists the orders already
' received at a point. PointReceive checks that the request belongs to the given point and is at
' process 6 or 12. It then, in one transaction, moves the request's waiting items to process 13,
' closes the earlier point-delivery rows and inserts a new status 1, delivertype 2 row. It also
' moves the request to process 11 and writes item and request history. GetPointOrder reads back
' exactly those status 1, delivertype 2 rows for a point, so a successful receipt shows up there.
' Both methods report failures through Errmsg_ and build their SQL in the shared strSQL.
Imports System.Net.Http
Imports System.Web
Imports Newtonsoft.Json
Imports Oracle.ManagedDataAccess.Client
Imports LORVATIA.Database
Imports System.Linq

Partial Public Class NDocumentDelivery


    ''' <summary>
    ''' Numeric codes for the kind of image being uploaded.
    ''' </summary>
    Friend Enum ImagetypeUpload
        PaySlip = 1
        Signature = 2

    End Enum
    Private Enum RomanDecimal
        I = 1
        V = 5
        X = 10
        L = 50
        C = 100
        D = 500
        M = 1000

    End Enum


#Region "Point Received"
    ''' <summary>
    ''' Returns one row per received order at the point: request code, ids, the member's Thai first
    ''' and last name and point name, sorted by request code. The left joins keep a delivery row
    ''' even when its request, user or member is absent, leaving those columns null. On a database
    ''' error the table is still returned and Errmsg_ holds the message; only an exception yields
    ''' Nothing.
    ''' </summary>
    Friend Function GetPointOrder(pointid As String) As DataTable
        Dim Prmlst As New List(Of SQLParam)
        Prmlst.Add(New SQLParam(":pointid", pointid, OracleDbType.Varchar2, 100))

        Try
            ' Ids are converted with to_CHAR so the DataTable carries them as strings rather than
            ' Oracle numbers.
            strSQL = " select v.requestcode, to_CHAR(v.requestid) as requestid, to_CHAR(v.userid) as userid, v.fnamethai, v.lnamethai ,v.pointname, to_CHAR(v.pointid) as pointid "
            strSQL &= " from (select r.requestcode, r.requestid,r.userid, m.fnamethai, m.lnamethai ,r.pointname, d.pointid"
            strSQL &= " from lib_nddpointdeliver d"
            strSQL &= " left join lib_nddrequest r on d.requestid = r.requestid "
            strSQL &= " left join lib_ptuser u on d.userid = u.userid "
            strSQL &= " left join lib_ptmember m on u.memberid = m.memberid"
            strSQL &= " where d.status = 1 "
            strSQL &= " and d.delivertype = 2"
            strSQL &= " and d.pointid = :pointid"
            strSQL &= " ) v"
            strSQL &= " ORDER BY v.requestcode ASC"


            Dim db As New db
            Dim dt As DataTable = db.GetDatatable(strSQL, Prmlst.ToArray)
            dt.TableName = "Results"

            If db.ErrorMsg <> "" Then
                Me.Errmsg_ = db.ErrorMsg
            End If

            Return dt

        Catch ex As Exception
            Me.Errmsg_ = ex.Message
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Every write shares one transaction, and the label iferror commits only when Errmsg_ is
    ''' empty, so Errmsg_ must be empty on entry for a run to commit. Validation refusals and
    ''' database errors roll back but still return True; only an exception returns False, so callers
    ''' must check Errmsg_ as well. Example: a request at this point with rqcurrentprocess 12 and
    ''' items at 6 and 14 ends with both items at 13, two item history rows with actid 14, and the
    ''' request at 11.
    ''' </summary>
    Friend Function PointReceive(officerid As String, requestid As String, pointid As String) As Boolean

        Dim DB As New Database.DbConnection
        DB.TransactionStart()

        ' Request processes that may be received; see the comment below.
        Dim reqcondition As New List(Of String) From {
            "6",
            "12"
        }
        ' Stays empty unless the item loop finds an item, which is how step 2 knows that anything
        ' was received.
        Dim actid As String = ""

        Try
            'check allow transfer status
            'rqcurrentprocess = รอจุดส่งต่อ = 6, อยู่ระหว่างการส่งต่อ = 12

            strSQL = "select * from lib_nddrequest where requestid = :requestid "
            Dim dtrq As DataTable = DB.TransGetRows(strSQL, New Database.SQLParams() {
                                                    New Database.SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100)
                                                    })

            ' A missing request gets the same message as a wrong process.
            If IsNothing(dtrq) OrElse dtrq.Rows.Count = 0 Then
                Errmsg_ = "current process not accept for received"
            Else
                'if current process not accept error
                If dtrq.Rows(0)("pointid").ToString <> pointid Then
                    Errmsg_ = "transit point mismatch, unable to receive this request"
                ElseIf dtrq.Rows(0)("rqcurrentprocess").ToString = "4" Then
                    Errmsg_ = "current process not accept for transit, Please transit item before receive"
                ElseIf Not reqcondition.Contains(dtrq.Rows(0)("rqcurrentprocess").ToString) Then
                    Errmsg_ = "current process not accept for transit, process must be waiting for transit(Point delivery) or Intransit"
                Else


                    'change item current process
                    '1. change item current process
                    strSQL = "select * from lib_nddreqitem where requestid = :requestid and rdcurrentprocess in (6,14) "
                    Dim dt As DataTable = DB.TransGetRows(strSQL, New Database.SQLParams() {
                                                    New Database.SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100)
                                                    })
                    If DB.getError <> "" Then
                        Errmsg_ = DB.getError
                        If Errmsg_ <> "" Then
                            GoTo iferror
                        End If
                    End If

                    ' The query already limits items to processes 6 and 14, so every row takes the
                    ' Case branch and sets actid before its history row is written.
                    For Each dr_item As DataRow In dt.Rows
                        'receive requester
                        Select Case dr_item("rdcurrentprocess").ToString
                            Case "6", "14"
                                actid = "14"

                                ' Repeating the process filter in the update keeps an item that
                                ' changed since the select from being moved.
                                strSQL = "update lib_nddreqitem set rdcurrentprocess = 13 where rditemid = :rditemid and rdcurrentprocess in (6,14) "
                                DB.TransExecute(strSQL, New Database.SQLParams() {
                                                        New Database.SQLParams(":rditemid", dr_item("rditemid").ToString, OracleDbType.Varchar2, 100)
                                                        })

                                If DB.getError <> "" Then
                                    Errmsg_ = DB.getError
                                    If Errmsg_ <> "" Then
                                        GoTo iferror
                                    End If
                                End If
                        End Select

                        'log item current process
                        strSQL = "insert into lib_ndditemhistory (userflag, actid, rditemid, actpersonid)"
                        strSQL &= " values(1, :actid, :rditemid, :userid)"

                        DB.TransExecute(strSQL, New Database.SQLParams() {
                                        New Database.SQLParams(":actid", actid, OracleDbType.Varchar2, 100),
                                        New Database.SQLParams(":rditemid", dr_item("rditemid").ToString, OracleDbType.Varchar2, 100),
                                        New Database.SQLParams(":userid", officerid, OracleDbType.Varchar2, 100)
                                        })

                        If DB.getError <> "" Then
                            Errmsg_ = DB.getError
                            If Errmsg_ <> "" Then
                                GoTo iferror
                            End If
                        End If

                    Next

                    '2 check actid
                    Dim rqcurrentprocess, condid As Integer

                    ' The request moves to process 11 and its history gets condid 17 once any item
                    ' was received in the loop; with none, the receipt is refused.
                    If actid = "14" Then
                        'จบขั้นตอน
                        condid = 17
                        rqcurrentprocess = 11
                    Else
                        Errmsg_ = "item process not accept for received"
                        GoTo iferror
                    End If

                    '3 change status lib_nddpointdeliver
                    strSQL = "update lib_nddpointdeliver set status=4 where requestid =:requestid and delivertype = 1"
                    DB.TransExecute(strSQL, New Database.SQLParams() {
                                    New Database.SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100)
                                    })

                    If DB.getError <> "" Then
                        Errmsg_ = DB.getError
                        If Errmsg_ <> "" Then
                            GoTo iferror
                        End If
                    End If


                    ' The new row takes its user and point from the request row read at the start,
                    ' not from the arguments; status 1 and delivertype 2 make it visible to
                    ' GetPointOrder.
                    strSQL = "insert into lib_nddpointdeliver(deliverid, officerid, userid, pointid, status,requestid,delivertype)"
                    strSQL &= " values( lib_nddpointdeliver_seq.nextval,:officerid, :userid, :pointid , 1, :requestid, 2)"
                    DB.TransExecute(strSQL, New Database.SQLParams() {
                                    New Database.SQLParams(":officerid", officerid, OracleDbType.Varchar2, 100),
                                    New Database.SQLParams(":userid", dtrq.Rows(0)("userid").ToString, OracleDbType.Varchar2, 100),
                                    New Database.SQLParams(":pointid", dtrq.Rows(0)("pointid").ToString, OracleDbType.Varchar2, 100),
                                    New Database.SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100)
                                    })

                    If DB.getError <> "" Then
                        Errmsg_ = DB.getError
                        If Errmsg_ <> "" Then
                            GoTo iferror
                        End If
                    End If

                    '5. change document current process 
                    strSQL = " update lib_nddrequest set rqcurrentprocess = :rqcurrentprocess, requeststatus= 1 where requestid = :requestid "
                    DB.TransExecute(strSQL, New Database.SQLParams() {
                                        New Database.SQLParams(":rqcurrentprocess", rqcurrentprocess.ToString, OracleDbType.Varchar2, 100),
                                        New Database.SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100)
                                        })
                    If DB.getError <> "" Then
                        Errmsg_ = DB.getError
                        If Errmsg_ <> "" Then
                            GoTo iferror
                        End If
                    End If


                    'log request history 
                    strSQL = " insert into lib_nddreqhistory (userflag, requestid, actpersonid, condid)"
                    strSQL &= " values(2, :requestid,:userid, :condid)"

                    DB.TransExecute(strSQL, New Database.SQLParams() {
                                        New Database.SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100),
                                        New Database.SQLParams(":userid", officerid, OracleDbType.Varchar2, 100),
                                        New Database.SQLParams(":condid", condid.ToString, OracleDbType.Varchar2, 100)
                                        })
                    If DB.getError <> "" Then
                        Errmsg_ = DB.getError
                        If Errmsg_ <> "" Then
                            GoTo iferror
                        End If
                    End If

                End If
            End If

' Reached both by falling through after success and by GoTo after any error.
iferror:
            If Errmsg_ = "" Then
                DB.TransactionCommit()
            Else
                DB.TransactionRollback()
            End If
        Catch ex As Exception
            DB.TransactionRollback()
            Me.Errmsg_ = ex.Message
            Return False
        End Try

        Return True

    End Function


    Public Function GetUserPoint() As String
    End Function

#End Region


End Class
