''' <summary>Self-checkout, renewal, holds and single-item delivery requests.</summary>
Public Class CheckoutRenewAndHoldTests

    ' Patron 6101 (type 61 at location 61); items 6201-6204 of class 61 at location 61: 2 loans, 7 days, 2 holds.
    Private Function Setup() As String
        ' Every run starts from the same rows: the old loans, requests, items, users, policy,
        ' holidays, class and delivery rows are removed, then the fixed patrons, policy, class and
        ' four status-1 items of bib B61 are inserted.
        Sql("delete from lib_circulation where userid in (6101,6102) or itemid between 6201 and 6204",
            "delete from lib_ciritemrequest where userid in (6101,6102)", "delete from lib_ddrequest where userid = 6101",
            "delete from lib_item where itemid between 6201 and 6204", "delete from lib_ptuser where userid in (6101,6102)",
            "delete from lib_ptpolicy where pttypeid = 61", "delete from lib_holiday where locationid = 61",
            "delete from lib_itemclass where itemclassid = 61", "delete from lib_ddlocation where ddlocationid = 61",
            "delete from lib_ddprivilege where pttypeid = 61",
            "insert into lib_ptuser(userid,memberid,pttypeid,locationid) values (6101,6101,61,61), (6102,6102,61,61)",
            "insert into lib_ptpolicy(itemclassid,maxoccup,locationid,pttypeid,cirday,maxhold) values (61,2,61,61,7,2)",
            "insert into lib_itemclass(itemclassid,itemclassname,ddstatus) values (61,'Book',1)",
            "insert into lib_item(itemid,barcode,bibid,callno,itemclassid,locationid,itemstatusid) values (6201,'B6-1','B61','QA 1',61,61,1), (6202,'B6-2','B61','QA 2',61,61,1), (6203,'B6-3','B61','QA 3',61,61,1), (6204,'B6-4','B61','QA 4',61,61,1)")
        Return Officer()
    End Function

    Private Function ThaiDay(days As Integer) As String
        ' Returns today plus the given number of days as yyyymmdd in the Thai Buddhist calendar,
        ' the form the service uses for due dates. For example, 9 gives the date nine days ahead.
        Return Scalar("select to_char(trunc(sysdate) + " & days & ", 'yyyymmdd', 'NLS_CALENDAR=''THAI BUDDHA''') from dual")
    End Function

    Private Sub Loan(cirid As Integer, itemid As Integer, userid As Integer, dueInDays As Integer)
        ' Adds an open loan with cirflag 1 and no returndate, due the given number of days from
        ' today. A negative number makes it already overdue.
        Sql("insert into lib_circulation(cirid,itemid,userid,checkoutdate,duedate,cirflag) values (" & cirid & "," & itemid & "," & userid & ",'25690101 10:00:00','" & ThaiDay(dueInDays) & "',1)")
    End Sub

    <Fact>
    Sub SelfCheckoutStoresTheLoanDueAfterThePolicyDaysAndHolidays()
        Dim tok = Setup()
        ' Today plus 7 and today plus 8 are both holidays, so the 7-day due date moves to day 9.
        Sql("insert into lib_holiday(locationid,holidaydate,holidayname) values (61, trunc(sysdate) + 7, 'a'), (61, trunc(sysdate) + 8, 'b')")
        ' PrepareCheckout only previews the loan: it reports the due date but stores nothing, as
        ' the count below shows.
        Dim prep = Body(Send("POST", "api/PrepareCheckout/6101", New With {.barcode = "B6-1"}, tok))
        Assert.Contains("""flag"":""true""", prep)
        Assert.Contains(ThaiDay(9), prep)
        Assert.Equal("0", Scalar("select count(*) from lib_circulation where itemid = 6201"))
        Dim res = Body(Send("POST", "api/MobileCheckout/6101", New With {.barcode = "B6-1"}, tok))
        Assert.Contains("""flag"":""true""", res)
        Assert.Equal(ThaiDay(9), Scalar("select duedate from lib_circulation where itemid = 6201 and userid = 6101 and returndate is null"))
        ' Checkout sets the item to status 2 and records CheckOut as the patron's last action.
        Assert.Equal("2", Scalar("select itemstatusid from lib_item where itemid = 6201"))
        Assert.Equal("CheckOut", Scalar("select lastaction from lib_ptuser where userid = 6101"))
    End Sub

    <Fact>
    Sub CheckoutRefusesUnknownBarcodeItemOnLoanFullQuotaAndBlockedPatron()
        Dim tok = Setup()
        Assert.Contains("ไม่พบข้อมูลทรัพยากร", Body(Send("POST", "api/MobileCheckout/6101", New With {.barcode = "B6-none"}, tok)))
        ' Item 6201 is on loan to the other patron, so it is refused as already lent.
        Loan(6301, 6201, 6102, 3)
        Assert.Contains("ทรัพยากรถูกยืมอยู่", Body(Send("POST", "api/PrepareCheckout/6101", New With {.barcode = "B6-1"}, tok)))
        Loan(6302, 6202, 6101, 3)
        Loan(6303, 6203, 6101, 3)
        ' Two open loans fill the policy's maxoccup of 2, so a third is refused.
        Assert.Contains("ครบ 2 รายการ", Body(Send("POST", "api/MobileCheckout/6101", New With {.barcode = "B6-4"}, tok)))
        Sql("delete from lib_circulation where cirid in (6302, 6303)")
        ' This leaves one loan again, but one day overdue. Checkout is then refused and no loan of
        ' 6204 is stored.
        Loan(6304, 6203, 6101, -1)
        Dim res = Body(Send("POST", "api/MobileCheckout/6101", New With {.barcode = "B6-4"}, tok))
        Assert.Contains("""flag"":""false""", res)
        Assert.Equal("0", Scalar("select count(*) from lib_circulation where itemid = 6204"))
    End Sub

    <Fact>
    Sub RenewMovesTheDueDateOn()
        Dim tok = Setup()
        Loan(6311, 6201, 6101, 0)
        Dim res = Body(Send("POST", "api/RenewItem/6101", New With {.barcode = "B6-1"}, tok))
        Assert.Contains("""flag"":""true""", res)
        ' The loan is due today, so renewing gives today plus the policy's 7 days.
        Assert.Equal(ThaiDay(7), Scalar("select duedate from lib_circulation where cirid = 6311"))
    End Sub

    <Fact>
    Sub RenewRefusesUnknownBarcodeItemNotLentToThePatronAndHardBlock()
        Dim tok = Setup()
        Loan(6321, 6201, 6102, 2)
        Assert.Contains("ไม่พบข้อมูลทรัพยากร", Body(Send("POST", "api/RenewItem/6101", New With {.barcode = "B6-none"}, tok)))
        ' 6201 is lent to 6102, not 6101, so 6101 has no loan of it to renew.
        Assert.Contains("ไม่พบรายการยืม", Body(Send("POST", "api/RenewItem/6101", New With {.barcode = "B6-1"}, tok)))
        Loan(6322, 6202, 6101, 2)
        ' A second loan two days overdue blocks renewing the other one, whose due date stays at
        ' day 2.
        Loan(6323, 6203, 6101, -2)
        Dim res = Body(Send("POST", "api/RenewItem/6101", New With {.barcode = "B6-2"}, tok))
        Assert.Contains("""flag"":""false""", res)
        Assert.Equal(ThaiDay(2), Scalar("select duedate from lib_circulation where cirid = 6322"))
    End Sub

    <Fact>
    Sub HoldsArePlacedListedAndCancelled()
        Dim tok = Setup()
        For Each b In {"B6-1", "B6-2"}
            ' These two holds fill maxhold 2.
            Assert.Contains("""result"":""true""", Body(Send("POST", "api/HoldItem/6101", New With {.barcode = b}, tok)))
        Next
        Dim listed = Body(Send("GET", "api/GetItemHold/6101", , tok))
        Assert.Contains("""num"":""2""", listed)
        Assert.Contains("B6-2", listed)
        ' The hold id is read from the table, and the DELETE sends it as holdid in the form.
        Dim holdid = Scalar("select requestid from lib_ciritemrequest where userid = 6101 and itemid = 6201")
        Assert.Contains("""message"":""true""", Body(Send("DELETE", "api/HoldItem/6101", New With {.holdid = holdid}, tok)))
        Assert.Contains("""num"":""1""", Body(Send("GET", "api/GetItemHold/6101", , tok)))
        ' After the holds and the cancel, lastaction reads Hold.
        Assert.Equal("Hold", Scalar("select lastaction from lib_ptuser where userid = 6101"))
    End Sub

    <Fact>
    Sub HoldRulesLimitDuplicateMissingPolicyAndUnknownHold()
        Dim tok = Setup()
        ' Both existing requests, with flags 0 and 1, count toward the limit of 2.
        Sql("insert into lib_ciritemrequest(requestid,itemid,userid,requestflag,requestdate,requesttime) values (6401,6201,6101,0,'25690101','100000'), (6402,6202,6101,1,'25690101','100000')")
        Assert.Contains("ครบ 2 รายการ", Body(Send("POST", "api/HoldItem/6101", New With {.barcode = "B6-3"}, tok)))
        ' A second hold on 6201 gives the duplicate message rather than the limit message.
        Assert.Contains("จองทรัพยากรรายการนี้ไว้แล้ว", Body(Send("POST", "api/HoldItem/6101", New With {.barcode = "B6-1"}, tok)))
        Assert.Contains("ไม่พบข้อมูลทรัพยากร", Body(Send("POST", "api/HoldItem/6101", New With {.barcode = "B6-none"}, tok)))
        ' Moving the policy to type 62 leaves patron type 61 with no hold maximum, which has its
        ' own message.
        Sql("update lib_ptpolicy set pttypeid = 62 where pttypeid = 61")
        Assert.Contains("ไม่พบข้อมูลจำนวนที่สามารถจองได้สูงสุด", Body(Send("POST", "api/HoldItem/6101", New With {.barcode = "B6-3"}, tok)))
        Sql("delete from lib_ptpolicy where pttypeid = 62")
        ' None of the refused holds was stored.
        Assert.Equal("2", Scalar("select count(*) from lib_ciritemrequest where userid = 6101"))
        ' Cancelling a hold id that does not exist gives its own message.
        Assert.Contains("ไม่พบรายการจอง", Body(Send("DELETE", "api/HoldItem/6101", New With {.holdid = "6499"}, tok)))
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/GetItemHold/6102", , tok).StatusCode)
    End Sub

    <Fact>
    Sub DeliveryRequestOfOneItemIsStored()
        Dim tok = Setup()
        ' Delivery needs these location and privilege rows for 61, as the refusal test shows
        ' without them.
        Sql("insert into lib_ddlocation values (61, 1)", "insert into lib_ddprivilege values (61, 1, 1)")
        Assert.Contains("""result"":""true""", Body(Send("POST", "api/DDRequest/6101", New With {.itemid = "6201"}, tok)))
        ' The request is stored with status 0, and the item's status becomes 27.
        Assert.Equal("0", Scalar("select ddreqstatus from lib_ddrequest where userid = 6101 and itemid = 6201 and ddlocationid = 61"))
        Assert.Equal("27", Scalar("select itemstatusid from lib_item where itemid = 6201"))
    End Sub

    <Fact>
    Sub DeliveryRequestRefusals()
        Dim tok = Setup()
        Assert.Contains("ไม่พบข้อมูลทรัพยากร", Body(Send("POST", "api/DDRequest/6101", New With {.itemid = "6299"}, tok)))
        ' Without the delivery rows, the refusal mentions Document Delivery.
        Assert.Contains("Document Delivery", Body(Send("POST", "api/DDRequest/6101", New With {.itemid = "6201"}, tok)))
        Sql("insert into lib_ddlocation values (61, 1)", "insert into lib_ddprivilege values (61, 1, 1)", "update lib_item set itemstatusid = 2 where itemid = 6202")
        ' An item in status 2 is refused because of its status.
        Assert.Contains("สถานะ", Body(Send("POST", "api/DDRequest/6101", New With {.itemid = "6202"}, tok)))
        ' One pending request already fills the limit of 1.
        Sql("insert into lib_ddrequest(userid,itemid,ddreqstatus) values (6101,6203,0)")
        Assert.Contains("ครบ 1 รายการ", Body(Send("POST", "api/DDRequest/6101", New With {.itemid = "6201"}, tok)))
        Sql("update lib_itemclass set ddstatus = 0 where itemclassid = 61")
        ' With ddstatus 0 on the item class the request is refused, and after all the refusals
        ' only the one inserted request exists.
        Assert.Contains("""result"":""false""", Body(Send("POST", "api/DDRequest/6101", New With {.itemid = "6201"}, tok)))
        Assert.Equal("1", Scalar("select count(*) from lib_ddrequest where userid = 6101"))
    End Sub
End Class
