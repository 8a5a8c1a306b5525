Imports System.Reflection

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
            "delete from lib_nddlocation where locationid=1001", "insert into lib_nddlocation values(1001,0,35,1,1,1,1)",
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
End Class
