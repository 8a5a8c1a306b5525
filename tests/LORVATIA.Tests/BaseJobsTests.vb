''' <summary>Token check, officer sign-in and profile, gate log, purchase suggestions.</summary>
Public Class BaseJobsTests
    Private Const Secret As String = "5eb65d433a752f20d1da4eb86c784c8a" ' MD5 of "secret"

    ''' <summary>
    ''' The member and the officer share one id, with the member named Ann Lee. Lockflag, group and
    ''' status are parameters so the refusal test can break one condition per officer.
    ''' </summary>
    Private Sub AddOfficer(id As String, user As String, lockflag As Integer, grp As Integer, status As Integer)
        Sql("delete from lib_ptofficer where officerid='" & id & "'", "delete from lib_ptmember where memberid='" & id & "'",
            "insert into lib_ptmember(memberid,fnamethai,lnamethai,picpath) values('" & id & "','Ann','Lee','ann.jpg')",
            "insert into lib_ptofficer(officerid,username,password,lockflag,offgrpid,officerstatus,memberid) values('" & id & "','" & user & "','" & Secret & "'," & lockflag & "," & grp & "," & status & ",'" & id & "')")
    End Sub

    <Fact>
    Sub TokenCheckRefusesMissingGarbledExpiredAndLockedTokens()
        ' The good token is made first and used again after the lock is set, which shows the lock
        ' is checked on every request, not when the token was made.
        Dim good = Officer()
        Assert.Equal(HttpStatusCode.Unauthorized, Send("GET", "api/OfficerData/9000").StatusCode)
        Assert.Equal(HttpStatusCode.Unauthorized, Send("GET", "api/OfficerData/9000", , "garbled").StatusCode)
        ' A token stamped 31 minutes ago is refused, so the accepted age is less than that.
        Assert.Equal(HttpStatusCode.Unauthorized, Send("GET", "api/OfficerData/9000", , Token("tester", Now.AddMinutes(-31))).StatusCode)
        ' A well-formed token for a user with no officer row is refused as well.
        Assert.Equal(HttpStatusCode.Unauthorized, Send("GET", "api/OfficerData/9000", , Token("nobody")).StatusCode)
        Assert.Equal(HttpStatusCode.OK, Send("GET", "api/OfficerData/9000", , good).StatusCode)
        Sql("update lib_ptofficer set lockflag=1 where officerid='9000'")
        Assert.Equal(HttpStatusCode.Unauthorized, Send("GET", "api/OfficerData/9000", , good).StatusCode)
    End Sub

    <Fact>
    Sub OfficerLoginGivesTheOfficerAndRecordsTheSession()
        Dim tok = Officer()
        ' The user name is stored as Alice but sent as alice, so the login match must ignore case.
        ' The password is sent in plain text and compared against the stored hash.
        AddOfficer("9101", "Alice", 0, 1, 1)
        Sql("delete from lib_useronline where officerid='9101'")
        Dim res = Send("POST", "api/OfficerLogin", New With {.username = "alice", .password = "secret", .IP = "127.0.0.9"}, tok)
        Assert.Equal(HttpStatusCode.OK, res.StatusCode)
        Assert.Contains("Ann Lee", Body(res))
        ' The IP from the form is what gets stored. The old row for 9101 was deleted first, so
        ' only this login's row can be read.
        Assert.Equal("127.0.0.9", Scalar("select ipaddress from lib_useronline where officerid='9101'"))
    End Sub

    <Fact>
    Sub OfficerLoginRefusals()
        Dim tok = Officer()
        AddOfficer("9102", "bob", 0, 1, 1)
        AddOfficer("9103", "carl", 1, 1, 1)
        AddOfficer("9104", "dora", 0, 5, 1)
        AddOfficer("9105", "emil", 0, 1, 0)
        ' Each case breaks one rule: wrong password, unknown user, locked carl, dora in group 5,
        ' emil with status 0, and an empty password. Every one must give 401 with a Message in the
        ' body.
        For Each c In {New With {.u = "bob", .p = "wrong"}, New With {.u = "nobody", .p = "secret"}, New With {.u = "carl", .p = "secret"},
                       New With {.u = "dora", .p = "secret"}, New With {.u = "emil", .p = "secret"}, New With {.u = "bob", .p = ""}}
            Dim res = Send("POST", "api/OfficerLogin", New With {.username = c.u, .password = c.p, .IP = ""}, tok)
            Assert.Equal(HttpStatusCode.Unauthorized, res.StatusCode)
            Assert.Contains("Message", Body(res))
        Next
    End Sub

    <Fact>
    Sub OfficerDataGivesTheOfficerAndApplications()
        Dim tok = Officer()
        AddOfficer("9106", "fay", 0, 1, 1)
        Dim res = Send("GET", "api/OfficerData/9106", , tok)
        Assert.Equal(HttpStatusCode.OK, res.StatusCode)
        ' Fullname is the member's first and last name joined by a space, and it follows officerid
        ' in the JSON.
        Assert.Contains("""officer"":[{""officerid"":""9106"",""Fullname"":""Ann Lee""", Body(res))
        ' An id with no officer gives NoContent rather than an error.
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/OfficerData/9999", , tok).StatusCode)
    End Sub

    <Fact>
    Sub BringoutItemLogsTheGatePassage()
        Dim tok = Officer()
        Sql("delete from lib_itembringout where barcode='BR-1'")
        Dim res = Send("POST", "api/BringoutItem", New With {.barcode = "BR-1", .gatename = "north"}, tok)
        Assert.Contains("""result"":""true""", Body(res))
        ' The gate is found by today's date written as yyyyMMdd in the Thai Buddhist calendar, so
        ' the service stores the date in that form. The row was deleted first, so only this
        ' passage matches.
        Assert.Equal("north", Scalar("select gate from lib_itembringout where barcode='BR-1' and itembringoutdate=to_char(sysdate,'yyyyMMdd','NLS_CALENDAR=''THAI BUDDHA''')"))
    End Sub

    <Fact>
    Sub PurchaseSuggestionsAreStoredAndListed()
        Dim tok = Officer()
        ' Clears and seeds the rows both suggestion kinds are checked against: member and user
        ' 9201 (Pat Ron), vendor 0, and process status 1.
        Sql("delete from lib_acqsuggestion where suggestuserid in ('9201','9202')", "delete from lib_acqedbsuggest where suggestuserid='9201'",
            "delete from lib_ptuser where userid='9201'", "delete from lib_ptmember where memberid='9201'",
            "delete from lib_acqvendor where vdid='0'", "delete from lib_acqprocessstatus where pcsid='1'",
            "insert into lib_acqvendor(vdid,vdnameth) values('0','Any')", "insert into lib_acqprocessstatus(pcsid,pcsdetailthai) values('1','Wait')",
            "insert into lib_ptmember(memberid,fnamethai,lnamethai) values('9201','Pat','Ron')", "insert into lib_ptuser(userid,memberid) values('9201','9201')")
        For Each t In {"First title", "Second title"}
            ' Empty prices and amount are accepted, and each post answers OK.
            Assert.Equal(HttpStatusCode.OK, Send("POST", "api/AcqSuggestion/9201", New With {.title = t, .author = "Writer", .isn = "123", .prices = "", .amount = "", .reason = "need"}, tok).StatusCode)
        Next
        Dim listed = Body(Send("GET", "api/AcqSuggestion/9201", , tok))
        ' num is the number of listed suggestions, so two posts give 2.
        Assert.Contains("""num"":""2""", listed)
        Assert.Contains("Second title", listed)
        ' The shortest stored sgtime is exactly six characters long for both rows.
        Assert.Equal("6", Scalar("select min(length(sgtime)) from lib_acqsuggestion where suggestuserid='9201'"))
        ' A user with no suggestions gives NoContent.
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/AcqSuggestion/9202", , tok).StatusCode)
        Assert.Equal(HttpStatusCode.OK, Send("POST", "api/AcqSuggestionEDB/9201", New With {.title = "Journal DB", .author = "About it", .vdid = "0", .prices = "", .reason = "research"}, tok).StatusCode)
        ' Title, author, vdid and reason go to esgtitle, esgdescription, esgvdid and esgreason, so
        ' the author field ends up as the description.
        Assert.Equal("Journal DB|About it|0|research", Scalar("select esgtitle||'|'||esgdescription||'|'||esgvdid||'|'||esgreason from lib_acqedbsuggest where suggestuserid='9201'"))
        ' An author of 4001 characters, just past 4000, is refused with NotImplemented.
        Assert.Equal(HttpStatusCode.NotImplemented, Send("POST", "api/AcqSuggestionEDB/9201", New With {.title = "Too long", .author = New String("x"c, 4001), .vdid = "0", .prices = "", .reason = "r"}, tok).StatusCode)
    End Sub
