' Handles the member side of document delivery requests: confirming receipt or return of items
' inside one database transaction, listing delivery points and upcoming pickup rounds, building
' the payment-slip image location, and saving uploaded slip or signature images locally before
' sending them on to an FTP server. The methods share the class fields strSQL, which each one
' overwrites before querying, and Errmsg_, which most of them fill when they fail. UserReceived is
' the one method here that writes several tables and keeps them consistent by committing or
' rolling back together. Both UploadFile overloads check MobilePicParameter before uploading, and
' updatePayStatus records a slip name against a request.
Imports System.IO
Imports System.Net
Imports System.Web
Imports Oracle.ManagedDataAccess.Client

Partial Public Class NDocumentDelivery

    ''' <summary>
    ''' Confirms that member id received or returned the items of request requestid, and returns
    ''' True only when every step succeeded and the transaction was committed; on False, Errmsg_
    ''' holds the reason. Every failure path jumps to SaveResult, where commit or rollback depends
    ''' only on whether Errmsg_ is empty, so Errmsg_ must be empty when the method is entered.
    ''' </summary>
    Friend Function UserReceived(id As String, requestid As String) As Boolean
        Dim ret As Boolean = False
        Dim db As New Database.DbConnection

        Try
            db.TransactionStart()

            ' The request must belong to this user and sit in process 6, 9, 11 or 12; an empty
            ' result refuses the confirmation before anything is written.
            strSQL = "select rqcurrentprocess from lib_nddrequest where requestid = :requestid and userid=:userid and rqcurrentprocess in (6,9,12,11)"
            Dim rqcurrentprocess As String = db.TransGetResult(strSQL, {New Database.SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100),
                                                                          New Database.SQLParams(":userid", id, OracleDbType.Varchar2, 100)
                                                                          })
            If rqcurrentprocess = "" Then
                Errmsg_ = "current process not accept for member received"
                GoTo SaveResult
            End If
            ' The items are read once and used twice: for the status changes below and later for
            ' the due-date pass, which therefore sees the columns as they were before this
            ' method's updates.
            strSQL = "select * from lib_nddreqitem where requestid = :requestid and rdcurrentprocess in (6,9,13,14) "
            Dim dt As DataTable = db.TransGetRows(strSQL, {New Database.SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100)})
            If Not db.getError = "" Then Errmsg_ = db.getError : If Not Errmsg_ = "" Then GoTo SaveResult
            Dim transid As Integer
            Dim transtatus As Integer
            Dim transcurrentstatus As Integer
            For Each dr As DataRow In dt.Rows
                ' Each item's next state and history action depend on its current process: 6, 13
                ' and 14 move to 7 with action 8, and 9 moves to 10 with action 11; the query
                ' returns only these four, so every row hits a case.
                Select Case dr("rdcurrentprocess").ToString
                    Case "6" 'รอรับเอกสาร 
                        transid = 8
                        ' Repeating the current-state condition in the WHERE means the update
                        ' touches no row if the item changed after it was read, instead of
                        ' overwriting a newer state.
                        strSQL = "update lib_nddreqitem set rdcurrentprocess = 7 where rditemid = :rditemid and rdcurrentprocess = 6 "
                        db.TransExecute(strSQL, {New Database.SQLParams(":rditemid", dr("rditemid").ToString, OracleDbType.Varchar2, 100)})
                        If Not db.getError = "" Then Errmsg_ = db.getError : If Not Errmsg_ = "" Then GoTo SaveResult
                    Case "13", "14" 'ส่งต่อ, ส่งกลับ 
                        transid = 8
                        strSQL = "update lib_nddreqitem set rdcurrentprocess = 7 where rditemid = :rditemid and rdcurrentprocess in (13,14) "
                        db.TransExecute(strSQL, {New Database.SQLParams(":rditemid", dr("rditemid").ToString, OracleDbType.Varchar2, 100)})
                        If Not db.getError = "" Then Errmsg_ = db.getError : If Not Errmsg_ = "" Then GoTo SaveResult

                        ' Delivery-point entries of the whole request move from status 1 to 2;
                        ' this runs for each item in state 13 or 14, and later runs in the same
                        ' transaction find no status 1 rows left.
                        strSQL = "update lib_nddpointdeliver set status = 2 where requestid=:requestid and status =1"
                        db.TransExecute(strSQL, {New Database.SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100)})
                        If Not db.getError = "" Then Errmsg_ = db.getError : If Not Errmsg_ = "" Then GoTo SaveResult

                    Case "9" 'รับคืน 
                        transid = 11
                        strSQL = "update lib_nddreqitem set rdcurrentprocess = 10 where rditemid = :rditemid and rdcurrentprocess = 9"
                        db.TransExecute(strSQL, {New Database.SQLParams(":rditemid", dr("rditemid").ToString, OracleDbType.Varchar2, 100)})
                        If Not db.getError = "" Then Errmsg_ = db.getError : If Not Errmsg_ = "" Then GoTo SaveResult

                End Select
                ' Each item gets one history row, flagged 2 and credited to the member, recording
                ' the action chosen above.
                strSQL = "insert into lib_ndditemhistory (userflag, actid, rditemid, actpersonid)"
                strSQL &= " values(2, :actid, :rditemid, :userid)"
                db.TransExecute(strSQL, {New Database.SQLParams(":actid", transid.ToString, OracleDbType.Varchar2, 100),
                                               New Database.SQLParams(":rditemid", dr("rditemid").ToString, OracleDbType.Varchar2, 100),
                                               New Database.SQLParams(":userid", id, OracleDbType.Varchar2, 100)})
                If Not db.getError = "" Then Errmsg_ = db.getError : If Not Errmsg_ = "" Then GoTo SaveResult
            Next
            ' transid holds the value set for the last item in the loop, so with mixed items the
            ' last one decides the request's status. If no item matched, transid stays 0 and the
            ' confirmation is refused.
            If transid = 11 Then '12 on 14 'Return process
                ' Example: a request whose last item was in state 9 gets condition 14 in its
                ' history and process 10, while one ending on an item in state 6, 13 or 14 gets
                ' condition 11 and process 7.
                transcurrentstatus = 14
                transtatus = 10
            ElseIf transid = 8 Then '9 on 11 'receive process
                transcurrentstatus = 11
                transtatus = 7
            Else
                Errmsg_ = "item process not accept for member received" : GoTo SaveResult
            End If

            '------------------------------------------------
            strSQL = " insert into lib_nddreqhistory (userflag, requestid, actpersonid, condid)"
            strSQL &= " values(2, :requestid,:userid, :condid)"
            db.TransExecute(strSQL, {New Database.SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100),
                                               New Database.SQLParams(":userid", id, OracleDbType.Varchar2, 100),
                                               New Database.SQLParams(":condid", transcurrentstatus.ToString, OracleDbType.Varchar2, 100)})
            If Not db.getError = "" Then Errmsg_ = db.getError : If Not Errmsg_ = "" Then GoTo SaveResult

            ' requeststatus is set to 1 together with the new process on every confirmation that
            ' reaches this point.
            strSQL = " update lib_nddrequest set rqcurrentprocess = :rqcurrentprocess, requeststatus= 1 where requestid = :requestid "
            db.TransExecute(strSQL, {
                                    New Database.SQLParams(":rqcurrentprocess", transtatus.ToString, OracleDbType.Varchar2, 100),
                                    New Database.SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100)
                                })
            If Not db.getError = "" Then Errmsg_ = db.getError : If Not Errmsg_ = "" Then GoTo SaveResult

            'ปรับวันครบกำหนดคืน กรณี update ยืมข้ามวัน 
            strSQL = "select l.duedateflag, n.ddtypeid, n.locationid from lib_nddrequest n left join lib_nddlocation l On n.locationid = l.locationid where n.requestid = :requestid and n.userid=:userid "

            ' The location is joined with a left join, so a request whose location has no row
            ' still returns a row with an empty duedateflag and simply skips the adjustment; only
            ' a missing request row stops here with an error.
            Dim dtddtypeid As DataTable = db.TransGetRows(strSQL, {New Database.SQLParams(":requestid", requestid, OracleDbType.Varchar2, 100), New Database.SQLParams(":userid", id, OracleDbType.Varchar2, 100)})
            If IsNothing(dtddtypeid) OrElse dtddtypeid.Rows.Count = 0 Then Errmsg_ = "no nddlocation policy" : GoTo SaveResult

            If dtddtypeid.Rows(0)("duedateflag").ToString = "1" Then
                For Each dr As DataRow In dt.Rows
                    ' Only items of request type 1 that carry a circulation id have their loan due
                    ' date recalculated.
                    If dr("ddreqtypeid").ToString = "1" Then
                        If dr("cirid").ToString <> "" Then
                            ' datediff is the day part of the interval between now and the
                            ' checkout date, with both sides read in the Thai Buddhist calendar so
                            ' like is compared with like; POdiff is the CirRDdiffdatetransit
                            ' parameter; a row comes back only for a loan of this user that has no
                            ' returndate.
                            strSQL = "select  extract( day FROM  TO_TIMESTAMP(TO_CHAR(systimestamp,'YYYY-MM-DD HH24:MI:SS', 'NLS_CALENDAR=''THAI BUDDHA'''),'YYYY-MM-DD HH24:MI:SS', 'NLS_CALENDAR=''THAI BUDDHA''')"
                            strSQL &= " - TO_TIMESTAMP( lib_circulation.checkoutdate  ,'YYYYMMDD HH24:MI:SS', 'NLS_CALENDAR=''THAI BUDDHA''') ) datediff, "
                            strSQL &= "  (select value from lib_parameter where key='CirRDdiffdatetransit') POdiff, lib_circulation.duedate"
                            strSQL &= " from lib_circulation where cirid = :cirid and userid = :userid and returndate is null"
                            Dim dtdiffdate As DataTable = db.TransGetRows(strSQL, {New Database.SQLParams(":cirid", dr("cirid").ToString, OracleDbType.Varchar2, 100),
                                                                           New Database.SQLParams(":userid", id, OracleDbType.Varchar2, 100)
                                                                          })

                            If Not IsNothing(dtdiffdate) AndAlso dtdiffdate.Rows.Count > 0 Then
                                Dim newduedate As DateTime
                                ' Any other ddtypeid leaves the due date as it is.
                                Select Case dtddtypeid.Rows(0)("ddtypeid").ToString
                                    Case "3" 'ไป-กลับในวัน(เย็น) จัดเป็นข้ามวัน
                                        ' Delivery type 3 moves the current due date forward by
                                        ' the fixed POdiff days; for example, a due day D with
                                        ' POdiff 2 becomes D plus 2 before the holiday check.
                                        Dim dttemp As String = Globalvar.to_ShortDate(dtdiffdate.Rows(0)("duedate").ToString)
                                        newduedate = CType(dttemp, DateTime).AddDays(dtdiffdate.Rows(0)("POdiff").ToString)

                                    Case "2" 'ไป-กลับค้างคืน จัดเป็นข้ามวัน
                                        Dim dttemp As String = Globalvar.to_ShortDate(dtdiffdate.Rows(0)("duedate").ToString)
                                        ' Delivery type 2 extends the due date by the days the
                                        ' loan has already run, so a loan checked out 3 days ago
                                        ' gains 3 days; the string columns convert to a number
                                        ' implicitly, so a non-numeric value throws, and the catch
                                        ' rolls back.
                                        newduedate = CType(dttemp, DateTime).AddDays(dtdiffdate.Rows(0)("datediff").ToString)

                                    Case Else
                                        Continue For
                                End Select

                                ' The shifted date goes through the location's Holiday check, and
                                ' its result is the value that is stored.
                                Dim transcir As New Holiday(dtddtypeid.Rows(0)("locationid").ToString)
                                newduedate = transcir.CirCheckHoliday(newduedate)
                                strSQL = "update lib_circulation set duedate =:newduedate, cirflag =5 , cirnote='RD restart due date' where cirid =:cirid"
                                ' The new due date is written as yyyyMMdd text formatted with the
                                ' current culture, together with cirflag 5 and a fixed note.
                                db.TransExecute(strSQL, {New Database.SQLParams(":newduedate", newduedate.ToString("yyyyMMdd", System.Globalization.CultureInfo.CurrentCulture), OracleDbType.Varchar2, 100),
                                                   New Database.SQLParams(":cirid", dr("cirid").ToString, OracleDbType.Varchar2, 100)
                                                  })
                                If Not db.getError = "" Then Errmsg_ = db.getError : If Not Errmsg_ = "" Then GoTo SaveResult
                            End If

                        End If
                    End If
                Next
            End If

