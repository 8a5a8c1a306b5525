''' <summary>Pickup points and slots, transit and point work, signatures, old record lookup.</summary>
Public Class DeliveryPointsTests
    ' a 1x1 PNG
    Private Const Png As String = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNk+M9QDwADhgGAWjR9awAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' Asks the database rather than the test machine for the day that is `days` after today,
    ''' formatted yyyymmdd in the Thai Buddhist calendar. Expected values then come from the same
    ''' clock the server-side SQL uses. `days` is concatenated into the SQL as a number.
    ''' </summary>
    Private Function ThaiDay(days As Integer) As String
        Return Scalar("select to_char(trunc(sysdate) + " & days & ", 'yyyymmdd', 'NLS_CALENDAR=''THAI BUDDHA''') from dual")
    End Function

    ''' <summary>Points 1111 (type 2, location 1101) and 1112/1113 (type 1); patron 110101; requests 110001/110002 at point 1111 in process p.</summary>
    Private Function Seed(Optional p As Integer = 6) As String
        ' Deletes run first so rows left by an earlier run cannot collide with the inserts or
        ' inflate counts. Point 1111 gets three slots at location 1101: 00:00:00 and 23:59:59 on
        ' today's weekday, and 09:00:00 on tomorrow's. The slot test depends on that layout. Both
        ' requests sit at point 1111 at process p with time 10:00:00. 110001 is one day ahead with
        ' a staff note, 110002 is two days ahead with none, and all three items start at 6.
        Sql("delete from lib_nddpoint where pointid between 1111 and 1113", "delete from lib_nddpointlink where pointid = 1111",
            "delete from lib_nddlocation where locationid = 1101", "delete from lib_parameter where key = 'CirRDroundcount'",
            "delete from lib_nddrequest where requestid in (110001, 110002)", "delete from lib_nddreqitem where requestid in (110001, 110002)",
            "delete from lib_nddpointdeliver where requestid in (110001, 110002)", "delete from lib_nddreqhistory where requestid in (110001, 110002)",
            "delete from lib_ndditemhistory where rditemid between 110011 and 110013", "delete from lib_picparameter where parameterid = 12",
            "delete from lib_ptuser where userid = 110101", "insert into lib_ptuser(userid,memberid) values (110101,110101)",
            "insert into lib_picparameter(parameterid,picprotocal,serveraddr,folderpath) values (12,'ftp://','127.0.0.1','imageslip')",
            "insert into lib_parameter(key,value) values ('CirRDroundcount','3')",
            "insert into lib_nddlocation(locationid,pointdelflag) values (1101,1)",
            "insert into lib_nddpoint(pointid,pointname,pointtype,status) values (1111,'Hall 11',2,1),(1112,'Gate 11',1,1),(1113,'Annex 11',1,1)",
            "insert into lib_nddpointlink(pointid,locationid,dayofweek,pointtime) values (1111,1101,extract(dow from sysdate),'00:00:00'),(1111,1101,extract(dow from sysdate),'23:59:59'),(1111,1101,extract(dow from sysdate + 1),'09:00:00')",
            "insert into lib_nddrequest(requestid,requestcode,requeststatus,rqcurrentprocess,userid,pointid,pointname,pointdelvdate,pointdelvtime,officernote) values " &
            "(110001,'RD110001',1," & p & ",110101,1111,'Hall 11','" & ThaiDay(1) & "','10:00:00','ring first'),(110002,'RD110002',1," & p & ",110101,1111,'Hall 11','" & ThaiDay(2) & "','10:00:00','')",
            "insert into lib_nddreqitem(rditemid,requestid,rdcurrentprocess) values (110011,110001,6),(110012,110001,6),(110013,110002,6)")
        ' Each test uses this officer token for every call it makes after seeding.
        Return Officer()
    End Function

    ''' <summary>
    ''' The detail endpoints return point ids as numbers (1111.0), while DeliveryPoint returns them
    ''' as strings.
    ''' </summary>
    <Fact>
    Sub PointsAndTheirSlotsFromTodayOn()
        Dim tok = Seed()
        Assert.Contains("""POINTNAME"":""Gate 11""", Body(Send("GET", "api/NDDPointInfo", , tok)))
        Assert.Contains("""pointinfo"":[{""POINTID"":1111.0,""POINTNAME"":""Hall 11""", Body(Send("GET", "api/NDDPointInfo/1111", , tok)))
        Assert.Contains("""point"":[{""POINTID"":1111.0", Body(Send("GET", "api/NDDPointShow/1101", , tok)))
        Dim dp = Body(Send("GET", "api/DeliveryPoint", , tok))
        ' A lower bound of 1 requires Annex 11 to be found, and the upper bound requires it before
        ' Gate 11. So point 1113 is listed ahead of 1112 even though its id is higher.
        Assert.InRange(dp.IndexOf("{""POINTID"":""1113"",""POINTNAME"":""Annex 11""}"), 1, dp.IndexOf("{""POINTID"":""1112"",""POINTNAME"":""Gate 11""}"))
        ' Hall 11 is the only type-2 point, so its absence shows DeliveryPoint lists type-1 points
        ' only.
        Assert.DoesNotContain("Hall 11", dp)
        Dim slots = Body(Send("GET", "api/NDDPointTimeShow/1101/1111", , tok))
        ' Slots come back in ascending order from now. Today's 00:00:00 slot has already passed,
        ' so it reappears seven days ahead. 23:59:59 is still ahead today, and tomorrow's 09:00:00
        ' keeps its day. The test therefore assumes it does not run in the last second of a day.
        ' Replace lowers the key so the comparison holds whatever case the column name comes back
        ' in.
        Assert.Equal("{""delivertime"":[{""rounddate"":""" & ThaiDay(0) & " 23:59:59""},{""rounddate"":""" & ThaiDay(1) & " 09:00:00""},{""rounddate"":""" & ThaiDay(7) & " 00:00:00""}]}", slots.Replace("ROUNDDATE", "rounddate"))
        ' Point 1112 has no pointlink rows, so the slot query is empty and the endpoint answers
        ' 204 rather than an empty list.
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/NDDPointTimeShow/1101/1112", , tok).StatusCode)
    End Sub

    ''' <summary>
    ''' The request's process moves 6 → 12 on transit receipt and 12 → 11 on point receipt. Its
    ''' items move 6 → 14 → 13 in step.
    ''' </summary>
    <Fact>
    Sub TransitThenPointReceiveMovesTheRequest()
        Dim tok = Seed()
        ' Receiving both requests for transit under officer 9000 is what makes them appear under
        ' PointIntransitDate/9000 below.
        Assert.Equal(HttpStatusCode.OK, Send("POST", "api/NDDReceivefortransit/9000/110001", , tok).StatusCode)
        Assert.Equal(HttpStatusCode.OK, Send("POST", "api/NDDReceivefortransit/9000/110002", , tok).StatusCode)
        Assert.Equal("12", Scalar("select rqcurrentprocess from lib_nddrequest where requestid = 110001"))
        Assert.Equal("14,14", Scalar("select string_agg(rdcurrentprocess::text, ',') from lib_nddreqitem where requestid = 110001"))
        ' The transit receipt also leaves a history row with condition 18 for the request.
        Assert.Equal("18", Scalar("select condid from lib_nddreqhistory where requestid = 110001"))
        ' There is one date entry per in-transit delivery day: ThaiDay(1) from 110001 and
        ' ThaiDay(2) from 110002.
        Dim dates = Body(Send("GET", "api/PointIntransitDate/9000", , tok))
        Assert.Contains("{""Intransit"":""" & ThaiDay(1) & """", dates)
        Assert.Contains("{""Intransit"":""" & ThaiDay(2) & """", dates)
        Assert.Contains("""IntransitOrder"":""2""", dates)
        ' The day label is built from the test machine's Today in invariant culture and
        ' upper-cased. This check assumes the machine and the database agree on the current day.
        Assert.Contains(Today.AddDays(2).ToString("ddd dd MMM", Globalization.CultureInfo.InvariantCulture).ToUpper, dates)
        ' The order list for one date shows the point and the delivery time seeded on the request.
        Assert.Contains("""POINTNAME"":""Hall 11"",""DELIVERTIME"":""10:00:00"",""ORDERINPOINT"":""1""", Body(Send("GET", "api/PointIntransitOrder/9000/" & ThaiDay(1), , tok)))
        ' Delete then insert leaves exactly one CirRDGrabNotice row holding 60, whatever an
        ' earlier run left.
        Sql("delete from lib_parameter where key = 'CirRDGrabNotice'", "insert into lib_parameter(key,value) values ('CirRDGrabNotice','60')")
        ' Grabbing point 1111 for ThaiDay(2) at 10:00:00 matches only 110002, hence a count of 1.
        Dim grab = Body(Send("POST", "api/NDDGrabOrderInPoint/1111", New With {.Officerid = "9000", .Deliverydate = ThaiDay(2), .Deliverytime = "10:00:00"}, tok))
        Assert.Contains("""Counts"":[{""num"":""1""}]", grab)
        Assert.Contains("""NOTICEFLAG"":0", grab)
        Assert.Contains("""REQUESTCODE"":""RD110002"",""REQUESTID"":110002.0,""USERID"":110101.0", grab)

        ' PointReceive accepts either a request code (RD110001) or a numeric request id (110002)
        ' in the same path position.
        Assert.Equal(HttpStatusCode.OK, Send("POST", "api/NDDPointReceive/9000/RD110001/1111", , tok).StatusCode)
        Assert.Equal(HttpStatusCode.OK, Send("POST", "api/NDDPointReceive/9000/110002/1111", , tok).StatusCode)
        Assert.Equal("11", Scalar("select rqcurrentprocess from lib_nddrequest where requestid = 110001"))
        Assert.Equal("13,13", Scalar("select string_agg(rdcurrentprocess::text, ',') from lib_nddreqitem where requestid = 110001"))
        ' Point receipt adds a lib_nddpointdeliver row of delivertype 1 with status 4. The
        ' signature test relies on this row existing.
        Assert.Equal("4", Scalar("select status from lib_nddpointdeliver where requestid = 110001 and delivertype = 1"))
        Dim orders = Body(Send("GET", "api/PointOrder/1111", , tok))
        Assert.Contains("""REQUESTCODE"":""RD110001"",""REQUESTID"":""110001""", orders)
        Assert.Contains("""REQUESTCODE"":""RD110002""", orders)
        ' With both requests received at the point, nothing is left in transit for officer 9000,
        ' so the date list answers 204.
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/PointIntransitDate/9000", , tok).StatusCode)
    End Sub

    ''' <summary>
    ''' Refused requests must leave items and delivery rows unchanged. The later steps also check
    ''' that failing calls do not leave database sessions behind.
    ''' </summary>
    <Fact>
    Sub RequestsInTheWrongStateOrPointAreRefused()
        ' Seed(4) puts both requests at process 4, which the transit endpoint refuses with its own
        ' message.
        Dim tok = Seed(4)
        Assert.Contains("Please transit item before receive", Body(Send("POST", "api/NDDReceivefortransit/9000/110001", , tok)))
        Sql("update lib_nddrequest set rqcurrentprocess = 1 where requestid = 110001")
        Assert.Contains("must be waiting for transit", Body(Send("POST", "api/NDDReceivefortransit/9000/110001", , tok)))
        ' No request row exists for 119999.
        Assert.Contains("not accept for received", Body(Send("POST", "api/NDDReceivefortransit/9000/119999", , tok)))
        ' Process 1 is neither waiting for point transit nor in transit, so point receive refuses
        ' it.
        Assert.Contains("must be waiting for transit(Point delivery) or Intransit", Body(Send("POST", "api/NDDPointReceive/9000/110001/1111", , tok)))
        Sql("update lib_nddrequest set rqcurrentprocess = 6 where requestid = 110001")
        ' Request 110001 belongs to point 1111, so receiving it at 1112 is refused.
        Assert.Contains("transit point mismatch", Body(Send("POST", "api/NDDPointReceive/9000/110001/1112", , tok)))
        ' Neither refusal touched the items or wrote a point delivery row.
        Assert.Equal("6,6", Scalar("select string_agg(rdcurrentprocess::text, ',') from lib_nddreqitem where requestid = 110001"))
        Assert.Equal("0", Scalar("select count(*) from lib_nddpointdeliver where requestid = 110001"))
        ' at process 6 with no item in state 6: refused, and its transaction not left open
        Sql("update lib_nddreqitem set rdcurrentprocess = 14 where requestid = 110001")
        ' The check compares this count before and after the call. It assumes no other session
        ' changes the count in between.
        Dim idle = "select count(*) from pg_stat_activity where datname = current_database() and state = 'idle in transaction'"
        Dim before = Scalar(idle)
        ' A request at process 6 whose items are all at 14 makes the transit receipt fail with
        ' 500. An unchanged idle-in-transaction count shows the failure did not leave a
        ' transaction open.
        Assert.Equal(HttpStatusCode.InternalServerError, Send("POST", "api/NDDReceivefortransit/9000/110001", , tok).StatusCode)
        Assert.Equal(before, Scalar(idle))
        ' Items at 7 under a request at 6 make point receive fail. Here the whole session count of
        ' the database is compared, and the request must still be at process 6 afterwards.
        Sql("update lib_nddreqitem set rdcurrentprocess = 7 where requestid = 110001")
        Dim open = Scalar("select count(*) from pg_stat_activity where datname = current_database()")
        Assert.Equal(HttpStatusCode.InternalServerError, Send("POST", "api/NDDPointReceive/9000/110001/1111", , tok).StatusCode)
        Assert.Equal(open, Scalar("select count(*) from pg_stat_activity where datname = current_database()"))
        Assert.Equal("6", Scalar("select rqcurrentprocess from lib_nddrequest where requestid = 110001"))
    End Sub

    ''' <summary>
    ''' 110001 carries the note 'ring first', so it is returned. 110002 has an empty note and gives
    ''' 204. A non-numeric id is answered with 400.
    ''' </summary>
    <Fact>
    Sub StaffNoteOfAnActiveRequest()
        Dim tok = Seed()
        Assert.Equal("{""Requestid"":""110001"",""jn"":""ring first""}", Body(Send("GET", "api/NDDGetStaffNote/110001", , tok)))
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/NDDGetStaffNote/110002", , tok).StatusCode)
        Assert.Equal(HttpStatusCode.BadRequest, Send("GET", "api/NDDGetStaffNote/x", , tok).StatusCode)
    End Sub

    <Fact>
    Sub SignatureIsSavedSentAndRecorded()
        Dim tok = Seed()
        Send("POST", "api/NDDReceivefortransit/9000/110001", , tok)
        Send("POST", "api/NDDPointReceive/9000/110001/1111", , tok)
        ' The request has been through transit and point receipt first, so its delivery rows exist
        ' when the signature arrives.
        Assert.Equal(HttpStatusCode.OK, Send("POST", "api/NDDUploadSignatureBase64/110001", New With {.Imagename = "s110001.png", .ImageData = Png}, tok).StatusCode)
        ' The file path combines the folder 'imageslip' seeded in lib_picparameter 12 with a
        ' signature subfolder and the given image name.
        Assert.True(IO.File.Exists("/tmp/lorvatia-ftp/root/imageslip/signature/s110001.png"))
        ' Without a delivery id, the name is stamped on two delivery rows of the request, one of
        ' them the delivertype 2 row read next.
        Assert.Equal("2", Scalar("select count(*) from lib_nddpointdeliver where requestid = 110001 and signature = 's110001.png'"))
        Dim id = Scalar("select deliverid from lib_nddpointdeliver where requestid = 110001 and delivertype = 2")
        ' With a delivery id in the path, only that row's signature is replaced.
        Assert.Equal(HttpStatusCode.OK, Send("POST", "api/NDDUploadSignatureBase64/110001/" & id, New With {.Imagename = "t110001.png", .ImageData = Png}, tok).StatusCode)
        Assert.Equal("t110001.png", Scalar("select signature from lib_nddpointdeliver where deliverid = " & id))
        ' A body without ImageData is a bad request. When ImageData is present but not usable, the
        ' call gets past that check and fails with 500.
        Assert.Equal(HttpStatusCode.BadRequest, Send("POST", "api/NDDUploadSignatureBase64/110001", New With {.Imagename = "u.png"}, tok).StatusCode)
        Assert.Equal(HttpStatusCode.InternalServerError, Send("POST", "api/NDDUploadSignatureBase64/110001", New With {.Imagename = "u.png", .ImageData = "bm90IGFuIGltYWdl"}, tok).StatusCode)
    End Sub

    ''' <summary>
    ''' Old delivery records live in lib_nddrecord, lib_nddhistory and lib_nddprocess, separate from
    ''' the request tables above. The test builds one item and two records for patron 110101 at
    ''' point 1111, with history only on 110201.
    ''' </summary>
    <Fact>
    Sub OldRecordListInfoAndTracking()
        Dim tok = Officer()
        Sql("delete from lib_nddrecord where userid = 110101", "delete from lib_nddhistory where ddrecid in (110201, 110202)",
            "delete from lib_nddprocess where processid = 1101", "delete from lib_item where itemid = 110301", "delete from lib_bibinfo where bibid = 'b110301'",
            "delete from lib_nddpoint where pointid = 1111", "insert into lib_nddpoint(pointid,pointname,pointtype,status) values (1111,'Hall 11',2,1)",
            "insert into lib_bibinfo(bibid,title) values ('b110301','Old Maps')", "insert into lib_item(itemid,barcode,bibid) values (110301,'OM-1','b110301')",
            "insert into lib_nddprocess(processid,actdetail,displaytext,editflag,deleteflag) values (1101,'Sent','by',0,1)",
            "insert into lib_nddrecord(ddrecid,userid,itemid,requestcode,ddpointid,ddcurrentprocess,requestdate) values (110201,110101,110301,'OLD110201',1111,1101,'25690101'),(110202,110101,110301,'OLD110202',1111,1101,'25690102')",
            "insert into lib_nddhistory(ddrecid,ddhisdate,ddhistime,userflag,actpersonid,ddactid,ddprocessid) values (110201,'25690101','100000',1,9000,3,1101),(110201,'25690102','100000',1,9000,8,1101)")
        Dim list = Body(Send("GET", "api/NDDRequest/110101", , tok))
        Assert.Contains("""REQUESTCODE"":""OLD110201""", list)
        Assert.Contains("""REQUESTCODE"":""OLD110202""", list)
        Assert.Contains("""DDPOINTNAME"":""Hall 11""", list)
        ' The info row joins record, item and bib for the title, and process 1101 for its text and
        ' edit and delete flags.
        Dim info = Body(Send("GET", "api/NDDRequestInfo/110201", , tok))
        Assert.Contains("""TITLE"":""Old Maps""", info)
        Assert.Contains("""DDCURRENTPROCESS"":""Sent"",""EDITFLAG"":0.0,""DELETEFLAG"":1.0", info)
        Dim track = Body(Send("GET", "api/NDDTrackingInfo?Requestcode=OLD110201", , tok))
        Assert.Contains("""ddrequest"":[{""BARCODE"":""OM-1""", track)
        ' The first tracking entry is the later of the two history rows, so tracking lists newest
        ' first.
        Assert.Contains("""tracking"":[{""DDHISDATE"":""25690102""", track)
        Assert.Contains("""ICONFLAG"":5", track)
        ' An unknown request code gives 204.
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/NDDTrackingInfo?Requestcode=NONE11", , tok).StatusCode)
    End Sub
End Class