End Class

''' <summary>The data layer's rules that the jobs rest on.</summary>
Public Class DataLayerTests
    <Fact>
    Sub ParametersBindByPosition()
        ' Parameters bind by position, not by name. The three placeholders :b, :a, :b take the
        ' values 1, 2 and 3 in order, so x is 1, y is 2 and z is 3, even though :b appears twice.
        Dim dt = New db().GetDatatable("select :b as x, :a as y, :b as z from dual",
            {New SQLParam(":a", "1", OracleDbType.Varchar2, 100), New SQLParam(":b", "2", OracleDbType.Varchar2, 100), New SQLParam(":c", "3", OracleDbType.Varchar2, 100)})
        ' The columns are read as X, Y and Z because Oracle returns unquoted aliases in upper
        ' case.
        Assert.Equal("1|2|3", dt.Rows(0)("X") & "|" & dt.Rows(0)("Y") & "|" & dt.Rows(0)("Z"))
    End Sub

    <Fact>
    Sub AFailedStatementRollsTheTransactionBack()
        Sql("delete from lib_itembringout where barcode='TX-1'")
        Dim conn As New Database.DbConnection()
        conn.TransactionStart()
        ' This insert succeeds inside the transaction, and the next one fails on the missing
        ' table, leaving its message in getError.
        conn.TransExecute("insert into lib_itembringout(barcode,gate) values('TX-1','g')")
        conn.TransExecute("insert into no_such_table values(1)")
        Assert.NotEqual("", conn.getError)
        conn.TransactionRollback()
        conn.CloseConn(Nothing)
        ' After the rollback the first insert is gone too, so no row matches and Scalar gives an
        ' empty string.
        Assert.Equal("", Scalar("select gate from lib_itembringout where barcode='TX-1'"))
    End Sub
End Class
