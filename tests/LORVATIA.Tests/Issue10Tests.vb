''' <summary>Issue 10's jobs: document delivery for patrons.</summary>
Public Class Issue10Tests
    Private Const U As String = "100101"

    ''' <summary>Reference rows, one patron (userid 100101, type 1091, location 1001) and two items.</summary>
    Private Sub Base(Optional maxoccup As Integer = 3)
        Sql("delete from lib_addprovince where provinceid in (1001,1002)", "delete from lib_adddistrict where districtid in (10011,10012,10021)", "delete from lib_addpostcode where districtid=10011",
            "insert into lib_addprovince values(1001,'Prov A10'),(1002,'Prov B10')", "insert into lib_adddistrict values(10011,'Dist A10',1001),(10012,'Dist B10',1001),(10021,'Dist C10',1002)",
            "insert into lib_addpostcode values('10100',10011),('10101',10011)",
            "delete from lib_nddtype where ddtypeid in (1,2,3)", "insert into lib_nddtype values(1,'File10','File',1,0),(2,'Point10','Point',1,20),(3,'Home10','Home',0,50)",
            "delete from lib_nddrequesttype where ddreqtypeid in (1,2,3)",
            "insert into lib_nddrequesttype values(1,'Real10','real',1,'agree real',0,0,null),(2,'Copy10','copy',1,'agree copy',2.5,20,5),(3,'File10','file',1,'agree file',1,100,1)",
            "delete from lib_location where locationid=1001", "insert into lib_location(locationid,locationinitial,locationnamethai) values(1001,'L10','Lib10')",
            "delete from lib_nddlocation where locationid=1001", "insert into lib_nddlocation values(1001,1,35,1,1,1,1)",
            "delete from lib_ptuser where userid in (100101,100102)", "delete from lib_ptmember where memberid=100101",
            "insert into lib_ptmember(memberid,fnamethai,lnamethai) values(100101,'Mali','Suk')",
            "insert into lib_ptuser(userid,memberid,pttypeid,locationid,userstatus) values(100101,100101,1091,1001,1),(100102,100101,1091,1001,0)",
            "delete from lib_nddpatrontype where patrontypeid=1091", "insert into lib_nddpatrontype values(1091)",
            "delete from lib_ddprivilege where pttypeid=1091", "insert into lib_ddprivilege values(1091,5,2)",
            "delete from lib_ptpolicy where pttypeid=1091", "insert into lib_ptpolicy values(1031," & maxoccup & ",1001,1091)",
            "delete from lib_item where itemid in (100201,100202,100203)", "delete from lib_bibinfo where bibid='b10201'", "insert into lib_bibinfo(bibid,title) values('b10201','Book Ten')",
            "insert into lib_item(itemid,barcode,bibid,unit,copy,callno,itemclassid,locationid,collectionid,itemstatusid) values(100201,'X100201','b10201','2',1,'QA10',1031,1001,1041,1),(100202,'X100202','b10201','',0,'QA10',1031,1001,1041,6),(100203,'X100203','b10201','',0,'QA10',1031,1001,1041,3)",
            "delete from lib_nddbasket where userid in (100101,100102)", "delete from lib_nddrequest where userid in (100101,100102)",
            "delete from lib_nddreqprocess where reqprocessid in (1,2,4)", "insert into lib_nddreqprocess values(1,'Sent10',1),(2,'Cancelled10',0),(4,'Approved10',1)",
            "delete from lib_nddreqcondition where condid in (1,4)", "insert into lib_nddreqcondition values(1,'Send10',1),(4,'Cancel10',2)",
            "delete from lib_parameter where key in ('NDDContact','RdRequestAlert','grpsumcir','CONTINUEIFNOTPAID','CONTINUERDREQUEST','CirRDdiffdatetransit')",
            "insert into lib_parameter values('NDDContact','Call 10'),('RdRequestAlert','Alert 10'),('CONTINUEIFNOTPAID','0'),('CONTINUERDREQUEST','0')")
    End Sub

    ''' <summary>A request (status 1, location 1001) and its items (rditemid, process, itemid, cirid).</summary>
    Private Sub Request(id As String, process As Integer, Optional ddtypeid As Integer = 2, Optional userid As String = U, Optional items As String = "")
        Sql("delete from lib_nddreqitem where requestid=" & id, "delete from lib_nddreqhistory where requestid=" & id,
            "insert into lib_nddrequest(requestid,requestcode,requeststatus,rqcurrentprocess,userid,ddtypeid,locationid,totalcost,paymentstatus) values(" & id & ",'RD99" & id & "',1," & process & "," & userid & "," & ddtypeid & ",1001,0,0)")
        For Each it In items.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim f = it.Split(","c)
            Sql("delete from lib_ndditemhistory where rditemid=" & f(0),
                "insert into lib_nddreqitem(rditemid,requestid,ddreqtypeid,rdstatus,rdcurrentprocess,itemid,cirid,changeflag) values(" & f(0) & "," & id & ",1,1," & f(1) & "," & f(2) & "," & f(3) & "," & If(f.Length > 4, f(4), "0") & ")")
        Next
    End Sub

    Private Function Basket(tok As String, format As Integer, item As String, page As String, fee As String) As String
        Dim txt = Body(Send("PUT", "api/NDDAddBasket/" & U, New With {.DDFORMAT = format.ToString, .ITEMID = item, .JMARCID = "", .PAGE = page, .COPYNUM = "1", .FEE = fee, .MATTYPEID = "1"}, tok))
        Assert.Contains("""result"":""True""", txt)
        Return Text.RegularExpressions.Regex.Match(txt, """ddinbasketid"":""(\d+)""").Groups(1).Value
    End Function

    <Fact>
    Sub ReferenceDataAndFees()
        Dim tok = Officer()
        Base()
        Dim g = Function(url As String) Body(Send("GET", "api/" & url, , tok))
        Assert.Contains("""PROVINCENAME"":""Prov A10""},{""PROVINCEID"":1002.0,""PROVINCENAME"":""Prov B10""", g("NDDProvince"))
        Assert.Equal("[{""PROVINCEID"":1002.0,""PROVINCENAME"":""Prov B10""}]", g("NDDProvince/1002"))
        Assert.Contains("Dist C10", g("NDDDistrict"))
        Assert.Equal("[{""DISTRICTID"":10011.0,""DISTRICTNAME"":""Dist A10"",""PROVINCEID"":1001.0},{""DISTRICTID"":10012.0,""DISTRICTNAME"":""Dist B10"",""PROVINCEID"":1001.0}]", g("NDDDistrictbyProvince?provinceid=1001"))
        Assert.Equal("[{""POSTCODE"":""10100"",""DISTRICTID"":10011.0},{""POSTCODE"":""10101"",""DISTRICTID"":10011.0}]", g("NDDPostcode?districtid=10011"))
        Assert.Equal("[{""DDTYPEID"":1.0,""DDTYPENAMETHAI"":""File10"",""DDTYPENAMEENG"":""File""},{""DDTYPEID"":2.0,""DDTYPENAMETHAI"":""Point10"",""DDTYPENAMEENG"":""Point""}]", g("NDDType"))
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/NDDType/3", , tok).StatusCode)
        Assert.Contains("""DDREQTYPE"":""Copy10""", g("NDDRequestType/2"))
        Assert.Equal("""agree copy""", g("NDDAgreement/2"))
        Assert.Equal("[{""DDTYPEID"":2.0,""DDTYPENAMETHAI"":""Point10"",""DEFAULTCOST"":20.0}]", g("NDDTypeDefaultPayment/2"))
        Assert.Contains("""DEFAULTCOST"":0.0},{""DDTYPEID"":2.0", g("NDDTypeDefaultPayment"))
        Assert.Equal("[{""DDREQTYPEID"":2.0,""COSTRATE"":2.5,""MAXTOTALCOST"":20.0}]", g("NDDFeePolicy/2"))
        Assert.Contains("""DDREQTYPEID"":3.0", g("NDDFeePolicy"))
        Assert.Equal("[{""result"":""True"",""Fee"":""7.5""}]", g("NDDCopyFee/3"))
        Assert.Equal("[{""result"":""True"",""Fee"":""20""}]", g("NDDCopyFee/12"))
        Assert.Equal("[{""result"":""True"",""Fee"":""4""}]", g("NDDFileFee/4"))
        Assert.Equal("[{""result"":""True"",""Fee"":""0""}]", g("NDDRealItemFee"))
        Assert.Contains("{""LOCATIONID"":1001.0,""SHIPPINGCOST"":35.0}", g("NDDShippingCost"))
        Assert.Equal("35.0", g("NDDShippingCost/1001"))
        Assert.Equal("""Call 10""", g("NDDLibraryContact"))
        Assert.Equal("false", g("Groupsumcir"))
        Assert.Equal("""Alert 10""", g("RDRequestAlert"))
        Assert.Equal("[{""url"":""/""}]", g("NDDPayslipURL"))
    End Sub
    <Fact>
    Sub EligibilityAndQuota()
        Dim tok = Officer()
        Base()
        Sql("delete from lib_nddrecord where userid=100101", "insert into lib_nddrecord(ddrecid,userid,ddrecstatus) values(100501,100101,1),(100502,100101,0)",
            "delete from lib_ndditemclass where itemclassid=1031", "insert into lib_ndditemclass values(1031,1,1,0)",
            "delete from lib_nddcollection where collectionid=1041", "insert into lib_nddcollection values(1041,1,0,1)")
        Dim g = Function(url As String) Body(Send("GET", "api/" & url, , tok))
        Assert.Equal("true", g("NDDUserPrivilege/" & U))
        Assert.Equal("false", g("NDDUserPrivilege/100199"))
        Assert.Equal("5", g("NDDUserQuota/" & U))
        Assert.Equal("4", g("NDDUserRemainingQuota/" & U))
        Assert.Equal("2", g("NDDUserPriority/" & U))
        Assert.Equal("0", g("NDDUserPriority/100199"))
        Dim b = Basket(tok, 1, "100201", "", "0")
        Assert.Equal("{""Result"":[{""result"":""True"",""Message"":""""}]}", g("NDDRDQuota/" & U & "/" & b))
        Assert.Equal("{""Result"":[{""result"":""True"",""Message"":""""}]}", g("NDDAllowIfNotPaid/" & U))
        Assert.Equal("{""Result"":[{""result"":""True"",""Message"":""""}]}", g("NDDAllowIfNotReceived/" & U))
        Assert.Equal("[{""realitemflag"":""0"",""copyflag"":""1"",""fileflag"":""1""}]", g("NDDRequestTypeOpen"))
        Assert.Equal("[{""ITEMCLASSID"":1031.0,""COLLECTIONID"":1041.0,""REALITEMFLAG"":1.0,""COPYFLAG"":0.0,""FILEFLAG"":0.0}]", g("NDDRequestTypeOpen/100201"))
        Assert.Equal("{""NDDtypeOpen"":[{""LOCATIONID"":1001.0,""LOCATIONNAME"":""L10"",""HOMEDELFLAG"":0.0,""POINTDELFLAG"":0.0,""FILEDELFLAG"":1.0}]}", g("NDDTypeOpen/1001"))
    End Sub

    <Fact>
    Sub UnpaidOrUnreceivedRequestsStopNewOnesUnlessAParameterAllowsThem()
        Dim tok = Officer()
        Base()
        Request("100301", 1)
        Sql("update lib_nddrequest set totalcost=50, paymentstatus=0 where requestid=100301")
        Request("100302", 6)
        Dim g = Function(url As String) Body(Send("GET", "api/" & url, , tok))
        Assert.Contains("""result"":""False""", g("NDDAllowIfNotPaid/" & U))
        Assert.Contains("""result"":""False""", g("NDDAllowIfNotReceived/" & U))
        Sql("update lib_nddrequest set paymentstatus=2 where requestid=100301")
        Assert.Contains("""result"":""True""", g("NDDAllowIfNotPaid/" & U))
        Sql("update lib_nddrequest set paymentstatus=0 where requestid=100301", "update lib_parameter set value='1' where key in ('CONTINUEIFNOTPAID','CONTINUERDREQUEST')")
        Assert.Contains("""result"":""True""", g("NDDAllowIfNotPaid/" & U))
        Assert.Contains("""result"":""True""", g("NDDAllowIfNotReceived/" & U))
    End Sub

    Private Sub Created(res As HttpResponseMessage)
        Assert.Equal("Created", res.StatusCode.ToString & Body(res))
    End Sub

    <Fact>
    Sub ContactAddressEmailAndPointAreSeenByTheNextGet()
        Dim tok = Officer()
        Base()
        Sql("delete from lib_nddcontact where userid=100101", "delete from lib_nddpoint where pointid in (1061,1062)", "insert into lib_nddpoint(pointid,pointname,pointtype,mappath,status) values(1061,'Gate10',1,'m10',1),(1062,'Old10',1,'',0)")
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/NDDMemberAddress/" & U, , tok).StatusCode)
        Created(Send("POST", "api/NDDMemberAddress/" & U, New With {.address = "1 Road", .provinceid = "1001", .districtid = "10011", .postcode = "10100", .tel = "0801", .email = "a@x.org"}, tok))
        Assert.Equal("[{""USERID"":""100101"",""ADDRESS"":""1 Road"",""PROVINCEID"":""1001"",""PROVINCENAME"":""Prov A10"",""DISTRICTID"":""10011"",""DISTRICTNAME"":""Dist A10"",""POSTCODE"":""10100"",""TEL"":""0801"",""EMAIL"":""a@x.org""}]", Body(Send("GET", "api/NDDMemberAddress/" & U, , tok)))
        Created(Send("POST", "api/NDDMemberEmail/" & U, New With {.email = "b@x.org"}, tok))
        Assert.Equal("[{""USERID"":""100101"",""EMAIL"":""b@x.org""}]", Body(Send("GET", "api/NDDMemberEmail/" & U, , tok)))
        Assert.Contains("""ADDRESS"":""1 Road""", Body(Send("GET", "api/NDDMemberAddress/" & U, , tok)))
        Created(Send("POST", "api/NDDMemberPoint/" & U, New With {.pointid = "1061"}, tok))
        Assert.Equal("[{""USERID"":""100101"",""POINTID"":1061.0,""POINTNAME"":""Gate10"",""POINTTYPE"":1.0,""MAPPATH"":""m10""}]", Body(Send("GET", "api/NDDMemberPoint/" & U, , tok)))
        Send("POST", "api/NDDMemberPoint/" & U, New With {.pointid = "1062"}, tok)
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/NDDMemberPoint/" & U, , tok).StatusCode)
    End Sub

    <Fact>
    Sub BasketAddEditRemoveAndList()
        Dim tok = Officer()
        Base()
        Dim b1 = Basket(tok, 1, "100201", "", "0")
        Dim b2 = Basket(tok, 3, "100202", "1-5", "5")
        Assert.Equal(CInt(b1) + 1, CInt(b2))
        Dim list = Body(Send("GET", "api/NDDBasketlist/" & U, , tok))
        Assert.Contains("{""Counts"":[{""num"":""2""}],""RealItemCopy"":[{""TITLE"":""Book Ten"",""DDFORMAT"":1,""DDFORMATSTR"":""Real Item""", list)
        Assert.Contains("""CALLNOSHOW"":""QA10/Unit 2/Copy 1"",""LOCATIONINITIAL"":""L10"",""LOCATIONACTIVE"":""1""", list)
        Assert.Contains("""File"":[{""TITLE"":""Book Ten"",""DDFORMAT"":3,""DDFORMATSTR"":""File""", list)
        Assert.Equal("2", Body(Send("GET", "api/NDDBasketCount/" & U, , tok)))
        Assert.Equal("[{""result"":""True"",""message"":""""}]", Body(Send("PUT", "api/NDDEditBasket/" & U & "/" & b2, New With {.DDFORMAT = "2", .PAGE = "2-9", .COPYNUM = "", .FEE = "20", .ITEMID = "", .JMARCID = "", .MATTYPEID = ""}, tok)))
        Dim one = Body(Send("GET", "api/NDDBasket/" & b2, , tok))
        Assert.Contains("""DDFORMAT"":2,""DDFORMATSTR"":""Copy""", one)
        Assert.Contains("""PAGE"":""2-9"",""COPYNUM"":1.0,""FEE"":20.0", one)
        Assert.Equal("[{""result"":""True"",""message"":""""}]", Body(Send("PUT", "api/NDDRemovefromBasket/" & U & "/" & b1, , tok)))
        Assert.Equal("1", Body(Send("GET", "api/NDDBasketCount/" & U, , tok)))
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/NDDBasket/" & b1, , tok).StatusCode)
    End Sub

    <Fact>
    Sub BasketRefusesBadFormatFeeItemAndDuplicates()
        Dim tok = Officer()
        Base()
        Basket(tok, 2, "100201", "1", "3")
        Dim add = Function(format As String, item As String, fee As String) Body(Send("PUT", "api/NDDAddBasket/" & U, New With {.DDFORMAT = format, .ITEMID = item, .JMARCID = "", .PAGE = "", .COPYNUM = "1", .FEE = fee, .MATTYPEID = "1"}, tok))
        Assert.Contains("ddformat not accept", add("4", "100201", "0"))
        Assert.Contains("Fee must be 0 - 999999", add("1", "100201", "1000000"))
        Assert.Contains("Item not found", add("1", "100299", "0"))
        Assert.Contains("Current Item status is out of service", add("1", "100203", "0"))
        Assert.Contains("Duplicate item", add("2", "100201", "0"))
    End Sub

    <Fact>
    Sub PageFormatsCountRomanAndArabicPages()
        Dim tok = Officer()
        Dim check = Function(page As String) Body(Send("GET", "api/NDDCheckPageformat?page=" & Uri.EscapeDataString(page), , tok))
        Assert.Equal("[{""result"":""True"",""message"":"""",""countpage"":""9""}]", check("i-v, 1-3, 3, 10, iv"))
        Assert.Equal("[{""result"":""True"",""message"":"""",""countpage"":""4""}]", check("ix-xii"))
        Assert.Contains("Page must be number", check("1-a"))
        Assert.Contains("Wrong format", check("5-2"))
        Assert.Contains("Wrong format", check("1-2-3"))
        Assert.Contains("Page no. can not be zero.", check("0"))
        Assert.Contains("Decimal value not accept", check("1.5"))
    End Sub
    Private Function AddRequest(tok As String, userid As String, baskets As String, Optional ddtypeid As String = "3") As String
        Return Body(Send("POST", "api/NDDAddRequest/" & userid & "/" & baskets, New With {.DDTYPEID = ddtypeid, .ADDRESS = "1 Road", .DISTRICTID = "10011", .PROVINCEID = "1001", .POSTCODE = "10100",
                                                                                       .TEL = "0801", .EMAIL = "a@x.org", .TOTALCOST = "999", .SHIPPINGCOST = "0", .POINTID = "", .POINTDELIVERDATE = "", .POINTDELIVERTIME = ""}, tok))
    End Function

    <Fact>
    Sub SubmitARequestMakesOneRequestPerFormatGroupWithCodesFeesAndHistory()
        Dim tok = Officer()
        Base()
        Dim b1 = Basket(tok, 1, "100201", "", "0")
        Dim b2 = Basket(tok, 2, "100202", "1-4", "10")
        Dim j = Body(Send("PUT", "api/NDDAddBasket/" & U, New With {.DDFORMAT = "3", .ITEMID = "", .JMARCID = "j10", .PAGE = "1-2", .COPYNUM = "1", .FEE = "5", .MATTYPEID = "2"}, tok))
        Dim b3 = Text.RegularExpressions.Regex.Match(j, """ddinbasketid"":""(\d+)""").Groups(1).Value
        Dim txt = AddRequest(tok, U, b1 & ", " & b2 & "," & b3)
        Assert.Contains("{""Result"":[{""result"":""True"",""Message"":""""}],""RequestHeader"":[{""HEADERDSP"":""Home From L10""", txt)
        Dim codes = Scalar("select string_agg(requestcode || ':' || totalcost || ':' || rqcurrentprocess || ':' || paymentstatus || ':' || sendfileemail, ',' order by requestcode) from lib_nddrequest where userid=100101")
        Dim n = CInt(Scalar("select nvl(max(substr(requestcode,-5)),0) from lib_nddrequest where userid<>100101"))
        Assert.Equal(String.Format("RD1001{0:00000}:45:1:0:a@x.org,RD1001{1:00000}:40:1:0:a@x.org", n + 1, n + 2), codes)
        Assert.Equal("1:1,2:1,3:1", Scalar("select string_agg(ddreqtypeid || ':' || rdcurrentprocess, ',' order by ddreqtypeid) from lib_nddreqitem i join lib_nddrequest r on r.requestid=i.requestid where r.userid=100101"))
        Assert.Equal("2", Scalar("select count(*) from lib_nddreqhistory h join lib_nddrequest r on r.requestid=h.requestid where r.userid=100101 and h.condid=1 and h.userflag=2"))
        Assert.Equal("3", Scalar("select count(*) from lib_ndditemhistory h join lib_nddreqitem i on i.rditemid=h.rditemid join lib_nddrequest r on r.requestid=i.requestid where r.userid=100101 and h.actid=1"))
        Assert.Equal("27,27", Scalar("select string_agg(itemstatusid::text, ',') from lib_item where itemid in (100201,100202)"))
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/NDDBasketCount/" & U, , tok).StatusCode)
        Assert.Contains("DDINBASKETID not found or DDINBASKETID not active", AddRequest(tok, U, b1))
    End Sub

    <Fact>
    Sub SubmitRefusesBlockedPatronsQuotaAndBadInput()
        Dim tok = Officer()
        Base(1)
        Dim b1 = Basket(tok, 1, "100201", "", "0")
        Dim b2 = Basket(tok, 1, "100202", "", "0")
        Assert.Contains("""result"":""False"",""Message"":""The request exceed the maximum number of quota.""}],""RequestHeader"":[]", AddRequest(tok, U, b1 & "," & b2))
        Assert.Contains("""result"":""False"",""Message"":""The request exceed the maximum number of quota.""", Body(Send("GET", "api/NDDRDQuota/" & U & "/" & b1 & "," & b2, , tok)))
        Assert.Contains("ddbasketid must contain only numbers separated by commas.", AddRequest(tok, U, b1 & ";1"))
        Assert.Contains("ddformat not accept", AddRequest(tok, U, b1, "7"))
        Assert.Contains("Delivery request is not allowed for user", AddRequest(tok, "100102", b1))
        Sql("update lib_nddrequesttype set maxrequest=1 where ddreqtypeid=2", "update lib_nddbasket set ddformat=2 where userid=100101")
        Assert.Contains("The request exceed the maximum number of quota.", AddRequest(tok, U, b1 & "," & b2))
        Assert.Equal("0", Scalar("select count(*) from lib_nddrequest where userid=100101"))
        Sql("update lib_item set itemstatusid=2 where itemid=100201")
        Assert.Contains("out of service", AddRequest(tok, U, b1))
    End Sub

    <Fact>
    Sub RequestsAndTracking()
        Dim tok = Officer()
        Base()
        Request("100311", 1, 3, , "100411,1,100201,null")
        Request("100312", 2, 2, , "100412,1,100202,null;100413,1,null,null")
        Sql("update lib_nddrequest set requestdate='25690101' where requestid=100312", "update lib_nddrequest set requestdate='25690102' where requestid=100311",
            "update lib_nddreqitem set jmarcid='j10', ddreqtypeid=2 where rditemid=100413", "delete from lib_srljfilter where jmarcid='j10'", "insert into lib_srljfilter values('j10','Journal Ten')",
            "delete from lib_nddprocess where processid=1", "insert into lib_nddprocess(processid,actdetail) values(1,'Waiting10')",
            "insert into lib_nddreqhistory(requestid,userflag,actpersonid,condid,hisdate,histime) values(100312,2,100101,1,'25690101','090000'),(100312,2,100101,4,'25690101','100000')")
        Dim g = Function(url As String) Body(Send("GET", "api/" & url, , tok))
        Assert.Contains("[{""HEADERDSP"":""Home From L10"",""DDTYPEID"":3.0,""REQUESTID"":100311.0,""REQUESTCODE"":""RD99100311""", g("NDDRequestHeader/" & U))
        Assert.Contains("""REQUESTID"":100312.0", g("NDDRequestHeader/" & U))
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/NDDRequestHeader/100199", , tok).StatusCode)
        Dim one = g("NDDRequestHeader/" & U & "/100312")
        Assert.Contains("""REQUESTID"":100312.0", one)
        Assert.DoesNotContain("100311", one)
        Assert.Equal(HttpStatusCode.InternalServerError, Send("GET", "api/NDDRequestHeader/" & U & "/1)or(1", , tok).StatusCode)
        Dim active = g("NDDRequestHeaderActive/" & U)
        Assert.Contains("{""Counts"":[{""num"":""1""}],""RequestHeader"":[{""HEADERDSP"":""Home From L10""", active)
        Assert.DoesNotContain("100312", active)
        Assert.Equal("2", g("NDDRequestHeaderCount/" & U))
        Assert.Contains("""REQPROCESS"":""Cancelled10""", g("NDDRequestDetails/100312"))
        Dim items = g("NDDItemList/100312")
        Assert.Contains("""DDREQTYPE"":""Real10"",""BARCODE"":""X100202""", items)
        Assert.Contains("""CALLNOSHOW"":""j10"",""TITLE"":""Journal Ten""", items)
        Assert.Contains("""ACTDETAIL"":""Waiting10""", items)
        Assert.Equal(items, g("NDDItemListBycode/RD99100312"))
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/NDDItemListBycode/RD0", , tok).StatusCode)
        Dim track = g("NDDTracking/100312")
        Assert.Contains("""CONDID"":4.0,""HISDATE"":""25690101"",""HISTIME"":""100000"",""ACTION"":""Cancel10"",""REQPROCESS"":""Cancelled10"",""REMARKSTATUS"":0.0,""ICONFLAG"":2", track)
        Assert.Contains("""ACTION"":""Send10"",""REQPROCESS"":""Sent10"",""REMARKSTATUS"":1.0,""ICONFLAG"":0", track)
        Sql("update lib_nddrequest set pointid=1061, pointname='Gate10', pointdelvdate='25690102', pointdelvtime='1000' where requestid=100311")
        Assert.Equal("{""REQUESTID"":""100311"",""REQUESTCODE"":""RD99100311"",""POINTID"":""1061"",""POINTNAME"":""Gate10"",""POINTDELVDATE"":""MON 02 JAN"",""POINTDELVTIME"":""1000""}", g("NDDRequestDetailsByCode/RD99100311"))
        Assert.Equal("false", Body(Send("POST", "api/CheckDelivered/RD99100311", , tok)))
        Sql("update lib_nddrequest set rqcurrentprocess=10 where requestid=100311")
        Assert.Equal("true", Body(Send("POST", "api/CheckDelivered/RD99100311", , tok)))
    End Sub
    <Fact>
    Sub PatronApprovesOrRejectsAChangeCancelsOrReceivesARequest()
        Dim tok = Officer()
        Base()
        Request("100321", 5, , , "100421,5,null,null;100422,3,null,null,1")
        Assert.Equal("200", Body(Send("PUT", "api/NDDApproveChange/100321", , tok)))
        Assert.Equal("4:0", Scalar("select rqcurrentprocess || ':' || changeflag from lib_nddrequest where requestid=100321"))
        Assert.Equal("12:0:1,3:0:0", Scalar("select string_agg(rdcurrentprocess || ':' || changeflag || ':' || rdstatus, ',' order by rditemid) from lib_nddreqitem where requestid=100321"))
        Assert.Equal("7:2:100101", Scalar("select condid || ':' || userflag || ':' || actpersonid from lib_nddreqhistory where requestid=100321"))
        Assert.Equal("2", Scalar("select count(*) from lib_ndditemhistory where rditemid in (100421,100422) and actid=6"))
        Assert.Equal(HttpStatusCode.InternalServerError, Send("PUT", "api/NDDApproveChange/100321", , tok).StatusCode)

        Request("100322", 5, , , "100423,1,100201,null;100424,5,null,null")
        Sql("update lib_item set itemstatusid=27 where itemid=100201")
        Assert.Equal("200", Body(Send("PUT", "api/NDDRejectChange/100322", , tok)))
        Assert.Equal("2:2:1:0,2:2:0:0", Scalar("select string_agg(r.rqcurrentprocess || ':' || rdcurrentprocess || ':' || i.changeflag || ':' || rdstatus, ',' order by rditemid) from lib_nddreqitem i join lib_nddrequest r on r.requestid=i.requestid where r.requestid=100322"))
        Assert.Equal("1", Scalar("select itemstatusid from lib_item where itemid=100201"))
        Assert.Equal("4", Scalar("select condid from lib_nddreqhistory where requestid=100322"))
        Assert.Equal(HttpStatusCode.InternalServerError, Send("PUT", "api/NDDRejectChange/100399", , tok).StatusCode)

        Request("100323", 1, , , "100425,1,100202,null")
        Sql("update lib_item set itemstatusid=27 where itemid=100202")
        Assert.Contains("the request must rejected by owner", Body(Send("POST", "api/NDDRejectRquest/100102/100323", , tok)))
        Assert.Equal("200", Body(Send("POST", "api/NDDRejectRquest/" & U & "/100323", , tok)))
        Assert.Equal("2:3:0:1", Scalar("select r.rqcurrentprocess || ':' || rdcurrentprocess || ':' || rdstatus || ':' || t.itemstatusid from lib_nddreqitem i join lib_nddrequest r on r.requestid=i.requestid join lib_item t on t.itemid=i.itemid where r.requestid=100323"))
        Assert.Contains("Current process must be order sent to reject request.", Body(Send("POST", "api/NDDRejectRquest/" & U & "/100323", , tok)))
        Assert.Contains("No request found.", Body(Send("POST", "api/NDDRejectRquest/" & U & "/100399", , tok)))
    End Sub

    <Fact>
    Sub ReceivingALoanedItemMovesItsDueDate()
        Dim tok = Officer()
        Base()
        Dim checkout = Date.Now.AddDays(-3).AddHours(-2)
        Dim th = New Globalization.ThaiBuddhistCalendar().GetYear(checkout).ToString & checkout.ToString("MMdd HH:mm:ss")
        Sql("delete from lib_circulation where cirid in (100431,100432)",
            "insert into lib_circulation(cirid,itemid,userid,checkoutdate,duedate) values(100431,100201,100101,'" & th & "','25691220'),(100432,100202,100101,'" & th & "','25691220')",
            "insert into lib_parameter values('CirRDdiffdatetransit','2')")
        Request("100331", 6, 2, , "100441,6,100201,100431")
        Request("100332", 9, 3, , "100442,9,100202,100432")
        Assert.Equal("200", Body(Send("POST", "api/NDDUserReceived/" & U & "/100331", , tok)))
        Assert.Equal("7:7:11", Scalar("select r.rqcurrentprocess || ':' || rdcurrentprocess || ':' || h.condid from lib_nddreqitem i join lib_nddrequest r on r.requestid=i.requestid join lib_nddreqhistory h on h.requestid=r.requestid where r.requestid=100331"))
        Assert.Equal("8", Scalar("select actid from lib_ndditemhistory where rditemid=100441"))
        Assert.Equal("20261223:5:RD restart due date", Scalar("select duedate || ':' || cirflag || ':' || cirnote from lib_circulation where cirid=100431"))
        Assert.Equal("200", Body(Send("POST", "api/NDDUserReceived/" & U & "/100332", , tok)))
        Assert.Equal("10:10:14", Scalar("select r.rqcurrentprocess || ':' || rdcurrentprocess || ':' || h.condid from lib_nddreqitem i join lib_nddrequest r on r.requestid=i.requestid join lib_nddreqhistory h on h.requestid=r.requestid where r.requestid=100332"))
        Assert.Equal("20261222", Scalar("select duedate from lib_circulation where cirid=100432"))
        Assert.Contains("current process not accept for member received", Body(Send("POST", "api/NDDUserReceived/" & U & "/100331", , tok)))
    End Sub
    ''' <summary>Points app settings at the test's folders and FTP server, in the configuration Mono holds for this run.</summary>
    Private Sub Settings(ParamArray pairs As String())
        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance
        Dim sys = GetType(Configuration.ConfigurationManager).GetFields(flags).Select(Function(f) f.GetValue(Nothing)).First(Function(v) TypeOf v Is Configuration.Internal.IInternalConfigSystem)
        Dim cfg = CType(sys.GetType().GetFields(flags).First(Function(f) GetType(Configuration.Configuration).IsAssignableFrom(f.FieldType)).GetValue(sys), Configuration.Configuration)
        For i = 0 To pairs.Length - 1 Step 2
            cfg.AppSettings.Settings.Remove(pairs(i))
            cfg.AppSettings.Settings.Add(pairs(i), pairs(i + 1))
        Next
    End Sub

    <Fact>
    Sub PaymentSlipIsSavedSentByFtpAndMarksTheRequestPaid()
        Dim tok = Officer()
        Base()
        Request("100341", 1)
        Sql("delete from lib_picparameter where parameterid=12", "insert into lib_picparameter values(12,'ftp://','127.0.0.1','imageslip','lorvatia','lorvatia')")
        Dim root = IO.Path.Combine(IO.Path.GetTempPath(), "lorvatia10-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(root, "ftp", "imageslip"))
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Settings("FileDir", IO.Path.Combine(root, "files"), "ImageDir", "imageslip", "FtpImageUrl", "ftp://127.0.0.1:" & port & "/", "FtpUsr", "lorvatia", "FtpPwd", "lorvatia")
        Using ftp = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & port & " -u lorvatia -P lorvatia -w -d " & IO.Path.Combine(root, "ftp")) With {.UseShellExecute = False, .RedirectStandardError = True})
            Try
                For i = 1 To 50
                    Try
                        Using c As New Sockets.TcpClient("127.0.0.1", port)
                        End Using
                        Exit For
                    Catch ex As Sockets.SocketException
                        Threading.Thread.Sleep(100)
                    End Try
                Next
                Const Png As String = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNk+M9QDwADhgGAWjR9awAAAABJRU5ErkJggg=="
                Assert.Equal(HttpStatusCode.OK, Send("POST", "api/NDDPaySlipUpload/100341", New With {.Imagename = "slip100341.png", .ImageData = Png}, tok).StatusCode)
                Assert.True(IO.File.Exists(IO.Path.Combine(root, "ftp", "imageslip", "slip100341.png")))
                Assert.True(IO.File.Exists(IO.Path.Combine(root, "files", "imageslip", "slip100341.png")))
                Assert.Equal("1:slip100341.png", Scalar("select paymentstatus || ':' || paymentevidencepath from lib_nddrequest where requestid=100341"))
                Assert.Contains("""PAYMENTSLIP"":""/imageslip/slip100341.png""", Body(Send("GET", "api/NDDRequestDetails/100341", , tok)))
                Assert.Equal(HttpStatusCode.BadRequest, Send("POST", "api/NDDPaySlipUpload/100341", New With {.Imagename = "x.png"}, tok).StatusCode)
                Assert.Equal(HttpStatusCode.InternalServerError, Send("POST", "api/NDDPaySlipUpload/100341", New With {.Imagename = "x.png", .ImageData = "bm90IGFuIGltYWdl"}, tok).StatusCode)
                Sql("delete from lib_picparameter where parameterid=12")
                Assert.Equal(HttpStatusCode.InternalServerError, Send("POST", "api/NDDPaySlipUpload/100341", New With {.Imagename = "y.png", .ImageData = Png}, tok).StatusCode)
            Finally
                ftp.Kill()
                IO.Directory.Delete(root, True)
            End Try
        End Using
    End Sub
End Class
