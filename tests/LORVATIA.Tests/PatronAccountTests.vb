''' <summary>Patron sign-in and applications, profile, user name and password, privacy flag, saved lists.</summary>
Public Class PatronAccountTests
    Private Const Secret As String = "5eb65d433a752f20d1da4eb86c784c8a" ' MD5 of "secret"

    ''' <summary>
    ''' Deletes by id and by lower-cased user name, so a leftover account with the same name in
    ''' another case cannot match a login. Each patron gets type 4901, location 4801, privacy flag
    ''' 0, and the Secret hash as its password.
    ''' </summary>
    Private Sub Patron(id As String, user As String, status As Integer, expire As String)
        Sql("delete from lib_ptuser where userid='" & id & "' or lower(username)='" & user.ToLower & "'", "delete from lib_ptmember where memberid='" & id & "'",
            "insert into lib_ptmember(memberid,fnamethai,lnamethai,picpath,mobile,email) values('" & id & "','Nok','Dee','" & id & ".jpg','0811111111','nok@x.org')",
            "insert into lib_ptuser(userid,memberid,pttypeid,locationid,username,password,userstatus,expiredate,privacyflag) values('" & id & "','" & id & "','4901','4801','" & user & "','" & Secret & "'," & status & ",'" & expire & "',0)")
    End Sub

    ''' <summary>
    ''' App 4001 is granted to type 4901 only and 4002 to type 4902 only. A type-4901 patron should
    ''' therefore see privilege 1 for Renew4 and 0 for Hold4.
    ''' </summary>
    Private Sub Apps()
        Sql("delete from lib_opacapp where appid in (4001,4002)", "delete from lib_opacapppriv where appid in (4001,4002)",
            "delete from lib_pttype where pttypeid in (4901,4902)", "delete from lib_location where locationid=4801",
            "insert into lib_opacapp(appid,appname) values(4001,'Renew4')", "insert into lib_opacapp(appid,appname) values(4002,'Hold4')",
            "insert into lib_opacapppriv(appid,pttypeid) values(4001,4901)", "insert into lib_opacapppriv(appid,pttypeid) values(4002,4902)",
            "insert into lib_pttype(pttypeid,pttypename) values(4901,'Student4')", "insert into lib_pttype(pttypeid,pttypename) values(4902,'Staff4')",
            "insert into lib_location(locationid,locationnamethai) values(4801,'Main4')")
    End Sub

    ''' <summary>
    ''' Login ignores case in the user name: nok4101 and NOK4101 both match Nok4101. It returns
    ''' every app with a privilege flag for the patron's type.
    ''' </summary>
    <Fact>
    Sub PatronSignInGivesThePatronAndTheApplicationsOfItsType()
        Dim tok = Officer()
        Apps()
        Patron("4101", "Nok4101", 1, "29991231")
        Dim txt = Body(Send("POST", "api/MemberLogin", New With {.username = "nok4101", .password = "secret"}, tok))
        Assert.Contains("""Member"":[{""USERID"":4101.0", txt)
        Assert.Contains("""APPNAME"":""Renew4"",""privilege"":""1""", txt)
        Assert.Contains("""APPNAME"":""Hold4"",""privilege"":""0""", txt)
        ' A wrong password gives 204 from MemberLogin, while opacLogin answers an empty password
        ' with an empty array.
        Assert.Equal(HttpStatusCode.NoContent, Send("POST", "api/MemberLogin", New With {.username = "nok4101", .password = "wrong"}, tok).StatusCode)
        Assert.Contains("""PTTYPENAME"":""Student4""", Body(Send("POST", "api/opacLogin", New With {.username = "NOK4101", .password = "secret"}, tok)))
        Assert.Equal("[]", Body(Send("POST", "api/opacLogin", New With {.username = "nok4101", .password = ""}, tok)))
    End Sub

    ''' <summary>
    ''' An expired patron (4103) and one with status 0 (4104) still come back, but with privilege 0.
    ''' A patron with no expiry date set (4105) is treated like an unexpired one.
    ''' </summary>
    <Fact>
    Sub ApplicationPrivilegesOnlyForAnActiveUnexpiredPatron()
        Dim tok = Officer()
        Apps()
        Patron("4102", "p4102", 1, "29991231")
        Patron("4103", "p4103", 1, "25000101")
        Patron("4104", "p4104", 0, "29991231")
        Patron("4105", "p4105", 1, "")
        Assert.Contains("Renew4"",""privilege"":""1""", Body(Send("POST", "api/MemberApplicationPrivilege/4102", , tok)))
        Assert.Contains("Renew4"",""privilege"":""1""", Body(Send("POST", "api/MemberApplicationPrivilege/4105", , tok)))
        For Each id In {"4103", "4104"}
            Dim txt = Body(Send("POST", "api/MemberApplicationPrivilege/" & id, , tok))
            Assert.Contains("""USERID"":" & id, txt)
            Assert.Contains("Renew4"",""privilege"":""0""", txt)
        Next
        ' An id with no patron gives 204.
        Assert.Equal(HttpStatusCode.NoContent, Send("POST", "api/MemberApplicationPrivilege/4199", , tok).StatusCode)
    End Sub

    ''' <summary>
    ''' A successful PUT is visible to every later read. fname lands in fnamethai, as MemberData
    ''' shows, and the privacy flag reads back as 1.
    ''' </summary>
    <Fact>
    Sub ProfileEditIsSeenByTheNextRead()
        Dim tok = Officer()
        Apps()
        Patron("4106", "p4106", 1, "29991231")
        Dim res = Send("PUT", "api/PatronDetail/4106", New With {.fname = "Kai", .lname = "Ruk", .mobile = "0899999999", .email = "kai@x.org", .privacyflag = "1"}, tok)
        Assert.Contains("""result"":""true""", Body(res))
        Assert.Contains("""FNAME"":""Kai"",""LNAME"":""Ruk"",""MOBILE"":""0899999999"",""EMAIL"":""kai@x.org"",""PRIVACYFLAG"":1.0", Body(Send("GET", "api/PatronDetail/4106", , tok)))
        Dim member = Body(Send("GET", "api/MemberData/4106", , tok))
        Assert.Contains("""FNAMETHAI"":""Kai""", member)
        Assert.Contains("""PTTYPENAME"":""Student4"",""LOCATIONID"":4801.0,""LOCATIONNAMETHAI"":""Main4""", member)
        Assert.Contains("""LNAMETHAI"":""Ruk""", Body(Send("GET", "api/GetPublicData/4106", , tok)))
        Dim types = Body(Send("GET", "api/GetPatronType", , tok))
        Assert.Contains("Student4", types)
        Assert.Contains("Staff4", types)
        ' Unknown ids give 204 on all three reads.
        For Each u In {"api/PatronDetail/4199", "api/MemberData/4199", "api/GetPublicData/4199"}
            Assert.Equal(HttpStatusCode.NoContent, Send("GET", u, , tok).StatusCode)
        Next
    End Sub

    ''' <summary>
    ''' A blank first name is refused with a non-empty reason, and the stored name stays Nok.
    ''' </summary>
    <Fact>
    Sub ProfileEditRefusesABlankNameAndSavesWhatIsSent()
        Dim tok = Officer()
        Patron("4107", "p4107", 1, "29991231")
        Dim txt = Body(Send("PUT", "api/PatronDetail/4107", New With {.fname = "", .lname = "Ruk", .mobile = "", .email = "", .privacyflag = "0"}, tok))
        Assert.Contains("""result"":""false"",""reason"":""", txt)
        Assert.DoesNotContain("""reason"":""""", txt)
        Assert.Equal("Nok", Scalar("select fnamethai from lib_ptmember where memberid=4107"))
        ' This PUT sends no privacyflag. Mobile and email are stored exactly as given, with no
        ' format check on either.
        Assert.Contains("""result"":""true""", Body(Send("PUT", "api/PatronDetail/4107", New With {.fname = "Kai", .lname = "Ruk", .mobile = "+66 81 234 5678", .email = "kai"}, tok)))
        Assert.Equal("Kai:+66 81 234 5678:kai:", Scalar("select fnamethai||':'||mobile||':'||email||':'||to_char(privacyflag) from lib_ptmember join lib_ptuser using(memberid) where memberid=4107"))
    End Sub

    ''' <summary>
    ''' After the update the new name and password log in, and the old pair no longer does.
    ''' </summary>
    <Fact>
    Sub NewUserNameAndPasswordReplaceTheOld()
        Dim tok = Officer()
        Patron("4108", "p4108", 1, "29991231")
        Patron("4109", "p4109", 1, "29991231")
        Assert.Contains("""result"":""true""", Body(Send("PUT", "api/UpdateUserPass/4108", New With {.username = "q4108", .password = "fresh"}, tok)))
        Assert.Equal(HttpStatusCode.OK, Send("POST", "api/MemberLogin", New With {.username = "q4108", .password = "fresh"}, tok).StatusCode)
        Assert.Equal(HttpStatusCode.NoContent, Send("POST", "api/MemberLogin", New With {.username = "p4108", .password = "secret"}, tok).StatusCode)
        ' An empty user name or an empty password is refused, and the stored name stays q4108.
        For Each f In {New With {.username = "", .password = "x"}, New With {.username = "z4108", .password = ""}}
            Assert.Contains("""result"":""false"",""reason"":""", Body(Send("PUT", "api/UpdateUserPass/4108", f, tok)))
        Next
        Assert.Equal("q4108", Scalar("select username from lib_ptuser where userid=4108"))
        ' P4109 is stored as given even though patron 4109 holds p4109, which differs only in
        ' case.
        Assert.Contains("""result"":""true""", Body(Send("PUT", "api/UpdateUserPass/4108", New With {.username = "P4109", .password = "x"}, tok)))
        Assert.Equal("P4109", Scalar("select username from lib_ptuser where userid=4108"))
    End Sub

    ''' <summary>
    ''' Only a valid flag is saved. A flag of 5 is refused and the stored flag stays 1.
    ''' </summary>
    <Fact>
    Sub PrivacyFlagIsSetAndRead()
        Dim tok = Officer()
        Patron("4110", "p4110", 1, "29991231")
        Assert.Contains("""result"":""true""", Body(Send("PUT", "api/PatronPrivacy/4110", New With {.flag = "1"}, tok)))
        Assert.Contains("""result"":""1""", Body(Send("GET", "api/PatronPrivacy/4110", , tok)))
        Assert.Contains("""result"":""false""", Body(Send("PUT", "api/PatronPrivacy/4110", New With {.flag = "5"}, tok)))
        Assert.Contains("""result"":""1""", Body(Send("GET", "api/PatronPrivacy/4110", , tok)))
    End Sub

    ''' <summary>
    ''' Lists 4501 and 4502 belong to user 4111, for whom no patron row is created. For the bib in
    ''' the path, each list carries its entries and HaveBibID, which is true only where that bib is
    ''' in the list.
    ''' </summary>
    <Fact>
    Sub SavedListsTellWhetherTheTitleIsInEachList()
        Dim tok = Officer()
        Sql("delete from lib_mylistbib where mlid in (4501,4502)", "delete from lib_mylist where mlid in (4501,4502)",
            "insert into lib_mylist(mlid,userid,name) values(4501,4111,'Later4')", "insert into lib_mylist(mlid,userid,name) values(4502,4111,'Done4')")
        For Each b In {"b0004001", "b0004002"}
            Assert.Equal("true", Body(Send("PUT", "api/opacMemberCollectionAddBib", New With {.MLID = "4501", .BIBID = b, .Note = ""}, tok)))
        Next
        Dim lists = Body(Send("GET", "api/opacMemberCollection/4111/b0004002", , tok))
        Assert.Contains("""MLID"":""4501"",""NAME"":""Later4"",""Collctions"":[{""MBID"":", lists)
        Assert.Contains("""BIBID"":""b0004002"",""BookCover"":", lists)
        Assert.Contains("""HaveBibID"":true}", lists)
        Assert.Contains("""NAME"":""Done4"",""Collctions"":[],""HaveBibID"":false}", lists)
        ' After b0004002 is deleted from 4501, the other bib stays and no list reports HaveBibID
        ' true.
        Assert.Equal("true", Body(Send("DELETE", "api/opacMemberCollectionDeleteBib/4501/b0004002", , tok)))
        lists = Body(Send("GET", "api/opacMemberCollection/4111/b0004002", , tok))
        Assert.Contains("b0004001", lists)
        Assert.DoesNotContain("b0004002", lists)
        Assert.DoesNotContain("""HaveBibID"":true", lists)
    End Sub
End Class
