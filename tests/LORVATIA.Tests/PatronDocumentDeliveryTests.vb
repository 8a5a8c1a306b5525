''' <summary>Document delivery for patrons (patron 100101, location 1001).</summary>
Public Class PatronDocumentDeliveryTests
    ''' <summary>
    ''' Patron id used in every URL path; it matches the active user 100101 that Base seeds with
    ''' patron type 1091 at location 1001.
    ''' </summary>
    Private Const U As String = "100101"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so this initialiser runs once per test and every
    ''' request in that test reuses the same token.
    ''' </summary>
    Private tok As String = Officer()

    ''' <summary>
    ''' Resets and seeds all rows these tests read, deleting before inserting so reruns start from
    ''' the same state. maxoccup goes into lib_ptpolicy for patron type 1091, and
    ''' SubmitRefusesBlockedPatronsQuotaAndBadInput passes 1 so two baskets exceed it. Item 100201
    ''' is available with unit 2 and copy 1, 100202 has status 6, and 100203 has status 3, which the
    ''' basket checks treat as out of service. User 100102 has userstatus 0. Delivery type 3 (Home)
    ''' has flag 0, so it is absent from the NDDType list.
    ''' </summary>
    Private Sub Base(Optional maxoccup As Integer = 3)
        Sql("delete from lib_addprovince where provinceid in (1001,1002)", "delete from lib_adddistrict where provinceid in (1001,1002)", "delete from lib_addpostcode where districtid=10011",
            "insert into lib_addprovince values(1001,'PA'),(1002,'PB')", "insert into lib_adddistrict values(10011,'DA',1001),(10012,'DB',1001),(10021,'DC',1002)", "insert into lib_addpostcode values('10100',10011),('10101',10011)",
            "delete from lib_nddtype where ddtypeid<4", "insert into lib_nddtype values(1,'F','File',1,0),(2,'P','Point',1,20),(3,'H','Home',0,50)",
            "delete from lib_nddrequesttype where ddreqtypeid<4", "insert into lib_nddrequesttype values(1,'Real','',1,'',0,0,null),(2,'Copy','',1,'agree copy',2.5,20,5),(3,'File','',1,'',1,100,1)",
            "delete from lib_location where locationid=1001", "insert into lib_location(locationid,locationinitial) values(1001,'L10')",
            "delete from lib_nddlocation where locationid=1001", "insert into lib_nddlocation values(1001,1,35,1,1,1,1)",
            "delete from lib_ptuser where userid in (100101,100102)", "insert into lib_ptuser(userid,pttypeid,locationid,userstatus) values(100101,1091,1001,1),(100102,1091,1001,0)",
            "delete from lib_nddpatrontype where patrontypeid=1091", "insert into lib_nddpatrontype values(1091)",
            "delete from lib_ddprivilege where pttypeid=1091", "insert into lib_ddprivilege values(1091,5,2)",
            "delete from lib_ptpolicy where pttypeid=1091", "insert into lib_ptpolicy values(1031," & maxoccup & ",1001,1091)",
            "delete from lib_item where itemid between 100201 and 100203", "delete from lib_bibinfo where bibid='b10201'", "insert into lib_bibinfo(bibid,title) values('b10201','Book Ten')",
            "insert into lib_item(itemid,barcode,bibid,unit,copy,callno,itemclassid,locationid,collectionid,itemstatusid) values(100201,'X1','b10201','2',1,'QA',1031,1001,1041,1),(100202,'X2','b10201','',0,'QA',1031,1001,1041,6),(100203,'X3','b10201','',0,'QA',1031,1001,1041,3)",
            "delete from lib_nddbasket where userid in (100101,100102)", "delete from lib_nddrequest where userid in (100101,100102)", "delete from lib_circulation where userid in (100101,100102)",
            "delete from lib_nddreqprocess where reqprocessid in (1,2)", "insert into lib_nddreqprocess values(1,'Sent',1),(2,'Cancelled',0)",
            "delete from lib_nddreqcondition where condid in (1,4)", "insert into lib_nddreqcondition values(1,'Send',1),(4,'Cancel',2)",
            "delete from lib_parameter where key in ('NDDContact','RdRequestAlert','grpsumcir','CONTINUEIFNOTPAID','CONTINUERDREQUEST','CirRDdiffdatetransit')",
            "insert into lib_parameter values('NDDContact','Call 10'),('RdRequestAlert','Alert 10'),('CONTINUEIFNOTPAID','0'),('CONTINUERDREQUEST','0'),('CirRDdiffdatetransit','2')")
    End Sub

    ''' <summary>A request of location 1001 and its items "rditemid,process,itemid,cirid[,changeflag];…".</summary>
    Private Sub Request(id As String, process As Integer, Optional ddtypeid As Integer = 2, Optional items As String = "")
        ' Clears this request's items and history first, so a test can rebuild the same id. The
        ' header is always status 1, owned by 100101 at location 1001, with totalcost 0 and
        ' unpaid; callers set other columns afterwards with Sql.
        Sql("delete from lib_nddreqitem where requestid=" & id, "delete from lib_nddreqhistory where requestid=" & id,
            "insert into lib_nddrequest(requestid,requestcode,requeststatus,rqcurrentprocess,userid,ddtypeid,locationid,totalcost,paymentstatus) values(" & id & ",'RD" & id & "',1," & process & ",100101," & ddtypeid & ",1001,0,0)")
        ' Each semicolon-separated entry is "rditemid,process,itemid,cirid[,changeflag]". Empty
        ' entries are dropped, so the default "" creates a request with no items.
        For Each it In items.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            ' Fields are pasted into SQL unquoted, so a missing itemid or cirid must be written as
            ' the literal null, as in "100413,1,null,null".
            Dim f = it.Split(","c)
            ' Every item is inserted as request type 1 with rdstatus 1. changeflag defaults to 0
            ' when the fifth field is absent, so "100422,3,null,null,1" marks only that item as
            ' changed.
            Sql("delete from lib_ndditemhistory where rditemid=" & f(0), "insert into lib_nddreqitem(rditemid,requestid,ddreqtypeid,rdstatus,rdcurrentprocess,itemid,cirid,changeflag) values(" & f(0) & "," & id & ",1,1," & f(1) & "," & f(2) & "," & f(3) & "," & If(f.Length > 4, f(4), "0") & ")")
        Next
    End Sub

    ''' <summary>
    ''' Authenticated GET under api/, returning the raw body so tests can compare exact JSON text.
    ''' </summary>
    Private Function G(url As String) As String
        Return Body(Send("GET", "api/" & url, , tok))
    End Function

    ''' <summary>
    ''' Adds one basket entry for patron U. All entries use pages 1-4, copy 1 and material type 1.
    ''' format is the delivery format 1-3, and jmarc replaces item for journal entries.
    ''' </summary>
    Private Function Basket(format As String, item As String, fee As String, Optional jmarc As String = "") As String
        Dim txt = Body(Send("PUT", "api/NDDAddBasket/" & U, New With {.DDFORMAT = format, .ITEMID = item, .JMARCID = jmarc, .PAGE = "1-4", .COPYNUM = "1", .FEE = fee, .MATTYPEID = "1"}, tok))
        ' On success this returns only the new ddinbasketid parsed from the JSON. Otherwise it
        ' returns the whole body, so callers can either chain ids into a comma list or assert on
        ' the error message.
        Return If(txt.Contains("""True"""), Text.RegularExpressions.Regex.Match(txt, """ddinbasketid"":""(\d+)""").Groups(1).Value, txt)
    End Function

    ''' <summary>
    ''' baskets is a comma-separated id list placed in the path. ddtypeid defaults to 3 (Home),
    ''' which is why headers read "Home From L10". The posted TOTALCOST of 999 does not reach the
    ''' stored totals checked later.
    ''' </summary>
    Private Function AddRequest(userid As String, baskets As String, Optional ddtypeid As String = "3") As String
        Return Body(Send("POST", "api/NDDAddRequest/" & userid & "/" & baskets, New With {.DDTYPEID = ddtypeid, .ADDRESS = "1 Road", .DISTRICTID = "10011", .PROVINCEID = "1001", .POSTCODE = "10100", .TEL = "0801", .EMAIL = "a@x.org", .TOTALCOST = "999"}, tok))
    End Function

    <Fact>
    Sub ReferenceDataAndFees()
        Base()
        ' Provinces come back ordered by id, so PA is followed directly by PB.
        Assert.Contains("""PROVINCENAME"":""PA""},{""PROVINCEID"":1002.0,""PROVINCENAME"":""PB""}", G("NDDProvince"))
        Assert.Equal("[{""PROVINCEID"":1002.0,""PROVINCENAME"":""PB""}]", G("NDDProvince/1002"))
        Assert.Contains("""DC""", G("NDDDistrict"))
        Assert.Equal("[{""DISTRICTID"":10011.0,""DISTRICTNAME"":""DA"",""PROVINCEID"":1001.0},{""DISTRICTID"":10012.0,""DISTRICTNAME"":""DB"",""PROVINCEID"":1001.0}]", G("NDDDistrictbyProvince?provinceid=1001"))
        Assert.Equal("[{""POSTCODE"":""10100"",""DISTRICTID"":10011.0},{""POSTCODE"":""10101"",""DISTRICTID"":10011.0}]", G("NDDPostcode?districtid=10011"))
        Assert.Equal("[{""DDTYPEID"":1.0,""DDTYPENAMETHAI"":""F"",""DDTYPENAMEENG"":""File""},{""DDTYPEID"":2.0,""DDTYPENAMETHAI"":""P"",""DDTYPENAMEENG"":""Point""}]", G("NDDType"))
        ' Type 3 was seeded with its open flag 0, so asking for it by id gives no content rather
        ' than a row.
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/NDDType/3", , tok).StatusCode)
        Assert.Contains("""DDREQTYPE"":""Copy""", G("NDDRequestType/2"))
        Assert.Equal("""agree copy""", G("NDDAgreement/2"))
        Assert.Equal("[{""DDTYPEID"":2.0,""DDTYPENAMETHAI"":""P"",""DEFAULTCOST"":20.0}]", G("NDDTypeDefaultPayment/2"))
        ' The unfiltered list still includes type 1, whose default cost 0 was seeded.
        Assert.Contains("""DEFAULTCOST"":0.0},{", G("NDDTypeDefaultPayment"))
        Assert.Equal("[{""DDREQTYPEID"":2.0,""COSTRATE"":2.5,""MAXTOTALCOST"":20.0}]", G("NDDFeePolicy/2"))
        Assert.Contains("""DDREQTYPEID"":3.0", G("NDDFeePolicy"))
        ' The expected fees follow COSTRATE 2.5 with a MAXTOTALCOST of 20 for copies: 3 pages ×
        ' 2.5 = 7.5, and 12 pages × 2.5 = 30 is capped to 20.
        Assert.Equal("[{""result"":""True"",""Fee"":""7.5""}]", G("NDDCopyFee/3"))
        Assert.Equal("[{""result"":""True"",""Fee"":""20""}]", G("NDDCopyFee/12"))
        ' File type 3 has rate 1 and cap 100, so 4 pages cost 4.
        Assert.Equal("[{""result"":""True"",""Fee"":""4""}]", G("NDDFileFee/4"))
        Assert.Equal("[{""result"":""True"",""Fee"":""0""}]", G("NDDRealItemFee"))
        Assert.Contains("{""LOCATIONID"":1001.0,""SHIPPINGCOST"":35.0}", G("NDDShippingCost"))
        ' 35 is the shipping cost seeded in lib_nddlocation for location 1001.
        Assert.Equal("35.0", G("NDDShippingCost/1001"))
        Assert.Equal("""Call 10""", G("NDDLibraryContact"))
        ' Base deletes the grpsumcir parameter, so group summing reads as false here.
        Assert.Equal("false", G("Groupsumcir"))
        Assert.Equal("""Alert 10""", G("RDRequestAlert"))
        Assert.Equal("[{""url"":""http://127.0.0.1:8080/images/imageslip""}]", G("NDDPayslipURL"))
    End Sub

    <Fact>
    Sub EligibilityAndQuota()
        Base()
        ' Two delivery records exist for the patron, one with status 1 and one with 0. Item class
        ' 1031 and collection 1041 get delivery flags that the NDDRequestTypeOpen/100201 check
        ' reads back.
        Sql("delete from lib_nddrecord where userid=100101", "insert into lib_nddrecord(ddrecid,userid,ddrecstatus) values(100501,100101,1),(100502,100101,0)",
            "delete from lib_ndditemclass where itemclassid=1031", "insert into lib_ndditemclass values(1031,1,1,0)", "delete from lib_nddcollection where collectionid=1041", "insert into lib_nddcollection values(1041,1,0,1)")
        ' The privilege row gives quota 5 and priority 2. The remaining quota of 4 is 5 minus the
        ' one record with status 1. 100199 is not a seeded user, so it gets false and priority 0.
        Assert.Equal("true|false|5|4|2|0", String.Join("|", G("NDDUserPrivilege/" & U), G("NDDUserPrivilege/100199"), G("NDDUserQuota/" & U), G("NDDUserRemainingQuota/" & U), G("NDDUserPriority/" & U), G("NDDUserPriority/100199")))
        Dim ok = "{""Result"":[{""result"":""True"",""Message"":""""}]}"
        Dim b = Basket("1", "100201", "0")
        ' A single real-item basket is within every limit.
        Assert.Equal(ok, G("NDDRDQuota/" & U & "/" & b))
        ' Group quota: classes 1031 and 1032 share group 1091's limit.
        Sql("update lib_item set itemclassid=1032 where itemid=100202", "delete from lib_itemclass where itemclassid in (1031,1032)", "delete from lib_itemclassgrp where grpid=1091", "delete from lib_itemclassgrpoccup where grpid=1091",
            "insert into lib_itemclassgrp values(1091)", "insert into lib_itemclass(itemclassid,grpid) values(1031,1091),(1032,1091)", "insert into lib_itemclassgrpoccup values(1091,2,1001,1091)", "insert into lib_parameter values('grpsumcir','1')")
        ' Item 100202 was moved to class 1032 in the same group, so the two baskets now count
        ' together against group 1091's maxcirnum of 2.
        b &= "," & Basket("1", "100202", "0")
        Assert.Equal(ok, G("NDDRDQuota/" & U & "/" & b))
        ' Lowering the group limit to 1 makes the same two baskets exceed it.
        Sql("update lib_itemclassgrpoccup set maxcirnum=1 where grpid=1091")
        Assert.Equal("{""Result"":[{""result"":""False"",""Message"":""The request exceed the maximum number of quota.""}]}", G("NDDRDQuota/" & U & "/" & b))
        Assert.Equal(ok, G("NDDAllowIfNotPaid/" & U))
        Assert.Equal(ok, G("NDDAllowIfNotReceived/" & U))
        Assert.Equal("[{""realitemflag"":""0"",""copyflag"":""1"",""fileflag"":""1""}]", G("NDDRequestTypeOpen"))
        Assert.Contains("""REALITEMFLAG"":1.0,""COPYFLAG"":0.0,""FILEFLAG"":0.0}]", G("NDDRequestTypeOpen/100201"))
        Assert.Equal("{""NDDtypeOpen"":[{""LOCATIONID"":1001.0,""LOCATIONNAME"":""L10"",""HOMEDELFLAG"":0.0,""POINTDELFLAG"":0.0,""FILEDELFLAG"":1.0}]}", G("NDDTypeOpen/1001"))
        Request("100301", 1)
        Request("100302", 6)
        Sql("update lib_nddrequest set totalcost=50 where requestid=100301")
        ' The two bodies are concatenated, so this passes if either check refuses.
        Assert.Contains("""False""", G("NDDAllowIfNotPaid/" & U) & G("NDDAllowIfNotReceived/" & U))
        ' Setting both continue parameters to 1 lets the patron go on despite the unpaid and
        ' unreceived requests.
        Sql("update lib_parameter set value='1' where key in ('CONTINUEIFNOTPAID','CONTINUERDREQUEST')")
        Assert.Equal(ok & ok, G("NDDAllowIfNotPaid/" & U) & G("NDDAllowIfNotReceived/" & U))
    End Sub

    <Fact>
    Sub ContactIsSeenByTheNextGet()
        Base()
        ' Point 1061 is active with a map path. Point 1062 has status 0 and no map path, which is
        ' used at the end of this test.
        Sql("delete from lib_nddcontact where userid=100101", "delete from lib_nddpoint where pointid in (1061,1062)", "insert into lib_nddpoint(pointid,pointname,pointtype,mappath,status) values(1061,'Gate',1,'m',1),(1062,'Old',1,'',0)")
        ' The contact row was deleted above, so there is no address yet.
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/NDDMemberAddress/" & U, , tok).StatusCode)
        Assert.Equal(HttpStatusCode.Created, Send("POST", "api/NDDMemberAddress/" & U, New With {.address = "1 Road", .provinceid = "1001", .districtid = "10011", .postcode = "10100", .tel = "0801", .email = "a@x"}, tok).StatusCode)
        ' A postcode field holding two values must fail with 500, and the next assertion shows the
        ' first address is still stored unchanged.
        Assert.Equal(HttpStatusCode.InternalServerError, Send("POST", "api/NDDMemberAddress/" & U, New With {.address = "2 Road", .provinceid = "1001", .districtid = "10011", .postcode = "10100 10100", .tel = "0801", .email = "a@x"}, tok).StatusCode)
        Assert.Equal("[{""USERID"":""100101"",""ADDRESS"":""1 Road"",""PROVINCEID"":""1001"",""PROVINCENAME"":""PA"",""DISTRICTID"":""10011"",""DISTRICTNAME"":""DA"",""POSTCODE"":""10100"",""TEL"":""0801"",""EMAIL"":""a@x""}]", G("NDDMemberAddress/" & U))
        Assert.Equal(HttpStatusCode.Created, Send("POST", "api/NDDMemberEmail/" & U, New With {.email = "b@x"}, tok).StatusCode)
        Assert.Equal("[{""USERID"":""100101"",""EMAIL"":""b@x""}]", G("NDDMemberEmail/" & U))
        Assert.Equal(HttpStatusCode.Created, Send("POST", "api/NDDMemberPoint/" & U, New With {.pointid = "1061"}, tok).StatusCode)
        Assert.Equal("[{""USERID"":""100101"",""POINTID"":1061.0,""POINTNAME"":""Gate"",""POINTTYPE"":1.0,""MAPPATH"":""m""}]", G("NDDMemberPoint/" & U))
        Assert.Contains("""ADDRESS"":""1 Road""", G("NDDMemberAddress/" & U))
        ' After choosing the inactive point 1062, reading the member point gives no content.
        Send("POST", "api/NDDMemberPoint/" & U, New With {.pointid = "1062"}, tok)
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/NDDMemberPoint/" & U, , tok).StatusCode)
    End Sub

    <Fact>
    Sub BasketAddEditRemoveAndList()
        Base()
        ' b1 is a real item and b2 a file request, so the list splits them into the RealItemCopy
        ' and File sections.
        Dim b1 = Basket("1", "100201", "0"), b2 = Basket("3", "100202", "5")
        Dim list = G("NDDBasketlist/" & U)
        Assert.Contains("{""Counts"":[{""num"":""2""}],""RealItemCopy"":[{""TITLE"":""Book Ten"",""DDFORMAT"":1,""DDFORMATSTR"":""Real Item""", list)
        ' CALLNOSHOW is assembled from callno QA, unit 2 and copy 1 of item 100201.
        Assert.Contains("""CALLNOSHOW"":""QA/Unit 2/Copy 1"",""LOCATIONINITIAL"":""L10"",""LOCATIONACTIVE"":""1""", list)
        Assert.Contains("""File"":[{""TITLE"":""Book Ten"",""DDFORMAT"":3,", list)
        Assert.Equal("2", G("NDDBasketCount/" & U))
        ' Editing changes b2 from file (3) to copy (2), and the next lines check the new format
        ' label, page range and fee.
        Assert.Equal("[{""result"":""True"",""message"":""""}]", Body(Send("PUT", "api/NDDEditBasket/" & U & "/" & b2, New With {.DDFORMAT = "2", .PAGE = "2-9", .FEE = "20"}, tok)))
        Assert.Contains("""DDFORMATSTR"":""Copy""", G("NDDBasket/" & b2))
        Assert.Contains("""PAGE"":""2-9"",""COPYNUM"":1.0,""FEE"":20.0", G("NDDBasket/" & b2))
        Assert.Equal("[{""result"":""True"",""message"":""""}]", Body(Send("PUT", "api/NDDRemovefromBasket/" & U & "/" & b1, , tok)))
        Assert.Equal("1", G("NDDBasketCount/" & U))
        ' A journal basket inserted directly, with no item id, still counts, raising the count
        ' back to 2.
        Sql("insert into lib_nddbasket(ddinbasketid,ddformat,inbasketst,userid,jmarcid) values(100299,2,1,100101,'j10')")
        Assert.Equal("2", G("NDDBasketCount/" & U))
        ' b1 was removed above, so looking it up gives no content.
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/NDDBasket/" & b1, , tok).StatusCode)
        ' Each case is "format,item,fee,expected message". Format 4 is outside the seeded 1-3, the
        ' fee passes 999999, 100299 is not a seeded item, and item 100203 has status 3.
        For Each c In {"4,100201,0,ddformat not accept", "1,100201,1000000,Fee must be 0 - 999999", "1,100299,0,Item not found", "1,100203,0,Current Item status is out of service", "1,100201,0,Duplicate item"}
            Dim f = c.Split(","c)
            ' b1 was removed earlier, so 100201 is added once here to make the following add a
            ' duplicate.
            If f(3) = "Duplicate item" Then Basket("1", "100201", "0")
            Assert.Contains("""result"":""False"",""message"":""" & f(3), Basket(f(0), f(1), f(2)))
        Next
        ' Eight journal file baskets with distinct jmarc ids are added in parallel. Each must
        ' still return a numeric id, meaning none came back as an error body.
        Dim adds = Enumerable.Range(0, 8).Select(Function(i) Threading.Tasks.Task.Run(Function() Basket("3", "", "1", "jc" & i))).ToArray()
        Assert.All(adds, Sub(t) Assert.Matches("^\d+$", t.Result))
    End Sub

    <Fact>
    Sub PageFormatsCountRomanAndArabicPages()
        ' Each case is "input|result|message|pages". Roman and Arabic numbers count separately and
        ' repeats are dropped: i-v gives 5, 1-3 gives 3, and 10 gives 1, while the extra 3 and iv
        ' are already covered, so the total is 9.
        For Each c In {"i-v, 1-3, 3, 10, iv|True||9", "ix-xii|True||4", "1-a|False|Page must be number", "5-2|False|Wrong format", "1-2-3|False|Wrong format", "0|False|Page no. can not be zero.", "1.5|False|Decimal value not accept"}
            Dim f = c.Split("|"c)
            ' countpage appears in the expected JSON only when the case has a fourth field, that
            ' is, only for valid inputs.
            Assert.Contains("[{""result"":""" & f(1) & """,""message"":""" & f(2) & """" & If(f.Length > 3, ",""countpage"":""" & f(3) & """}]", ""), G("NDDCheckPageformat?page=" & Uri.EscapeDataString(f(0))))
        Next
    End Sub

    <Fact>
    Sub SubmitMakesOneRequestPerFormatGroupWithCodesFeesAndHistory()
        Base()
        ' One basket for each format 1-3; the journal file basket has no item.
        Dim b = {Basket("1", "100201", "0"), Basket("2", "100202", "10"), Basket("3", "", "5", "j10")}
        ' The journal basket must still carry location 1001 even though it names no item.
        Assert.Equal("1001", Scalar("select locationid from lib_nddbasket where ddinbasketid=" & b(2)))
        Assert.Contains("{""Result"":[{""result"":""True"",""Message"":""""}],""RequestHeader"":[{""HEADERDSP"":""Home From L10""", AddRequest(U, String.Join(", ", b)))
        ' n is the highest five-digit suffix among other users' request codes, so this patron's
        ' two new codes are expected to be n+1 and n+2 after the prefix RD1001.
        Dim n = CInt(Scalar("select nvl(max(substr(requestcode,-5)),0) from lib_nddrequest where userid<>100101"))
        ' Two requests result. The totals are consistent with shipping 35 plus basket fees:
        ' 35+0+10 = 45 for the real and copy group, and 35+5 = 40 for the file. Both start in
        ' process 1, unpaid, with the posted email.
        Assert.Equal(String.Format("RD1001{0:00000}:45:1:0:a@x.org,RD1001{1:00000}:40:1:0:a@x.org", n + 1, n + 2), Scalar("select string_agg(requestcode||':'||totalcost||':'||rqcurrentprocess||':'||paymentstatus||':'||sendfileemail, ',' order by requestcode) from lib_nddrequest where userid=100101"))
        ' Each of the three items starts in process 1 with one item history row of act 1.
        Assert.Equal("1:1:1,2:1:1,3:1:1", Scalar("select string_agg(ddreqtypeid||':'||rdcurrentprocess||':'||h.actid, ',' order by ddreqtypeid) from lib_nddreqitem i join lib_nddrequest r using(requestid) join lib_ndditemhistory h using(rditemid) where r.userid=100101"))
        Assert.Equal("1,1", Scalar("select string_agg(condid::text, ',') from lib_nddreqhistory h join lib_nddrequest r using(requestid) where r.userid=100101 and h.userflag=2"))
        ' Submission puts both requested items into status 27.
        Assert.Equal("27,27", Scalar("select string_agg(itemstatusid::text, ',') from lib_item where itemid in (100201,100202)"))
        ' Submitted baskets leave the basket, so the count has no content.
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/NDDBasketCount/" & U, , tok).StatusCode)
        ' A consumed basket id cannot be submitted again.
        Assert.Contains("DDINBASKETID not found or DDINBASKETID not active", AddRequest(U, b(0)))
    End Sub

    <Fact>
    Sub SubmitRefusesBlockedPatronsQuotaAndBadInput()
        Base(1)
        ' With Base(1) the policy allows one item, so two real-item baskets exceed the quota.
        Dim b = Basket("1", "100201", "0") & "," & Basket("1", "100202", "0")
        Dim quota = "The request exceed the maximum number of quota."
        ' A refused submit returns an empty RequestHeader array.
        Assert.Contains("""result"":""False"",""Message"":""" & quota & """}],""RequestHeader"":[]", AddRequest(U, b))
        Assert.Contains("""result"":""False"",""Message"":""" & quota, G("NDDRDQuota/" & U & "/" & b))
        ' Appending ";1" makes the id list fail the numbers-only check.
        Assert.Contains("ddbasketid must contain only numbers", AddRequest(U, b & ";1"))
        Assert.Contains("ddformat not accept", AddRequest(U, b, "7"))
        ' User 100102, who has userstatus 0, is also given a loan of 100201 before submitting.
        Sql("insert into lib_circulation(cirid,itemid,userid,duedate) values(100901,100201,100102,'25000101')")
        Assert.Contains("Delivery request is not allowed for user", AddRequest("100102", b))
        ' Both baskets are converted to copy format, and copy now allows only one request.
        Sql("update lib_nddrequesttype set maxrequest=1 where ddreqtypeid=2", "update lib_nddbasket set ddformat=2 where userid=100101")
        Assert.Contains(quota, AddRequest(U, b))
        ' Status 2 makes 100201 out of service, checked with only the first basket id.
        Sql("update lib_item set itemstatusid=2 where itemid=100201")
        Assert.Contains("out of service", AddRequest(U, b.Split(","c)(0)))
        ' None of the refused submissions left a request row behind.
        Assert.Equal("0", Scalar("select count(*) from lib_nddrequest where userid=100101"))
    End Sub

    <Fact>
    Sub RequestsAndTracking()
        Base()
        ' 100311 is a home request with one real item. 100312 is a point request with a real item
        ' and a journal item whose jmarc id is set below.
        Request("100311", 1, 3, "100411,1,100201,null")
        Request("100312", 2, 2, "100412,1,100202,null;100413,1,null,null")
        Sql("update lib_nddrequest set requestdate='25690101' where requestid=100312", "update lib_nddreqitem set jmarcid='j10' where rditemid=100413",
            "delete from lib_srljfilter where jmarcid='j10'", "insert into lib_srljfilter values('j10','Journal Ten')", "delete from lib_nddprocess where processid=1", "insert into lib_nddprocess(processid,actdetail) values(1,'Waiting')",
            "insert into lib_nddreqhistory(requestid,userflag,actpersonid,condid,hisdate,histime) values(100312,2,100101,1,'25690101','090000'),(100312,2,100101,4,'25690101','100000')",
            "update lib_nddrequest set pointid=1061, pointname='Gate', pointdelvdate='25690102', pointdelvtime='1000' where requestid=100311")
        ' Headers come back newest first by id.
        Assert.Contains("[{""HEADERDSP"":""Home From L10"",""DDTYPEID"":3.0,""REQUESTID"":100311.0,""REQUESTCODE"":""RD100311""", G("NDDRequestHeader/" & U))
        Assert.Contains("""REQUESTID"":100312.0", G("NDDRequestHeader/" & U))
        Assert.DoesNotContain("100311", G("NDDRequestHeader/" & U & "/100312"))
        ' A request id that is not a plain number must give 500, not any list.
        Assert.Equal(HttpStatusCode.InternalServerError, Send("GET", "api/NDDRequestHeader/" & U & "/1)or(1", , tok).StatusCode)
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/NDDRequestHeader/100199", , tok).StatusCode)
        ' Only request 100311 counts as active here.
        Assert.Contains("{""Counts"":[{""num"":""1""}],""RequestHeader"":[{""HEADERDSP"":""Home From L10"",""DDTYPEID"":3.0,""REQUESTID"":100311.0", G("NDDRequestHeaderActive/" & U))
        Assert.Equal("2", G("NDDRequestHeaderCount/" & U))
        Assert.Contains("""REQPROCESS"":""Cancelled""", G("NDDRequestDetails/100312"))
        Dim items = G("NDDItemList/100312")
        Assert.Contains("""DDREQTYPE"":""Real"",""BARCODE"":""X2""", items)
        Assert.Contains("""CALLNOSHOW"":""j10"",""TITLE"":""Journal Ten"",""ACTDETAIL"":""Waiting""", items)
        ' Looking up by request code must give exactly the same item list as looking up by id.
        Assert.Equal(items, G("NDDItemListBycode/RD100312"))
        Dim track = G("NDDTracking/100312")
        ' Tracking lists the later history row (condition 4 at 100000) before the earlier one, so
        ' the cancel entry ends with a comma and the send entry closes the array.
        Assert.Contains("""CONDID"":4.0,""HISDATE"":""25690101"",""HISTIME"":""100000"",""ACTION"":""Cancel"",""REQPROCESS"":""Cancelled"",""REMARKSTATUS"":0.0,""ICONFLAG"":2.0},", track)
        Assert.Contains("""ACTION"":""Send"",""REQPROCESS"":""Sent"",""REMARKSTATUS"":1.0,""ICONFLAG"":0.0}]", track)
        ' The stored eight-digit date comes back formatted as weekday, day and month
        ' abbreviations, and the other fields as strings.
        Assert.Equal("{""REQUESTID"":""100311"",""REQUESTCODE"":""RD100311"",""POINTID"":""1061"",""POINTNAME"":""Gate"",""POINTDELVDATE"":""FRI 02 JAN"",""POINTDELVTIME"":""1000""}", G("NDDRequestDetailsByCode/RD100311"))
        ' The request is not reported as delivered until its current process is set to 10.
        Assert.Equal("false", Body(Send("POST", "api/CheckDelivered/RD100311", , tok)))
        Sql("update lib_nddrequest set rqcurrentprocess=10 where requestid=100311")
        Assert.Equal("true", Body(Send("POST", "api/CheckDelivered/RD100311", , tok)))
    End Sub

    <Fact>
    Sub PatronApprovesOrRejectsAChangeOrCancelsARequest()
        Base()
        ' Request 100321 is in process 5 with one unchanged item (process 5) and one changed item
        ' (process 3, changeflag 1).
        Request("100321", 5, , "100421,5,null,null;100422,3,null,null,1")
        Assert.Equal("200", Body(Send("PUT", "api/NDDApproveChange/100321", , tok)))
        ' Approval moves the request to process 4, clears its change flag and writes history with
        ' condition 7.
        Assert.Equal("4:0:7", Scalar("select rqcurrentprocess||':'||changeflag||':'||condid from lib_nddrequest join lib_nddreqhistory using(requestid) where requestid=100321"))
        ' Ordered by rditemid, the unchanged item moves to process 12 with rdstatus 1, while the
        ' changed item stays at process 3 with rdstatus 0. Both get item history act 6.
        Assert.Equal("12:0:1:6,3:0:0:6", Scalar("select string_agg(rdcurrentprocess||':'||changeflag||':'||rdstatus||':'||actid, ',' order by rditemid) from lib_nddreqitem join lib_ndditemhistory using(rditemid) where requestid=100321"))
        ' Approving the same request a second time must fail with 500.
        Assert.Equal(HttpStatusCode.InternalServerError, Send("PUT", "api/NDDApproveChange/100321", , tok).StatusCode)
        Request("100322", 5, , "100423,1,100201,null;100424,5,null,null")
        ' Status 27 is what submission gives a requested item (see the submit test), so rejecting
        ' the change should return it to 1.
        Sql("update lib_item set itemstatusid=27 where itemid=100201")
        Assert.Equal("200", Body(Send("PUT", "api/NDDRejectChange/100322", , tok)))
        ' Both items end in process 2 with rdstatus 0, the request in process 2 with condition 4,
        ' and only the first item keeps changeflag 1.
        Assert.Equal("2:4:2:1:0,2:4:2:0:0", Scalar("select string_agg(r.rqcurrentprocess||':'||condid||':'||rdcurrentprocess||':'||i.changeflag||':'||rdstatus, ',' order by rditemid) from lib_nddreqitem i join lib_nddrequest r using(requestid) join lib_nddreqhistory using(requestid) where requestid=100322"))
        Assert.Equal("1", Scalar("select itemstatusid from lib_item where itemid=100201"))
        ' Request 100399 is never created, so rejecting its change gives 500.
        Assert.Equal(HttpStatusCode.InternalServerError, Send("PUT", "api/NDDRejectChange/100399", , tok).StatusCode)
        Request("100323", 1, , "100425,1,100202,null")
        Sql("update lib_item set itemstatusid=27 where itemid=100202")
        ' Only the owner, 100101, may cancel the request. User 100102 is refused.
        Assert.Contains("the request must rejected by owner", Body(Send("POST", "api/NDDRejectRquest/100102/100323", , tok)))
        Assert.Equal("200", Body(Send("POST", "api/NDDRejectRquest/" & U & "/100323", , tok)))
        ' Cancelling sets the request to process 2 and the item to process 3 with rdstatus 0, and
        ' returns item 100202 to status 1.
        Assert.Equal("2:3:0:1", Scalar("select r.rqcurrentprocess||':'||rdcurrentprocess||':'||rdstatus||':'||t.itemstatusid from lib_nddreqitem i join lib_nddrequest r using(requestid) join lib_item t using(itemid) where requestid=100323"))
        ' Once the request has left process 1, a second cancel is refused.
        Assert.Contains("Current process must be order sent", Body(Send("POST", "api/NDDRejectRquest/" & U & "/100323", , tok)))
        Assert.Contains("No request found.", Body(Send("POST", "api/NDDRejectRquest/" & U & "/100399", , tok)))
    End Sub

    <Fact>
    Sub EndedTransactionsHandTheirConnectionBack()
        ' Counts the server connections open to the test database.
        Const Open = "select count(*) from pg_stat_activity where datname = current_database()"
        ' One call before measuring, so the baseline already includes whatever the server opens on
        ' its first use.
        Send("POST", "api/NDDRejectRquest/" & U & "/100399", , tok)
        Dim before = Scalar(Open)
        ' Five failing cancels of the nonexistent request 100399 must not leave any extra
        ' connections behind.
        For i = 1 To 5
            Assert.Contains("No request found.", Body(Send("POST", "api/NDDRejectRquest/" & U & "/100399", , tok)))
        Next
        Assert.Equal(before, Scalar(Open))
    End Sub

    <Fact>
    Sub ReceivingALoanedItemMovesItsDueDate()
        Base()
        ' Checkout time is three days and two hours ago, so the loans are already past their
        ' checkout date.
        Dim d = Date.Now.AddDays(-3).AddHours(-2)
        ' Dates in these tables are Buddhist-era years followed by month, day and time, built here
        ' with ThaiBuddhistCalendar.
        Dim th = New Globalization.ThaiBuddhistCalendar().GetYear(d).ToString & d.ToString("MMdd HH:mm:ss")
        ' Three loans share the same checkout and due date and are linked to the requests below
        ' through cirid.
        Sql("delete from lib_circulation where cirid in (100431,100432,100433)", "insert into lib_circulation(cirid,itemid,userid,checkoutdate,duedate) values(100431,100201,100101,'" & th & "','25691220'),(100432,100202,100101,'" & th & "','25691220'),(100433,100203,100101,'" & th & "','25691220')")
        ' 100331 is a point delivery and 100332 a home delivery. Each has one loaned item whose
        ' process matches the request process.
        Request("100331", 6, 2, "100441,6,100201,100431")
        Request("100332", 9, 3, "100442,9,100202,100432")
        Assert.Equal("200200", Body(Send("POST", "api/NDDUserReceived/" & U & "/100331", , tok)) & Body(Send("POST", "api/NDDUserReceived/" & U & "/100332", , tok)))
        ' Receiving advances each request and its item: 6 becomes 7 and 9 becomes 10, with its own
        ' history condition and item act.
        Assert.Equal("7:7:11:8,10:10:14:11", Scalar("select string_agg(r.rqcurrentprocess||':'||rdcurrentprocess||':'||h.condid||':'||ih.actid, ',' order by requestid) from lib_nddreqitem i join lib_nddrequest r using(requestid) join lib_nddreqhistory h using(requestid) join lib_ndditemhistory ih using(rditemid) where requestid in (100331,100332)"))
        ' Both loans are restarted with flag 5 and a note. The point loan's due date ends up three
        ' days later and the home loan's two days later.
        Assert.Equal("25691223:5:RD restart due date,25691222:5:RD restart due date", Scalar("select string_agg(duedate||':'||cirflag||':'||cirnote, ',' order by cirid) from lib_circulation where cirid in (100431,100432)"))
        ' A request that was already received is refused.
        Assert.Contains("current process not accept for member received", Body(Send("POST", "api/NDDUserReceived/" & U & "/100331", , tok)))
        Request("100333", 6, 1, "100443,6,100203,100433")
        ' Request 100334's header is in process 11 but its item is in 7, which is refused by the
        ' item check.
        Request("100334", 11, 2, "100444,7,null,null")
        Assert.Equal("200", Body(Send("POST", "api/NDDUserReceived/" & U & "/100333", , tok)))
        ' Request 100333 is file type 1, so its loan keeps the original due date.
        Assert.Equal("25691220", Scalar("select duedate from lib_circulation where cirid=100433"))
        Assert.Contains("item process not accept for member received", Body(Send("POST", "api/NDDUserReceived/" & U & "/100334", , tok)))
        ' The refused receipt leaves the request process unchanged.
        Assert.Equal("11", Scalar("select rqcurrentprocess from lib_nddrequest where requestid=100334"))
    End Sub

    <Fact>
    Sub PaymentSlipIsSavedSentByFtpAndMarksTheRequestPaid()
        Base()
        Request("100341", 1)
        ' Parameter row 12 supplies the FTP settings the upload uses, and it is removed at the end
        ' to test the failure path.
        Sql("delete from lib_picparameter where parameterid=12", "insert into lib_picparameter values(12,'ftp://','127.0.0.1','slip','u','p')")
        Const Png As String = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNk+M9QDwADhgGAWjR9awAAAABJRU5ErkJggg=="
        ' A fresh random file name keeps runs from finding each other's uploads.
        Dim name = "s" & Guid.NewGuid().ToString("N") & ".png"
        Assert.Equal(HttpStatusCode.OK, Send("POST", "api/NDDPaySlipUpload/100341", New With {.Imagename = name, .ImageData = Png}, tok).StatusCode)
        ' The slip is written to the local imageslip folder and also fetched back over FTP on port
        ' 2121.
        Assert.True(IO.File.Exists("/tmp/lorvatia-test/files/imageslip/" & name))
        Using wc As New WebClient With {.Credentials = New NetworkCredential("lorvatia", "lorvatia")}
            Assert.NotEmpty(wc.DownloadData("ftp://127.0.0.1:2121/imageslip/" & name))
        End Using
        ' The upload marks request 100341 as paid and stores the file name as evidence.
        Assert.Equal("1:" & name, Scalar("select paymentstatus || ':' || paymentevidencepath from lib_nddrequest where requestid=100341"))
        ' Missing ImageData is rejected with 400, and data that does not decode to an image gives
        ' 500.
        Assert.Equal(HttpStatusCode.BadRequest, Send("POST", "api/NDDPaySlipUpload/100341", New With {.Imagename = "x.png"}, tok).StatusCode)
        Assert.Equal(HttpStatusCode.InternalServerError, Send("POST", "api/NDDPaySlipUpload/100341", New With {.Imagename = "x.png", .ImageData = "bm90IGFuIGltYWdl"}, tok).StatusCode)
        Sql("delete from lib_picparameter where parameterid=12")
        ' Without parameter row 12 the same valid upload fails with 500.
        Assert.Equal(HttpStatusCode.InternalServerError, Send("POST", "api/NDDPaySlipUpload/100341", New With {.Imagename = "y.png", .ImageData = Png}, tok).StatusCode)
    End Sub
End Class