SaveResult:
            ' This point is reached by falling through after the last step or by any GoTo; the
            ' earlier writes are still in the open transaction, so a rollback undoes all of them.
            If Errmsg_ = "" Then
                db.TransactionCommit()
                ret = True
            Else
                db.TransactionRollback()
                ret = False
            End If

        Catch ex As Exception
            ' An exception rolls back everything and ret stays False; the Finally closes the
            ' connection in every case.
            db.TransactionRollback()
            Errmsg_ = ex.Message

        Finally
            db.CloseConn()
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Returns one delivery point when id is given, or all points sorted by name when id is empty.
    ''' An exception leaves dt as the empty table created first, and Errmsg_ is not set.
    ''' </summary>
    Public Function GetDDPoint(Optional id As String = "") As DataTable
        Dim dt As New DataTable
        Dim p As New List(Of SQLParam)
        Dim db As db
        Try

            strSQL = "select * from lib_nddpoint"

            If id <> "" Then
                strSQL &= " where pointid = :pointid"
                p.Add(New SQLParam(":pointid", id, OracleDbType.Varchar2, 100))
            Else
                strSQL &= " order by pointname"
            End If

            db = New db
            dt = db.GetDatatable(strSQL, p.ToArray)

        Catch ex As Exception

        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Lists the delivery points linked to locationid, but only when that location's pointdelflag
    ''' is '1'; otherwise, or on an exception, the result is an empty table. Because the WHERE tests
    ''' columns of both joined tables, the left joins keep only matched rows, and DISTINCT inside
    ''' the IN subquery keeps a point with several links from appearing twice.
    ''' </summary>
    Public Function ShowPoint(locationid As String) As DataTable
        Dim dt As New DataTable
        Dim db As db

        Try

            strSQL = " select * from lib_nddpoint where pointid in ("
            strSQL &= " select distinct p.pointid from lib_nddpoint p "
            strSQL &= " left join lib_nddpointlink pl on p.pointid = pl.pointid"
            strSQL &= " left join lib_nddlocation l on l.locationid = pl.locationid"
            strSQL &= " where pl.locationid = :locationid "
            strSQL &= " And l.pointdelflag = '1' )"
            strSQL &= " order by pointname"

            db = New db
            dt = db.GetDatatable(strSQL, {New SQLParam(":locationid", locationid, OracleDbType.Varchar2, 100)})

        Catch ex As Exception

        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Builds the upcoming delivery rounds for a point at a location as date text followed by the
    ''' point time, in a single rounddate column, sorted and capped at CirRDroundcount entries. Each
    ''' link row of an active type 2 point gives a weekday and a time; every such pair expands into
    ''' weekly future dates, today's remaining times are added, and the combined list is sorted and
    ''' cut down.
    ''' </summary>
    Friend Function ShowPointtime(locationid As String, pointid As String) As DataTable
        Dim dt As New DataTable
        ' GlobalVar.dayofweek, Todate and Totime are read further down, after this call.
        GlobalVar.TimeServer()
        Dim dttime As DataTable
        Dim db As db
        Dim ctrow As String
        Try
            strSQL = " select to_char(k.dayofweek) dayofweek, k.pointtime from lib_nddpointlink k"
            strSQL &= " left join lib_nddpoint p on p.pointid = k.pointid"
            strSQL &= " left join lib_nddlocation l on k.locationid = l.locationid"
            strSQL &= " where p.status = 1"
            strSQL &= " and p.pointtype = 2 "
            strSQL &= " and k.pointid = :pointid"
            strSQL &= " And k.locationid = :locationid"
            strSQL &= " order by dayofweek, pointtime "
            db = New db

            dttime = db.GetDatatable(strSQL, {New SQLParam(":pointid", pointid, OracleDbType.Varchar2, 100),
                                                  New SQLParam(":locationid", locationid, OracleDbType.Varchar2, 100)
                                             })
            ctrow = GlobalVar.getParameter("CirRDroundcount")

            For Each dr As DataRow In dttime.Rows
                ' CONNECT BY LEVEL on dual yields ctrow rows, and row n is the next matching
                ' weekday after today plus n minus 1 weeks, so with ctrow 3 each weekday and time
                ' pair gives three consecutive weekly dates. next_day never returns today itself,
                ' which is why today's rounds are added separately below.
                strSQL = "select to_char(next_day ( sysdate, to_number(:dayofweek) +1 ) + ( ( level - 1 ) * 7 ),'yyyyMMdd','NLS_CALENDAR=''THAI BUDDHA''') || ' ' || :pointtime rounddate"
                strSQL &= " from   dual "
                strSQL &= " connect by level <= to_number(:cnrow)"
                Dim TransTable As DataTable = db.GetDatatable(strSQL, {New SQLParam(":dayofweek", dr("dayofweek").ToString, OracleDbType.Varchar2, 100),
                                                                           New SQLParam(":pointtime", dr("pointtime").ToString, OracleDbType.Varchar2, 100),
                                                                           New SQLParam(":cnrow", ctrow, OracleDbType.Varchar2, 100)
                                                                          })
                ' The first merge gives dt its rounddate column. With no link rows, dt stays
                ' without columns and the sort below throws, which the catch turns into Errmsg_
                ' and an empty table.
                dt.Merge(TransTable)
            Next

            ' Today's own times are added only when today's weekday appears among the link rows,
            ' and only those later than the current time. The times are compared as strings, so
            ' both must use the same zero-padded format.
            If (From r In dttime Select r.Field(Of String)("dayofweek")).Distinct.ToList.Contains(GlobalVar.dayofweek) Then

                For Each dr As DataRow In dttime.Select("dayofweek='" & GlobalVar.dayofweek & "'")
                    If dr("pointtime").ToString > GlobalVar.Totime Then
                        ' Adding a single value fills the first column, rounddate.
                        dt.Rows.Add(GlobalVar.Todate & " " & dr("pointtime").ToString)
                    End If
                Next
            End If

            ' Sorting the text puts rounds in date order because each value starts with a yyyyMMdd
            ' date, and rounds on the same day then sort by time.
            Dim dvSort As DataView = dt.DefaultView
            dvSort.Sort = "rounddate asc"
            dt = dvSort.ToTable

            dt.TableName = "Delivertime"

            ' Rows are dropped from the end until ctrow remain, which keeps the earliest rounds;
            ' for example, two weekly slots with ctrow 3 produce six generated rows plus any left
            ' for today, and the first three are kept.
            Do Until dt.Rows.Count <= CType(ctrow, Double)
                dt.Rows.RemoveAt(dt.Rows.Count - 1)
            Loop

        Catch ex As Exception
            Errmsg_ = ex.Message
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Builds the base address as protocol, server, a slash, folder and a trailing slash from the
    ''' parameterid 12 row, so a slip name can be appended directly. No row gives an empty string,
    ''' and an exception gives an empty string with Errmsg_ set.
    ''' </summary>
    Friend Function PaySlipUrl() As String
        Dim result As String = ""

        Dim db As New db
        Try
            strSQL = "select picprotocal,serveraddr, folderpath from lib_picparameter where parameterid=12 "
            Dim dt As DataTable = db.GetDatatable(strSQL)
            If dt.Rows.Count > 0 Then
                result = String.Format("{0}{1}/{2}/", dt.Rows(0)("picprotocal").ToString, dt.Rows(0)("serveraddr").ToString, dt.Rows(0)("folderpath").ToString)
            End If

        Catch ex As Exception
            Errmsg_ = ex.Message
            Return ""
        Finally

        End Try

        Return result

    End Function
    ''' <summary>
    ''' Returns the parameterid 12 row with the server, folder and picture credential columns.
    ''' Nothing means an exception, an empty table means the row is absent, and both UploadFile
    ''' overloads treat either one as a missing setting.
    ''' </summary>
    Friend Function MobilePicParameter() As DataTable
        Dim result As New DataTable
        Dim db As New db
        Try
            strSQL = "select serveraddr,folderpath,picusername, picpassword from lib_picparameter where parameterid = 12"
            result = db.GetDatatable(strSQL)
        Catch ex As Exception
            Errmsg_ = ex.Message
            Return Nothing
        Finally

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Converts a Roman numeral by scanning left to right: a symbol followed by a larger one counts
    ''' as their difference and both are consumed, otherwise the symbol counts alone, and the
    ''' collected values are summed. "N" after trimming and upper-casing returns 0, and an empty
    ''' string returns 0 because the loop never runs. Each character is looked up by name in
    ''' RomanDecimal, so any character not in that enum makes Enum.Parse throw, and the exception
    ''' reaches the caller.
    ''' </summary>
    Public Shared Function RomanToInt(strroman As String) As Integer
        ' to handle the case input is combination of lower case & upper case
        ' convert string to upper case
        strroman = strroman.ToUpper.Trim
        If strroman = "N" Then
            Return 0
        Else
            Dim i As Integer = 0
            ' create an array list object to store integer value of each character
            Dim lst As ArrayList = New ArrayList
            While i < strroman.Length

                Dim current_char As Char = strroman.Chars(i)
                Dim value As Integer = CType([Enum].Parse(GetType(RomanDecimal), current_char.ToString()), Integer)
                Dim next_value As Integer = 0
                If i < strroman.Length - 1 Then
                    Dim next_char As Char = strroman.Chars(i + 1)
                    next_value = CType([Enum].Parse(GetType(RomanDecimal), next_char.ToString()), Integer)

                    If next_value > value Then
                        value = next_value - value
                        i += 1
                    End If
                End If
                lst.Add(value)
                i += 1
            End While
            ' Loop through the list to get the sum
            Dim result As Integer = 0
            For Each item As Integer In lst

                result += item
            Next
            Return result
        End If
    End Function

    ''' <summary>
    ''' Decodes the base64 image, saves it under FileDir in a slip or signature folder chosen by
    ''' imagetype, then uploads the saved file to FtpImageUrl/ImageDir with FtpUsr and FtpPwd
    ''' credentials. True means both steps finished, while False leaves the message in Errmsg_ and
    ''' the log. Any imagetype other than PaySlip uses the signature folder locally, but only
    ''' Signature adds /signature to the remote path.
    ''' </summary>
    Friend Function UploadFile(payslip As PaySlipImageData, Optional imagetype As Integer = ImagetypeUpload.PaySlip) As Boolean
        Try
            ' The picture parameter row is checked first, so a missing setting stops the upload
            ' before anything is decoded or written.
            Dim imagedir As DataTable = MobilePicParameter()
            If IsNothing(imagedir) OrElse imagedir.Rows.Count = 0 Then Errmsg_ = "No pic parameter setting was found." : Return False
            Dim imagedata() As Byte = Convert.FromBase64String(payslip.ImageData)
            Dim stream As Stream = New MemoryStream(imagedata) With {.Position = 0}
            ' Image.FromStream throws on data that is not a readable image, so such input fails
            ' before any file is created.
            Dim myImage = System.Drawing.Image.FromStream(stream)
            Dim filepath As String = System.Configuration.ConfigurationManager.AppSettings("FileDir")
            If imagetype = ImagetypeUpload.PaySlip Then
                filepath += "\imageslip\"
            Else
                filepath += "\imageSignature\"
            End If

            If (Not System.IO.Directory.Exists(filepath)) Then
                System.IO.Directory.CreateDirectory(filepath)
            End If
            ' Path.GetFileName keeps only the last segment of the supplied name, so the file lands
            ' directly in the chosen folder.
            Dim imagename As String = Path.GetFileName(payslip.Imagename)
            ' Backslashes are replaced with the platform separator so the same path string works
            ' where the separator differs.
            myImage.Save((filepath + "\" + imagename).Replace("\", Path.DirectorySeparatorChar))
            ' The image is disposed before its stream because a GDI+ image loaded from a stream
            ' needs that stream open for as long as the image lives.
            myImage.Dispose()
            stream.Dispose()

            Dim request As WebClient = New WebClient
            request.UseDefaultCredentials = False
            request.Credentials = New NetworkCredential(System.Configuration.ConfigurationManager.AppSettings("FtpUsr"), System.Configuration.ConfigurationManager.AppSettings("FtpPwd"))

            Dim urlpath As String = System.Configuration.ConfigurationManager.AppSettings("FtpImageUrl")
            Dim imagepath As String = System.Configuration.ConfigurationManager.AppSettings("ImageDir")

            ' The remote name reuses the local file name; WebClient throws when the upload fails,
            ' and the catch records the error.
            Dim responsebyte As Byte() = request.UploadFile(urlpath & "/" & imagepath & If(imagetype = ImagetypeUpload.Signature, "/signature", "") & "/" & imagename, filepath + "\" + imagename)
            request.Dispose()
            Dim responsestr As String = System.Text.Encoding.ASCII.GetString(responsebyte)

        Catch ex As Exception
            Errmsg_ = ex.Message
            GlobalVar._log.Log(ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Follows the same flow as the base64 overload, but for a posted form file. Here the file is
    ''' written with SaveAs before the picture parameter is checked, so a missing setting returns
    ''' False after the local copy already exists.
    ''' </summary>
    Friend Function UploadFile(file As HttpPostedFile, Optional imagetype As Integer = ImagetypeUpload.PaySlip) As Boolean
        Try
            Dim filename As String = Path.GetFileName(file.FileName)
            Dim filepath As String = System.Configuration.ConfigurationManager.AppSettings("FileDir")
            If imagetype = ImagetypeUpload.PaySlip Then
                filepath += "\imageslip\"
            Else
                filepath += "\imageSignature\"
            End If
            If (Not System.IO.Directory.Exists(filepath)) Then
                System.IO.Directory.CreateDirectory(filepath)
            End If
            ' filepath already ends with a separator, so the name is appended directly, and the
            ' full path is reused as the upload source.
            filepath = filepath + filename
            file.SaveAs(filepath)
            Dim imagedir As DataTable = MobilePicParameter()
            If IsNothing(imagedir) OrElse imagedir.Rows.Count = 0 Then Errmsg_ = "No pic parameter setting was found." : Return False

            Dim request As WebClient = New WebClient
            request.UseDefaultCredentials = False
            request.Credentials = New NetworkCredential(System.Configuration.ConfigurationManager.AppSettings("FtpUsr"), System.Configuration.ConfigurationManager.AppSettings("FtpPwd"))

            Dim urlpath As String = System.Configuration.ConfigurationManager.AppSettings("FtpImageUrl")
            Dim imagepath As String = System.Configuration.ConfigurationManager.AppSettings("ImageDir")
            Dim responsebyte As Byte() = request.UploadFile(urlpath & "/" & imagepath & If(imagetype = ImagetypeUpload.Signature, "/signature", "") & "/" & filename, filepath)
            Dim responsestr As String = System.Text.Encoding.ASCII.GetString(responsebyte)
        Catch ex As Exception
            Errmsg_ = ex.Message
            GlobalVar._log.Log(ex.Message)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Marks the request as paid with paymentstatus '1' and stores the slip name as its evidence
    ''' path, passing the name with a 4000-character size. The method returns False and sets Errmsg_
    ''' only when the call throws.
    ''' </summary>
    Friend Function updatePayStatus(requestid As String, slipname As String) As Boolean
        Try
            strSQL = "update lib_nddrequest set paymentstatus='1', paymentevidencepath = :slipname where requestid = :requestid"

            Dim db As New db
            db.Execute(strSQL, {New SQLParam(":slipname", slipname, OracleDbType.Varchar2, 4000),
                                New SQLParam(":requestid", requestid, OracleDbType.Varchar2, 100)})

        Catch ex As Exception
            Errmsg_ = ex.Message
            Return False
        End Try

        Return True
    End Function

End Class
