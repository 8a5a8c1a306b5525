''' <summary>Record display, copies and holdings, related titles and news, lookup lists, suggestion outcome.</summary>
Public Class RecordDisplayTests
    ''' <summary>A MARC row; "$" stands for the subfield separator ChrW(31).</summary>
    Private Shared Function Tag(id As String, t As String, text As String, Optional table As String = "lib_bibdirdf") As String
        ' Builds one insert statement for a MARC field row. Every "$" in text becomes ChrW(31),
        ' and ChrW(30), the MARC field terminator, is appended. The first two characters of text
        ' are the indicators, so "10$aFirst book" stores indicators "10" before the first
        ' subfield. Values are spliced into quoted literals, so id, t and text must contain no
        ' single quote.
        Return "insert into " & table & " values('" & id & "','" & t & "','" & text.Replace("$", ChrW(31)) & ChrW(30) & "')"
    End Function

    ''' <summary>Three records, two copies (one on loan, held by user 7101), a serial holding, an article.</summary>
    Private Shared Function Records() As String
        ' The deletes come first so every test starts from the same rows, whatever earlier runs
        ' left. Keys sit in the 7000 range or start with b7000000 or j7000001, which keeps them
        ' apart from other data. b70000001 carries every tag the display tests read. Copy 70001 is
        ' Available, and copy 70002 is Checked out with a request by user 7101. Holding 7001 pairs
        ' an 853 caption row with an 863 value row, and j7000001 is the article kept in the serial
        ' tables.
        Sql("delete from lib_bibdirdf where bibid like 'b7000000%'", "delete from lib_bibinfo where bibid like 'b7000000%'", "delete from v_bib008bk where bibid like 'b7000000%'",
            "delete from lib_item where itemid in (70001,70002)", "delete from lib_itemlabel where itemid=70001", "delete from lib_itemstatus where itemstatusid in (7001,7002)",
            "delete from lib_location where locationid=7001", "delete from lib_ciritemrequest where itemid=70002", "delete from lib_srlmarcholding where holdingid=7001",
            "delete from lib_srltaglist where holdingid=7001", "delete from lib_srljfilter where jmarcid='j7000001'", "delete from lib_srljtaglist where jmarcid='j7000001'",
            "insert into lib_bibinfo values('b70000001','First book','Smith, Ann.',1),('b70000002','Second book','Jones, Bo.',1),('b70000003','Thesis','Lee, Cy.',1)",
            Tag("b70000001", "020", "  $a9741234567$c100 baht"), Tag("b70000001", "100", "1 $aSmith, Ann."),
            Tag("b70000001", "245", "10$aFirst book :$bon cats /$cAnn Smith."), Tag("b70000001", "260", "  $aBangkok :$bPress,$c2001."),
            Tag("b70000001", "500", "  $aIndex."), Tag("b70000001", "504", "  $aBibliography."),
            Tag("b70000001", "650", " 0$aCats."), Tag("b70000001", "700", "1 $aLee, Cy."),
            Tag("b70000001", "856", "40$uhttp://e.example/1$yFull text"),
            Tag("b70000002", "245", "10$aSecond book."), Tag("b70000002", "650", " 0$aCats."),
            Tag("b70000003", "650", " 0$aCats."),
            "insert into v_bib008bk values('b70000001','o',' '),('b70000003','o','m')",
            "insert into lib_location(locationid,locationinitial,locationnamethai) values(7001,'ML','Main')",
            "insert into lib_itemstatus values(7001,'Available'),(7002,'Checked out')",
            "insert into lib_item(itemid,barcode,bibid,copy,callno,locationid,itemstatusid) values(70001,'B70001','b70000001',1,'025.04',7001,7001),(70002,'B70002','b70000001',2,'025.04',7001,7002)",
            "insert into lib_ciritemrequest(itemid,userid,requestflag) values(70002,7101,0)",
            "insert into lib_srlmarcholding values(7001,7001,'b70000001','00000ny')",
            "insert into lib_srltaglist values(7001,'853','  " & ChrW(31) & "aVol." & ChrW(31) & "i(year)'),(7001,'863','  " & ChrW(31) & "i2001" & ChrW(31) & "a1" & ChrW(30) & "')",
            "insert into lib_srljfilter values('j7000001','An article')",
            Tag("j7000001", "245", "10$aAn article.", "lib_srljtaglist"), Tag("j7000001", "773", "0 $tJournal$gp. 10-20", "lib_srljtaglist"))
        ' Each test takes this value as the token it passes to every Send.
        Return Officer()
    End Function

    <Fact>
    Sub RecordDisplayComesFromTheTags()
        Dim tok = Records()
        ' The Title entry joins the 245 subfields with their codes dropped, so "10$aFirst book
        ' :$bon cats /$cAnn Smith." becomes "First book : on cats / Ann Smith.". The ISBN entry
        ' holds only the 020 $a, without the $c price.
        Dim info = Body(Send("GET", "api/BibInfo/b70000001", , tok))
        For Each s In {"""FIELD"":""Title"",""DATA"":""First book : on cats / Ann Smith.""", """DATA"":""Smith, Ann.""", """DATA"":""9741234567""", """DATA"":""Cats.""", """DATA"":""http://e.example/1"""}
            Assert.Contains(s, info)
        Next
        ' b70000002 has no 100 tag, so Author is null while Title is the whole 245 text.
        Assert.Contains("""Title"":""Second book."",""Author"":null", Body(Send("GET", "api/GetBibInfo/b70000002", , tok)))
        ' The card joins the 500 and 504 notes with " -- " and numbers the tracings, with subject
        ' 650 before added entry 700: "1. Cats. 2. Lee, Cy.".
        Assert.Contains("""NOTE"":""Index. -- Bibliography."",""ISBN"":""9741234567"",""TRACING"":""1. Cats. 2. Lee, Cy.""", Body(Send("GET", "api/BibCard/b70000001", , tok)))
        ' The raw view splits off the two indicator characters and shows ChrW(31) as "$" again.
        Assert.Contains("""TAG"":""245"",""INDICATOR"":""10"",""DATA"":""$aFirst book :$bon cats /$cAnn Smith.""", Body(Send("GET", "api/BibMARC/b70000001", , tok)))
        Dim book = Body(Send("GET", "api/BookInfo/b70000001", , tok))
        ' The cover path uses the bibid without its letter, so b70000001 gives 70000001.
        ' "avaliable" is "1" because only copy 70001 has the Available status.
        Assert.Contains("/bookcover/70000001/70000001-fc-a.jpg"",""avaliable"":""1""", book)
        ' Each 856 gives one entry, pairing $u as URL with $y as TEXT.
        Assert.Equal("[{""URL"":""http://e.example/1"",""TEXT"":""Full text""}]", Body(Send("GET", "api/GetBook856/b70000001", , tok)))
        ' An id starting with "j" is answered from the serial article tables. TITLE comes from
        ' lib_srljfilter ("An article"), while BibInfo below reads the 245 tag and so keeps the
        ' period.
        Assert.Contains("""Book"":[{""JMARCID"":""j7000001"",""TITLE"":""An article"",""bookcoverurl"":""NoImage""}]", Body(Send("GET", "api/BookInfo/j7000001", , tok)))
        Assert.Contains("""DATA"":""An article.""", Body(Send("GET", "api/BibInfo/j7000001", , tok)))
        ' PAGE is the 773 $g text.
        Assert.Equal("[{""JMARCID"":""j7000001"",""TITLE"":""An article"",""PAGE"":""p. 10-20""}]", Body(Send("GET", "api/getJMarcPage/j7000001", , tok)))
        ' Counts come back as doubles. The open request on copy 70002 is not counted as a
        ' checkout, so 2 items give 1 available and 0 checkouts.
        Assert.Contains("""ITEMS"":2.0,""AVALIABLE"":1.0,""CHECKOUTS"":0.0", Body(Send("GET", "api/BibStatic/b70000001", , tok)))
        ' For an unknown id these endpoints answer 204 with no body, whereas GetBibInfo answers
        ' with a literal null.
        For Each url In {"api/BibInfo/b79999999", "api/BibCard/b79999999", "api/BibMARC/b79999999", "api/getJMarcPage/j7999999", "api/BibStatic/b79999999"}
            Assert.Equal(HttpStatusCode.NoContent, Send("GET", url, , tok).StatusCode)
        Next
        Assert.Equal("null", Body(Send("GET", "api/GetBibInfo/b79999999", , tok)))
    End Sub

    <Fact>
    Sub CopiesStatusesAndHoldings()
        Dim tok = Records()
        ' Without a user id, USERHOLD is 0 even though copy 70002 has one request. Passing 7101,
        ' the requester, turns it into 1.
        Dim items = Body(Send("GET", "api/GetItem/b70000001", , tok))
        Assert.Contains("""BARCODE"":""B70001""", items)
        Assert.Contains("""ITEMSTATUSNAME"":""Checked out"",""HOLDS"":1.0,""USERHOLD"":0.0", items)
        Assert.Contains("""ITEMSTATUSNAME"":""Checked out"",""HOLDS"":1.0,""USERHOLD"":1.0", Body(Send("GET", "api/GetItem/b70000001/7101", , tok)))
        ' For call number 025.04 the colours are Black, Red, Green. The suggestion test shows
        ' 925.1 giving White, Red, Green.
        Assert.Contains("""color1"":""Black"",""color2"":""Red"",""color3"":""Green""", Body(Send("GET", "api/GetItems/b70000001", , tok)))
        ' Only copies with the Available status count, here just 70001.
        Assert.Equal("[{""avaliable"":""1""}]", Body(Send("GET", "api/GetItemOnShelf/b70000001", , tok)))
        ' The location label is "initial - name", and each 863 value is printed after its 853
        ' caption. Caption $a "Vol." with value "1" gives "Vol.1", while the "(year)" caption is
        ' left out and only "2001" appears.
        Assert.Contains("""Location"":""ML - Main"",""HoldingData"":[{""No"":""1"",""Subfield"":""Vol.1  2001""", Body(Send("GET", "api/GetHolding/b70000001", , tok)))
        Assert.Equal("{""ML - Main"":[""Vol.1  2001""]}", Body(Send("GET", "api/GetNewHolding/b70000001", , tok)))
        ' Without the 853 caption row the values print bare, as "1  2001".
        Sql("delete from lib_srltaglist where holdingid=7001 and tagid='853'")
        Assert.Equal("{""ML - Main"":[""1  2001""]}", Body(Send("GET", "api/GetNewHolding/b70000001", , tok)))
        ' b70000001 has 008 form "o" and a blank nature code, which gives 10. The rules test
        ' covers the other cases.
        Assert.Equal("""10""", Body(Send("GET", "api/GetBookNewMatType/b70000001", , tok)))
        ' Looked up by barcode, the item row comes back with its status name and location name.
        Assert.Contains("""BARCODE"":""B70002"",""BIBID"":""b70000001"",""ITEMSTATUSID"":7002.0,""ITEMSTATUSNAME"":""Checked out"",""LOCATIONNAME"":""Main""", Body(Send("GET", "api/GetItemStatus/B70002", , tok)))
        ' The name comes back as a JSON string.
        Assert.Equal("""Main""", Body(Send("GET", "api/GetLocationName/7001", , tok)))
    End Sub

    <Fact>
    Sub RelatedSuggestedAndNews()
        Dim tok = Records()
        ' Each stype is wiped and reseeded so the lists below hold only these rows: stype '7' for
        ' SuggestBook, '1' with counts for the top list, and '5' with timestamps.
        Sql("delete from lib_opacsuggest where stype='7'", "delete from lib_opacnews where newsid in (7001,7002)",
            "insert into lib_opacsuggest(bibid,title,stype,sorder) values('b70000002','Second book','7',2)",
            "insert into lib_opacsuggest(bibid,title,stype,sorder) values('b70000001','First book','7',1)",
            "delete from lib_opacsuggest where stype in ('1','5')", "insert into lib_opacsuggest(bibid,title,countbib,countuser,stype,sorder) values('b70000001','First book',3,2,'1',1)",
            "insert into lib_opacsuggest(bibid,title,stype,sorder,sdatetime) values('b70000001','First book','5',1,'2020-01-01'),('b70000002','Second book','5',2,'2021-01-01')",
            "insert into lib_opacnews values(7001,1,'Old news','a','20200101'),(7002,1,'New hours','b','20210101')")
        ' Both other records share the subject "Cats." and are returned when the limit is 5. With
        ' a limit of 1 below, b70000003 is left out.
        Dim related = Body(Send("GET", "api/GetBookRelated/b70000001/5", , tok))
        Assert.Contains("""BIBID"":""b70000002""", related)
        Assert.Contains("""BIBID"":""b70000003""", related)
        Assert.DoesNotContain("""BIBID"":""b70000003""", Body(Send("GET", "api/GetBookRelated/b70000001/1", , tok)))
        Assert.Contains("""BIBID"":""b70000001""", Body(Send("GET", "api/GetBibRelated/b70000002", , tok)))
        Assert.Contains("""BIBID"":""b70000001"",""TITLE"":""First book""", Body(Send("GET", "api/SuggestBook/7", , tok)))
        ' bibid and title come back renamed TAGID and TAGNAME. The exact match shows the stype '1'
        ' list holds just the one seeded row.
        Assert.Equal("[{""TAGID"":""b70000001"",""TAGNAME"":""First book"",""COUNTBIB"":3.0,""COUNTUSER"":2.0}]", Body(Send("GET", "api/GetTop/1", , tok)))
        ' b70000002 comes first although its sorder is 2, since its sdatetime 2021-01-01 is later
        ' than 2020-01-01.
        Assert.Contains("[{""BIBID"":""b70000002"",""TITLE"":""Second book""", Body(Send("GET", "api/GetTop/5", , tok)))
        ' News 7002, dated 20210101, comes before news 7001 from 20200101.
        Assert.Contains("[{""NEWSID"":7002.0,""NEWSTITLE"":""New hours""", Body(Send("GET", "api/GetNews/1", , tok)))
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/GetBibRelated/b79999999", , tok).StatusCode)
    End Sub

    <Fact>
    Sub LookupLists()
        Dim tok = Records()
        ' Lookup rows use keys 7001, 7002 and '7x' so they can be found among whatever the lists
        ' already hold.
        Sql("delete from lib_collection where collectionid in (7001,7002)", "delete from lib_country where countrycode='7x'",
            "delete from lib_publisher where publisherid=7001", "delete from lib_mattype where mattypeid=7001", "delete from lib_language where langcode='7x'",
            "insert into lib_collection values(7001,'General'),(7002,'Reference')",
            "insert into lib_country values('7x','Testland')", "insert into lib_publisher values(7001,'Test Press')",
            "insert into lib_mattype values(7001,'Test type')", "insert into lib_language values('7x','Testish')")
        Assert.Contains("""LOCATIONID"":7001.0,""LOCATIONINITIAL"":""ML"",""LOCATIONNAMETHAI"":""Main""", Body(Send("GET", "api/Location", , tok)))
        ' The two collections appear side by side, General then Reference, in id order.
        Assert.Contains("""General""},{""COLLECTIONID"":7002.0,""COLLECTIONNAME"":""Reference""", Body(Send("GET", "api/Collection", , tok)))
        Assert.Contains("""COUNTRYCODE"":""7x"",""COUNTRYNAME"":""Testland""", Body(Send("GET", "api/Country", , tok)))
        Assert.Contains("""PUBLISHERNAME"":""Test Press""", Body(Send("GET", "api/Publisher", , tok)))
        Assert.Contains("""MATTYPENAME"":""Test type""", Body(Send("GET", "api/MaterialType", , tok)))
        Assert.Contains("""MATTYPENAME"":""Test type""", Body(Send("GET", "api/getMaterial/1", , tok)))
        Assert.Contains("""LANGNAME"":""Testish""", Body(Send("GET", "api/getlange", , tok)))
    End Sub

    <Fact>
    Sub SuggestionOutcomeWithCallNumberColours()
        Dim tok = Records()
        ' User 7201 gets a waiting suggestion (sgstatus 2), a refused one (sgstatus 0) and
        ' acquisition record 7001 linked to copy 70001. The label row gives that copy call number
        ' 925.1 in place of its item call number 025.04.
        Sql("delete from lib_acqsuggestion where suggestuserid=7201", "delete from lib_acqrecord where acqrecid=7001", "delete from lib_acqrecprecate where acqrecid=7001",
            "insert into lib_acqsuggestion(sgtitle,sgquantity,sgdate,sgtime,sgstatus,suggestuserid) values('Waiting',1,'20240102','101500',2,7201)",
            "insert into lib_acqsuggestion(sgtitle,sgquantity,sgdate,sgtime,sgstatus,suggestuserid) values('Refused',1,'20240103','101500',0,7201)",
            "insert into lib_acqrecord values(7001,'Bought',1,'7201',2,'20240101','090000')", "insert into lib_acqrecprecate values(7001,70001)",
            "insert into lib_itemlabel values(70001,'925.1')")
        ' Only the bought record counts here. Its CALLNO comes from the label and its status from
        ' copy 70001.
        Dim available = Body(Send("GET", "api/GetSuggestionAvailable/7201", , tok))
        Assert.Contains("""num"":""1""", available)
        Assert.Contains("""CALLNO"":""925.1"",""ITEMSTATUSNAME"":""Available"",""COLOR1"":""White"",""COLOR2"":""Red"",""COLOR3"":""Green""", available)
        ' Two entries are listed for the user, and the waiting one shows STATUS "Wait".
        Dim all = Body(Send("GET", "api/GetResourceSuggestion/7201", , tok))
        Assert.Contains("""num"":""2""", all)
        Assert.Contains("""STATUS"":""Wait""", all)
        Assert.Contains("""TITLE"":""Refused""", Body(Send("GET", "api/GetSuggestionReject/7201", , tok)))
        ' A user with nothing suggested gets 204.
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/GetSuggestionAvailable/7202", , tok).StatusCode)
    End Sub

    <Fact>
    Sub MaterialTypeAndAvailableCountRules()
        Dim tok = Records()
        ' thesis "m" wins over ebook "o"; no 008 row keeps the type; an article is 9
        Assert.Equal("""11""", Body(Send("GET", "api/GetBookNewMatType/b70000003", , tok)))
        Assert.Equal("""1""", Body(Send("GET", "api/GetBookNewMatType/b70000002", , tok)))
        Assert.Equal("""9""", Body(Send("GET", "api/GetBookNewMatType/j7000001", , tok)))
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/GetBookNewMatType/b79999999", , tok).StatusCode)
        ' only copies whose status reads "available" count
        Sql("update lib_item set itemstatusid=7002 where itemid=70001")
        ' Once copy 70001 is also Checked out, no copy counts and the answer is 204 instead of a
        ' zero count.
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/GetItemOnShelf/b70000001", , tok).StatusCode)
        ' b70000002 has no copies at all.
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/GetItem/b70000002", , tok).StatusCode)
        ' An unknown barcode gives an empty array, not 204.
        Assert.Equal("[]", Body(Send("GET", "api/GetItemStatus/NOSUCH", , tok)))
        ' An unknown location gives an empty JSON string.
        Assert.Equal("""""", Body(Send("GET", "api/GetLocationName/7999", , tok)))
        ' b70000002 has no serial holding.
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/GetNewHolding/b70000002", , tok).StatusCode)
    End Sub
End Class
