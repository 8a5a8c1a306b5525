''' <summary>Pinned items, shelf map and browsing, inventory stock-taking.</summary>
Public Class ShelvesAndInventoryTests
    ''' <summary>
    ''' The shelf id goes last so callers can append it. Explore adds it before the barcode, and
    ''' ResetInvent uses the string as is. Officer 9000 here is the id the inventory rows record.
    ''' </summary>
    Private Const Place As String = "officerid=9000&locationid=9901&collectionid=9911&bookcaseid=9921&bookshelfid="

    ''' <summary>Two locations and collections, bookcases 9921 (shelves 9931, 9932) and 9922 (9933), items IV-1..IV-8.</summary>
    Private Sub Seed()
        ' Bookcases 9921 and 9922 both sit in location 9901 and collection 9911, while location
        ' 9902 and collection 9912 hold no bookcase. The InvResetKey parameter is reset to a known
        ' value for LoadResetKey.
        Sql("delete from lib_pinitem where userid=9941", "delete from lib_inventory where itemid between 99001 and 99009",
            "delete from lib_item where itemid between 99001 and 99009", "delete from lib_bibinfo where bibid like 'b00990%'",
            "delete from lib_bookshelf where bookshelfid between 9931 and 9933", "delete from lib_bookcase where bookcaseid between 9921 and 9922",
            "delete from lib_location where locationid between 9901 and 9902", "delete from lib_collection where collectionid between 9911 and 9912",
            "delete from lib_parameter where key='InvResetKey'", "insert into lib_parameter(key,value) values('InvResetKey','4711')",
            "insert into lib_location(locationid,locationnamethai) values(9901,'Main'),(9902,'Branch')",
            "insert into lib_collection(collectionid,collectionname) values(9911,'General'),(9912,'Reference')",
            "insert into lib_bookcase(bookcaseid,bookcasename,locationid,collectionid,mappath,pointx,pointy) values(9921,'Case A',9901,9911,'floor1.png',10,20),(9922,'Case B',9901,9911,'floor1.png',30,20)",
            "insert into lib_bookshelf(bookshelfid,bookshelfname,bookcaseid,shelfrow,shelfcol) values(9931,'A1',9921,1,1),(9932,'A2',9921,1,2),(9933,'B1',9922,1,1)",
            "insert into lib_bibinfo(bibid,title,author) values('b0099001','Alpha Tales','Ann'),('b0099002','Beta Songs','Bob'),('b0099003','Gamma Rays','Cy')")
        ' Columns run in this order: itemid, barcode, bibid, callno, copy, itemstatusid,
        ' locationid, collectionid, bookshelfid. IV-5 (other location), IV-6 (other collection)
        ' and IV-7 sit on shelf 9933 in case B, IV-3 and IV-4 on 9932, and the rest on 9931. IV-4
        ' and IV-8 have status 1, the others status 2.
        For Each r In {"99001,'IV-1','b0099001','QA 1',1,2,9901,9911,9931", "99002,'IV-2','b0099001','QA 1',2,2,9901,9911,9931",
                       "99003,'IV-3','b0099002','QA 2',1,2,9901,9911,9932", "99004,'IV-4','b0099003','QA 3',1,1,9901,9911,9932",
                       "99005,'IV-5','b0099002','QB 1',1,2,9902,9911,9933", "99006,'IV-6','b0099002','QB 2',1,2,9901,9912,9933",
                       "99007,'IV-7','b0099002','QB 3',1,2,9901,9911,9933", "99008,'IV-8','b0099003','QA 0',1,1,9901,9911,9931"}
            Sql("insert into lib_item(itemid,barcode,bibid,callno,copy,itemstatusid,locationid,collectionid,bookshelfid) values(" & r & ")")
        Next
    End Sub

    ''' <summary>
    ''' Posts one stocktake scan of barcode against the fixed place plus shelf. depth is sent as
    ''' exploretype, 4 by default; 3 stops the comparison at the bookcase.
    ''' </summary>
    Private Function Explore(tok As String, shelf As String, barcode As String, Optional depth As Integer = 4) As String
        Return Body(Send("POST", "api/ExploreInvent?" & Place & shelf & "&barcode=" & barcode & "&exploretype=" & depth, , tok))
    End Function

    <Fact>
    Sub PinnedItemsArePinnedListedAndUnpinned()
        Dim tok = Officer()
        Seed()
        ' A pin answers with the JSON string "true".
        For Each b In {"IV-1", "IV-3"}
            Assert.Equal("""true""", Body(Send("POST", "api/PinItem?userid=9941&barcode=" & b, , tok)))
        Next
        ' Each pin carries its shelf name, and IV-3 sits on A2.
        Dim pins = Body(Send("GET", "api/PinItem/9941", , tok))
        Assert.Contains("""BARCODE"":""IV-1""", pins)
        Assert.Contains("""BOOKSHELFNAME"":""A2""", pins)
        Assert.Equal("""true""", Body(Send("DELETE", "api/PinItem?userid=9941&barcode=IV-1", , tok)))
        ' GetPinItem wraps the list with a count, here one pin left.
        pins = Body(Send("GET", "api/GetPinItem/9941", , tok))
        Assert.Contains("""num"":""1""", pins)
        Assert.DoesNotContain("IV-1", pins)
        ' refusals: unknown barcode, pinned twice, not pinned; no pins at all is 204
        Assert.Contains("not found", Body(Send("POST", "api/PinItem?userid=9941&barcode=NOPE", , tok)))
        Assert.Contains("already", Body(Send("POST", "api/PinItem?userid=9941&barcode=IV-3", , tok)))
        Assert.Contains("not pinned", Body(Send("DELETE", "api/PinItem?userid=9941&barcode=IV-1", , tok)))
        Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/GetPinItem/9942", , tok).StatusCode)
    End Sub

    <Fact>
    Sub ShelfMapShowsBookcaseShelvesCoversAndItems()
        Dim tok = Officer()
        Seed()
        ' Ids come back as strings in these shelf views.
        Assert.Contains("""BOOKCASENAME"":""Case A"",""LOCATIONID"":""9901"",""LOCATIONNAMETHAI"":""Main""", Body(Send("GET", "api/ShowBookCaseInfo/9921", , tok)))
        ' ITEMCOUNT 3 for A1 counts IV-1, IV-2 and IV-8, and shelves follow in id order.
        Assert.Contains("""BOOKSHELFID"":""9931"",""BOOKSHELFNAME"":""A1"",""SHELFROW"":""1"",""SHELFCOL"":""1"",""ITEMCOUNT"":""3""}," &
                        "{""BOOKSHELFID"":""9932""", Body(Send("GET", "api/ShowBookCaseMap/9921", , tok)))
        ' Shelf 9932 holds IV-3 (b0099002) and IV-4 (b0099003, Gamma Rays). The cover path drops
        ' the letter and the leading zeros, so b0099002 gives 99002.
        Dim covers = Body(Send("GET", "api/ShowBookCovers/9932", , tok))
        Assert.Contains("/bookcover/99002/99002-fc-a.jpg", covers)
        Assert.Contains("Gamma Rays", covers)
        ' The first and last call numbers on 9932 are QA 2 and QA 3.
        Assert.Contains("""ITEMCOUNT"":""2"",""FIRSTCALLNO"":""QA 2"",""LASTCALLNO"":""QA 3""", Body(Send("GET", "api/ShowBookShelfInfo/9932", , tok)))
        ' Shelf 9932 reports the map and point of its bookcase 9921.
        Assert.Contains("""MAPPATH"":""floor1.png"",""POINTX"":""10"",""POINTY"":""20""", Body(Send("GET", "api/ShowBookShelfPoint/9932", , tok)))
        Assert.Contains("""TITLE"":""Beta Songs""", Body(Send("GET", "api/ShowItemInfo/IV-3", , tok)))
        ' Ids 9929, 9939 and NOPE match nothing and give 204.
        For Each u In {"ShowBookCaseInfo/9929", "ShowBookCaseMap/9929", "ShowBookCovers/9939", "ShowBookShelfInfo/9939", "ShowBookShelfPoint/9939", "ShowItemInfo/NOPE"}
            Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/" & u, , tok).StatusCode)
        Next
    End Sub

    <Fact>
    Sub BrowsingGivesNeighboursSearchHitsAndShelfItems()
        Dim tok = Officer()
        Seed()
        ' shelf order in case A: IV-8 (QA 0), IV-1, IV-2 (QA 1 copies 1, 2), IV-3, IV-4
        Dim rel = Body(Send("GET", "api/RelateItem?bookcase=9921&barcode=IV-2&limit=1", , tok))
        ' With limit 1, the scanned item IV-2 comes back alone under Item, with one neighbour on
        ' each side under RelateItem: IV-1 before it and IV-3 after.
        Assert.Matches("""Item"":\[\{""ITEMID"":""99002"".*""RelateItem"":\[\{""ITEMID"":""99001"".*\{""ITEMID"":""99003""[^\]]*\]", rel)
        Assert.DoesNotContain("IV-4", rel)
        ' IV-2 is not in case B, so Item is empty rather than a 204.
        Assert.Contains("""Item"":[]", Body(Send("GET", "api/RelateItem?bookcase=9922&barcode=IV-2&limit=1", , tok)))
        ' "gamma" in lower case matches the title Gamma Rays. b0099003 has two copies in case A,
        ' IV-4 and IV-8.
        Dim found = Body(Send("GET", "api/SearchBookCase?bookcase=9921&query=gamma", , tok))
        Assert.Contains("""num"":""2""", found)
        Assert.Contains("IV-4", found)
        Assert.Contains("IV-8", found)
        ' An empty bibs list returns every item on the shelf.
        Dim items = Body(Send("GET", "api/ItemFromBibShelf?bookshelfid=9932&bibs=", , tok))
        Assert.Contains("IV-3", items)
        Assert.Contains("IV-4", items)
        ' With a list, only items of the listed records remain. IV-3 belongs to b0099002, and
        ' b0099001 has no copy on 9932.
        items = Body(Send("GET", "api/ItemFromBibShelf?bookshelfid=9932&bibs=b0099003,%20b0099001", , tok))
        Assert.DoesNotContain("IV-3", items)
        Assert.Contains("IV-4", items)
    End Sub

    <Fact>
    Sub StockTakeListsPlacesAndResetKey()
        Dim tok = Officer()
        Seed()
        ' Branch 9902 has an item but no bookcase, and it is not listed.
        Assert.Contains("""LOCATIONID"":""9901""", Body(Send("GET", "api/LoadLocation", , tok)))
        Assert.DoesNotContain("""9902""", Body(Send("GET", "api/LoadLocation", , tok)))
        ' Only collection 9911 has a bookcase in 9901.
        Assert.Equal("[{""COLLECTIONID"":""9911"",""COLLECTIONNAME"":""General""}]", Body(Send("GET", "api/LoadCollection?locationid=9901", , tok)))
        Assert.Contains("""9921"",""BOOKCASENAME"":""Case A""},{""BOOKCASEID"":""9922""", Body(Send("GET", "api/LoadBookCase?locationid=9901&collectionid=9911", , tok)))
        Assert.Contains("""9931"",""BOOKSHELFNAME"":""A1"",""SHELFROW"":""1"",""SHELFCOL"":""1""},{""BOOKSHELFID"":""9932""", Body(Send("GET", "api/LoadBookshelf?invbcid=9921", , tok)))
        ' When asked by bookcase, BookShelfID is an empty string.
        Assert.Contains("""CollectionName"":""General"",""BookCaseID"":""9921"",""BookCaseName"":""Case A"",""BookShelfID"":""""", Body(Send("GET", "api/GetBookCaseInfo?bookcaseid=9921", , tok)))
        Assert.Contains("""LocationName"":""Main""", Body(Send("GET", "api/GetBookShelfInfo?bookshelfid=9933", , tok)))
        Assert.Contains("""BookShelfName"":""B1""", Body(Send("GET", "api/GetBookShelfInfo?bookshelfid=9933", , tok)))
        ' Reads the InvResetKey value set in Seed.
        Assert.Equal("{""VerifyCode"":""4711""}", Body(Send("GET", "api/LoadResetKey", , tok)))
        For Each u In {"LoadCollection?locationid=9902", "LoadBookCase?locationid=9901&collectionid=9912", "LoadBookshelf?invbcid=9929", "GetBookCaseInfo?bookcaseid=9929", "GetBookShelfInfo?bookshelfid=9939"}
            Assert.Equal(HttpStatusCode.NoContent, Send("GET", "api/" & u, , tok).StatusCode)
        Next
    End Sub

    <Fact>
    Sub ExploreInventGivesEachResultType()
        Dim tok = Officer()
        Seed()
        ' Checks run in the order location, collection, bookcase, then shelf. IV-5 differs in
        ' location and bookcase but reports location, and IV-6 differs in collection and bookcase
        ' but reports collection. The message is the title on success or repeat, the name of the
        ' item's own place on a mismatch, and the barcode when nothing is found.
        Assert.Equal("{""ResultType"":6,""Message"":""Alpha Tales""}", Explore(tok, "9931", "IV-1"))       ' Complete
        Assert.Equal("{""ResultType"":5,""Message"":""Alpha Tales""}", Explore(tok, "9931", "IV-1"))       ' Repeate
        Assert.Equal("{""ResultType"":1,""Message"":""Branch""}", Explore(tok, "9931", "IV-5"))            ' WrongLocation
        Assert.Equal("{""ResultType"":2,""Message"":""Reference""}", Explore(tok, "9931", "IV-6"))         ' WrongCollection
        Assert.Equal("{""ResultType"":3,""Message"":""Case B""}", Explore(tok, "9931", "IV-7"))            ' WrongBookCase
        Assert.Equal("{""ResultType"":4,""Message"":""A2""}", Explore(tok, "9931", "IV-3"))                ' WrongBookShelf
        Assert.Equal("{""ResultType"":0,""Message"":""NOPE""}", Explore(tok, "9931", "NOPE"))              ' NotFound
        ' a count to bookcase depth does not compare shelves
        Assert.Contains("""ResultType"":6", Explore(tok, "9931", "IV-3", 3))
        ' Only IV-1 (once) and IV-3 (at bookcase depth) are stored with invstatus 1. The repeat,
        ' the mismatches and the unknown barcode add none.
        Assert.Equal("2", Scalar("select count(*) from lib_inventory where invstatus=1 and officerid=9000 and itemid between 99001 and 99009"))
    End Sub

    <Fact>
    Sub InventReportCountsAndResetClearsTheRound()
        Dim tok = Officer()
        Seed()
        ' IV-1 and IV-3 are each scanned on their own shelf.
        Explore(tok, "9931", "IV-1")
        Explore(tok, "9932", "IV-3")
        ' Shelf 9931 holds IV-1 (scanned), IV-2 (not scanned) and IV-8, whose status 1 counts it
        ' as UnAvailable.
        Assert.Equal("{""Explore"":1,""UnExplore"":1,""UnAvailable"":1}", Body(Send("GET", "api/InventReport?locationid=9901&collectionid=9911&bookcaseid=9921&bookshelfid=9931", , tok)))
        ' With bookshelfid empty the whole case counts: IV-1 and IV-3 are scanned, IV-2 is not,
        ' and IV-4 and IV-8 have status 1.
        Assert.Equal("{""Explore"":2,""UnExplore"":1,""UnAvailable"":2}", Body(Send("GET", "api/InventReport?locationid=9901&collectionid=9911&bookcaseid=9921&bookshelfid=", , tok)))
        ' The PUT returns a bare true, not a JSON string.
        Assert.Equal("true", Body(Send("PUT", "api/ResetInvent?" & Place & "9931", , tok)))
        ' After the reset, IV-1 counts as unscanned again beside IV-2, and IV-8 stays UnAvailable.
        Assert.Equal("{""Explore"":0,""UnExplore"":2,""UnAvailable"":1}", Body(Send("GET", "api/InventReport?locationid=9901&collectionid=9911&bookcaseid=9921&bookshelfid=9931", , tok)))
        ' the other shelf keeps its round; the reset officer is noted and a new round starts
        Assert.Equal("1", Scalar("select count(*) from lib_inventory where invstatus=1 and itemid=99003"))
        Assert.Equal("9000", Scalar("select resetofficerid from lib_inventory where itemid=99001"))
        ' IV-1 reads as Complete again, not as a repeat.
        Assert.Contains("""ResultType"":6", Explore(tok, "9931", "IV-1"))
    End Sub
End Class
