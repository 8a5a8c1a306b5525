Imports System.Globalization

''' <summary>A patron's loans, history, fines, deposit, notices, blocks and quota.</summary>
Public Class LoansAndNoticesTests

    ''' <summary>A due date n days from today, Thai calendar yyyyMMdd.</summary>
    Private Function Day(n As Integer) As String
        ' Works from the test machine's clock, not the database's. It adds 543 to the year and
        ' appends MMdd in invariant culture. So n = 0 yields eight digits: the year plus 543, then
        ' today's month and day.
        Dim d = Today.AddDays(n)
        Return (d.Year + 543).ToString & d.ToString("MMdd", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A patron at location 51, type 51, with none of these tests' rows left.</summary>
    Private Sub Patron(id As String, Optional deposit As String = "null")
        ' Clears this user's rows from each table these tests read, so counts such as "num" start
        ' from zero for the patron.
        For Each t In {"lib_circulation", "lib_cirfine", "lib_cirtransac", "lib_ciritemrequest", "lib_ddrequest", "lib_ptuser"}
            Sql("delete from " & t & " where userid=" & id)
        Next
        ' `deposit` is spliced in as SQL text. The default "null" leaves the column null, and
        ' "100" stores a number.
        Sql("insert into lib_ptuser(userid,memberid,pttypeid,locationid,deposit) values(" & id & "," & id & ",51,51," & deposit & ")")
    End Sub

    ''' <summary>Item and title for itemid; a loan of it when cirid is given.</summary>
    Private Sub Loan(cirid As Integer, user As String, itemid As Integer, title As String, due As Integer, Optional returned As String = "", Optional loc As Integer = 51, Optional cls As Integer = 51)
        ' Item and bib are rebuilt for itemid with barcode BC plus itemid and bib b plus itemid,
        ' which the assertions search for. `loc` and `cls` feed the ILL and quota tests.
        Sql("delete from lib_item where itemid=" & itemid, "delete from lib_bibinfo where bibid='b" & itemid & "'",
            "insert into lib_bibinfo(bibid,title) values('b" & itemid & "','" & title & "')",
            "insert into lib_item(itemid,barcode,bibid,itemclassid,locationid) values(" & itemid & ",'BC" & itemid & "','b" & itemid & "'," & cls & "," & loc & ")")
        ' With cirid 0 only the item is created; this is used for items that are held rather than
        ' lent. Checkout is set 7 days before due at 10:00:00, so due 5 gives checkout Day(-2) and
        ' due Day(5). An empty `returned` stores null, which keeps the loan open.
        If cirid > 0 Then Sql("insert into lib_circulation(cirid,itemid,userid,checkoutdate,duedate,returndate) values(" & cirid & "," & itemid & "," & user & ",'" & Day(due - 7) & " 10:00:00','" & Day(due) & "'," & If(returned = "", "null", "'" & returned & "'") & ")")
    End Sub

    Private Function Fine(id As Integer, cir As Integer, user As String, type As Integer, amount As Integer, paid As Integer, Optional dt As String = "") As String
        ' The old fine row is deleted at once. The insert is only returned as text, so the caller
        ' can run it inside its own Sql batch.
        Sql("delete from lib_cirfine where fineid=" & id)
        Return "insert into lib_cirfine(fineid,cirid,userid,finetype,fineamount,payamount,finedate) values(" & id & "," & cir & "," & user & "," & type & "," & amount & "," & paid & ",'" & dt & "')"
    End Function

    Private Function [Get](url As String, tok As String) As String
        Dim res = Send("GET", url, , tok)
        ' Maps a 204 answer to the string "204" so empty answers compare like any other body.
        Return If(res.StatusCode = HttpStatusCode.NoContent, "204", Body(res))
    End Function

    ''' <summary>
    ''' Only open loans are listed. Zebra is due sooner than Apple, so due-date order puts it first
    ''' and title order reverses them. The returned Old loan is left out.
    ''' </summary>
    <Fact>
    Sub CurrentLoansComeInTheSortAsked()
        Dim tok = Officer()
        Patron("5101") : Patron("5102")
        Loan(51011, "5101", 51011, "Zebra", 5)
        Loan(51012, "5101", 51012, "Apple", 9)
        Loan(51013, "5101", 51013, "Old", 1, Day(-1))
        Dim byDue = [Get]("api/GetBorrow/5101", tok)
        Assert.Contains("""num"":""2""", byDue)
        Assert.True(byDue.IndexOf("Zebra") < byDue.IndexOf("Apple"))
        Assert.DoesNotContain("Old", byDue)
        Dim byTitle = [Get]("api/GetBorrow/5101/title", tok)
        Assert.True(byTitle.IndexOf("Apple") < byTitle.IndexOf("Zebra"))
        Assert.Contains("BC51012", [Get]("api/opacMemberBorrow/5101", tok))
        ' A patron without loans gets 204 from GetBorrow but an empty JSON array from
        ' opacMemberBorrow.
        Assert.Equal("204", [Get]("api/GetBorrow/5102", tok))
        Assert.Equal("[]", [Get]("api/opacMemberBorrow/5102", tok))
    End Sub

    ''' <summary>
    ''' History holds returned loans only, latest return first. Second came back six days ago and
    ''' First 21 days ago, and the open OnLoan is excluded. Patron 5199 has no rows.
    ''' </summary>
    <Fact>
    Sub LoanHistoryListsReturnedLoans()
        Dim tok = Officer()
        Patron("5103")
        Loan(51031, "5103", 51031, "First", -20, Day(-21))
        Loan(51032, "5103", 51032, "Second", -5, Day(-6))
        Loan(51033, "5103", 51033, "OnLoan", 3)
        Dim h = [Get]("api/GetCheckOutHistory/5103", tok)
        Assert.Contains("""num"":""2""", h)
        Assert.True(h.IndexOf("Second") < h.IndexOf("First"))
        Assert.DoesNotContain("OnLoan", h)
        Assert.Contains("First", [Get]("api/opacMemberHistory/5103", tok))
        Assert.Equal("204", [Get]("api/GetCheckOutHistory/5199", tok))
    End Sub

    ''' <summary>
    ''' Late has a type 1 fine of 40 with 10 paid. Gone is an unreturned loan with an unpaid type 2
    ''' fine of 350. Paid has a fine of 25 that is fully paid.
    ''' </summary>
    <Fact>
    Sub FinesLostItemsAndPayments()
        Dim tok = Officer()
        Patron("5104")
        Loan(51041, "5104", 51041, "Late", -10, Day(-2))
        Loan(51042, "5104", 51042, "Gone", -30)
        Loan(51043, "5104", 51043, "Paid", -40, Day(-35))
        Sql("delete from lib_cirpaymenttype where cpid=51", "insert into lib_cirpaymenttype(cpid,cpname) values(51,'Cash')",
            Fine(51041, 51041, "5104", 1, 40, 10, Day(-2)), Fine(51042, 51042, "5104", 2, 350, 0, Day(-1)), Fine(51043, 51043, "5104", 1, 25, 25, Day(-35)),
            "insert into lib_cirtransac(invoiceid,cirid,userid,cpid,transacdate,transactime,realpaymoney) values('ABCDEFG',51043,5104,51,'" & Day(-35) & "','101010',25)",
            "insert into lib_cirtransac(invoiceid,cirid,userid,cpid,transacdate,transactime,realpaymoney) values('HIJKLMN',51041,5104,51,'" & Day(-2) & "','090000',10)")
        Dim fines = [Get]("api/GetRFine/5104", tok)
        ' num 2 counts the two fines with money still owed, Late and Gone. The fully paid fine is
        ' left out. Late's remainder is 40 - 10 = 30, and ToUpper makes the check independent of
        ' the key's case.
        Assert.Contains("""num"":""2""", fines)
        Assert.Contains("""REMAIN"":30.0", fines.ToUpper)
        Assert.DoesNotContain("Paid", fines)
        ' Only Gone, the unreturned loan with the type 2 fine, is listed as lost.
        Dim lost = [Get]("api/GetLostItem/5104", tok)
        Assert.Contains("""num"":""1""", lost) : Assert.Contains("Gone", lost)
        Dim paid = [Get]("api/GetFinePaymentHistory/5104", tok)
        Assert.Contains("""num"":""2""", paid)
        ' Invoice numbers come back rearranged: HIJKLMN is shown as MN/HIJKL, meaning the last two
        ' characters, a slash, then the first five. The newer payment comes first.
        Assert.True(paid.IndexOf("MN/HIJKL") < paid.IndexOf("FG/ABCDE"))
        Assert.Contains("Cash", paid)
        ' This runs after the history checks so num stayed 2. It adds a second payment of 2.5
        ' under invoice HIJKLMN, and getInvoice sums the invoice to 10 + 2.5 = 12.5.
        Sql("insert into lib_cirtransac(invoiceid,cirid,userid,cpid,transacdate,transactime,realpaymoney) values('HIJKLMN',51042,5104,51,'" & Day(-2) & "','090000',2.5)")
        Assert.Equal("12.5", New Invoice().getInvoice("5104", "HIJKLMN").total)
        For Each u In {"GetRFine", "GetLostItem", "GetFinePaymentHistory"} : Assert.Equal("204", [Get]("api/" & u & "/5199", tok)) : Next
    End Sub

    <Fact>
    Sub DepositAndFinesOverTheDepositFollowCirPartDeposit()
        Dim tok = Officer()
        Patron("5105", "100")
        ' Patron 5105 owes 80 + (50 - 5) = 125 against a deposit of 100. Without CirPartDeposit
        ' the flag is false, no deposit is shown and nothing is over.
        Sql("delete from lib_parameter where key='CirPartDeposit'", Fine(51051, 1, "5105", 1, 80, 0), Fine(51052, 2, "5105", 1, 50, 5))
        Assert.Contains("""flaguseinsure"":""false"",""currentdeposit"":""""", [Get]("api/GetBalance/5105", tok))
        Assert.Contains("""flaguseinsure"":""false"",""amoutover"":""0""", [Get]("api/FineOverBalanceNotice/5105", tok))
        Sql("insert into lib_parameter(key,value) values('CirPartDeposit','1')")
        Assert.Contains("""flaguseinsure"":""true"",""currentdeposit"":""100.00""", [Get]("api/GetBalance/5105", tok))
        ' With CirPartDeposit set to 1, the amount over the deposit is 125 - 100 = 25.00.
        Assert.Contains("""flaguseinsure"":""true"",""amoutover"":""25.00""", [Get]("api/FineOverBalanceNotice/5105", tok))
        Sql("update lib_ptuser set deposit=125 where userid=5105")
        ' A deposit of 125 leaves nothing over. The flag reads false again even though the
        ' parameter is still set.
        Assert.Contains("""flaguseinsure"":""false"",""amoutover"":""0""", [Get]("api/FineOverBalanceNotice/5105", tok))
        ' Removed so later tests see CirPartDeposit unset. The test also deletes it at the start
        ' in case a failed run left it.
        Sql("delete from lib_parameter where key='CirPartDeposit'")
    End Sub

    ''' <summary>
    ''' Due today goes to the due-date notice, due in 3 days to the before-due notice, and due
    ''' yesterday to the overdue notice. A loan due in 4 days appears in none of them, so the
    ''' before-due window reaches 3 days ahead but not 4. The returned loan appears in none either.
    ''' </summary>
    <Fact>
    Sub DueTodaySoonAndOverdueLoansGoToTheirNotices()
        Dim tok = Officer()
        Patron("5106")
        Loan(51061, "5106", 51061, "DueToday", 0)
        Loan(51062, "5106", 51062, "DueSoon", 3)
        Loan(51063, "5106", 51063, "DueLater", 4)
        Loan(51064, "5106", 51064, "Overdue", -1)
        Loan(51065, "5106", 51065, "Returned", -9, Day(-10))
        Dim today = [Get]("api/GetDuedateNotice/5106", tok)
        Dim soon = [Get]("api/GetBeforeDueNotice/5106", tok)
        Dim over = [Get]("api/GetOverDueNotice/5106", tok)
        Assert.Contains("""num"":""1""", today) : Assert.Contains("DueToday", today)
        Assert.Contains("""num"":""1""", soon) : Assert.Contains("DueSoon", soon)
        Assert.Contains("""num"":""1""", over) : Assert.Contains("Overdue", over)
        For Each w In {"DueLater", "Returned"} : Assert.DoesNotContain(w, today & soon & over) : Next
        For Each u In {"GetDuedateNotice", "GetBeforeDueNotice", "GetOverDueNotice"} : Assert.Equal("204", [Get]("api/" & u & "/5199", tok)) : Next
    End Sub

    ''' <summary>
    ''' Items 51071 and 51072 have no loan. For holds, only the request with requestflag 1 and
    ''' today's inform date gives a notice. For ILL, Elsewhere is lent from location 52 while the
    ''' patron belongs to 51, and AtHome at 51 is not listed. For delivery, only the status-0
    ''' request gives a notice, while the history lists both with the later request date first.
    ''' </summary>
    <Fact>
    Sub HoldOtherLocationAndDeliveryNotices()
        Dim tok = Officer()
        Patron("5107")
        Loan(0, "", 51071, "Ready", 0)
        Loan(0, "", 51072, "Waiting", 0)
        Loan(51073, "5107", 51073, "Elsewhere", 5, , 52)
        Loan(51074, "5107", 51074, "AtHome", 5)
        Sql("insert into lib_ciritemrequest(itemid,userid,informdate,requestflag,requestdate,requesttime) values(51071,5107,'" & Day(0) & "',1,'" & Day(-3) & "','100000')",
            "insert into lib_ciritemrequest(itemid,userid,requestflag,requestdate,requesttime) values(51072,5107,0,'" & Day(-1) & "','100000')",
            "insert into lib_ddrequest(userid,itemid,ddreqdate,ddreqtime,ddlocationid,ddreqstatus) values(5107,51071,'20240101','090000',51,0)",
            "insert into lib_ddrequest(userid,itemid,ddreqdate,ddreqtime,ddlocationid,ddreqstatus) values(5107,51072,'20240201','090000',51,1)")
        Dim hold = [Get]("api/GetHoldNotice/5107", tok)
        Assert.Contains("""num"":""1""", hold) : Assert.Contains("Ready", hold)
        Dim ill = [Get]("api/GetILLNotice/5107", tok)
        Assert.Contains("""num"":""1""", ill) : Assert.Contains("Elsewhere", ill)
        Dim dd = [Get]("api/GetDDRequestNotice/5107", tok)
        Assert.Contains("""num"":""1""", dd) : Assert.Contains("BC51071", dd)
        Dim ddh = [Get]("api/GetDDRequestHistory/5107", tok)
        Assert.Contains("""num"":""2""", ddh)
        Assert.True(ddh.IndexOf("BC51072") < ddh.IndexOf("BC51071"))
        For Each u In {"GetHoldNotice", "GetILLNotice", "GetDDRequestNotice", "GetDDRequestHistory"} : Assert.Equal("204", [Get]("api/" & u & "/5199", tok)) : Next
    End Sub

    ''' <summary>
    ''' A patron without loans or fines has no blocks and no notices.
    ''' </summary>
    <Fact>
    Sub OverdueLoansHardBlockUnpaidFinesSoftBlockAndNoticesCountThem()
        Dim tok = Officer()
        Patron("5108")
        Assert.Equal("204", [Get]("api/GetBlockNotice/5108", tok))
        Assert.Equal("204", [Get]("api/GetNotice/5108", tok))
        ' Late is open and two days overdue, which gives a hard block. Fine was returned but its
        ' fine of 12 is unpaid, which gives a soft block.
        Loan(51081, "5108", 51081, "Late", -2)
        Loan(51082, "5108", 51082, "Fine", -5, Day(-1))
        Sql(Fine(51081, 51082, "5108", 1, 12, 0))
        Dim blocks = [Get]("api/GetBlockNotice/5108", tok)
        Assert.Contains("""num"":""2""", blocks)
        Assert.Contains("""SoftBlock"":[{""blockcode"":""fine""", blocks)
        Assert.Contains("""HardBlock"":[{""blockcode"":""overdue"",""blocknote"":""ทรัพยากรบาร์โค้ด BC51081", blocks)
        ' CirPatron.CheckBlock reports the same overdue loan through throwMessage, with a count of
        ' 1.
        Dim cp As New CirPatron("5108") : cp.CheckBlock("5108")
        Assert.Contains("เกินกำหนดส่ง 1", cp.throwMessage)
        Dim notice = [Get]("api/GetNotice/5108", tok)
        ' The total of 3 is the one overdue notice plus the two blocks.
        Assert.Contains("""Counts"":[{""num"":""3""}]", notice)
        Assert.Contains("{""notice"":""overdue"",""num"":1}", notice)
        Assert.Contains("{""notice"":""block"",""num"":2}", notice)
    End Sub

    ''' <summary>
    ''' For type 51 at location 51, policy allows 5 of class 51 and 2 of class 52. The row for
    ''' location 52 does not apply because the patron is at 51. Both classes belong to group 5,
    ''' which is capped at 6.
    ''' </summary>
    <Fact>
    Sub CheckoutQuotaCountsOpenLoansPerClassAndPerGroup()
        Dim tok = Officer()
        Patron("5109")
        Sql("delete from lib_ptpolicy where pttypeid=51", "delete from lib_itemclass where itemclassid in (51,52)", "delete from lib_itemclassgrpoccup where pttypeid=51",
            "delete from lib_parameter where key='grpsumcir'",
            "insert into lib_itemclass(itemclassid,itemclassname,grpid) values(51,'Book',5),(52,'Thesis',5)",
            "insert into lib_ptpolicy(itemclassid,maxoccup,locationid,pttypeid) values(51,5,51,51),(52,2,51,51),(51,9,52,51)",
            "insert into lib_itemclassgrpoccup(grpid,maxcirnum,locationid,pttypeid) values(5,6,51,51)")
        Loan(51091, "5109", 51091, "A", 5)
        Loan(51092, "5109", 51092, "B", 5)
        Loan(51093, "5109", 51093, "C", 5, , , 52)
        ' D is returned and does not count. That leaves 2 open loans in class 51 and 1 in class
        ' 52, so the remainders are 5 - 2 = 3 and 2 - 1 = 1.
        Loan(51094, "5109", 51094, "D", -9, Day(-9))
        Dim q = [Get]("api/CheckoutQuota/5109", tok)
        Assert.Contains("""num"":""2""", q)
        Assert.Contains("""ITEMCLASSID"":""51"",""ITEMCLASSNAME"":""Book"",""MAXCIRNUM"":5.0,""BORROWNUM"":2.0,""REMAIN"":3.0", q)
        Assert.Contains("""ITEMCLASSID"":""52"",""ITEMCLASSNAME"":""Thesis"",""MAXCIRNUM"":2.0,""BORROWNUM"":1.0,""REMAIN"":1.0", q)
        ' With grpsumcir true, one row per group replaces the per-class rows: classes 51 and 52
        ' together, 3 loans against 6.
        Sql("insert into lib_parameter(key,value) values('grpsumcir','true')")
        q = [Get]("api/CheckoutQuota/5109", tok)
        ' Removed before asserting, so a failing check cannot leave the parameter set for other
        ' tests.
        Sql("delete from lib_parameter where key='grpsumcir'")
        Assert.Contains("""ITEMCLASSID"":""51, 52"",""GRPID"":""5"",""MAXCIRNUM"":6.0,""BORROWNUM"":3.0,""REMAIN"":3.0", q)
        Assert.Equal("204", [Get]("api/CheckoutQuota/5199", tok))
    End Sub
End Class
