'Each Action's search, the rules they share, paging, the to-inventory list and head-office mode
Public Class SearchTests
    ''' <summary>
    ''' The test's own parameters follow the inventory and form name; for example, Query(200,
    ''' "documentTypeID=3") gives
    ''' "InvenID=200&amp;requestFormID=RequestDocument&amp;documentTypeID=3".
    ''' </summary>
    Private Shared Function Query(n As Integer, rest As String) As String
        Return "InvenID=" & n & "&requestFormID=RequestDocument&" & rest
    End Function

    <Fact>
    Public Sub SearchFiltersByStatusAndToInventory()
        Shops(200, 3)
        ' S1 and S2 are the rows that should match. Each later row differs in one field: S3 is
        ' old, S4 has status 2, S5 goes to 202, and S6 has type 1.
        Document(1, 200, 3, "S1", 1, 200, 201, Today)
        Document(2, 200, 3, "S2", 1, 200, 201, Today)
        Document(3, 200, 3, "S3", 1, 200, 201, LongAgo)
        Document(4, 200, 3, "S4", 2, 200, 201, Today)
        Document(5, 200, 3, "S5", 1, 200, 202, Today)
        Document(6, 200, 1, "S6", 1, 200, 201, Today)
        ' A note with angle brackets checks that the result table shows it as encoded text.
        Exec("UPDATE document SET DocumentNote = 'Fragile <glass>' WHERE DocumentID = 1 AND ShopID = 200")
        Dim q As String = Query(200, "documentTypeID=3")
        Dim page = Html(GetPage(q))
        ' S5, which goes to 202, is hidden by default, so the default destination filter is 201.
        AssertShows(page, {"S1", "S2"}, {"S3", "S4", "S5", "S6"})
        Assert.Contains("Fragile &lt;glass&gt;", page)
        ' Status -1 lets S4 through, while the date, type and destination rules still hide the
        ' rest.
        AssertShows(Html(PostBack(q, page, "btnSearchDocument", "ddlDocumentStatus", "-1")), {"S1", "S2", "S4"}, {"S3", "S5", "S6"})
        AssertShows(Html(PostBack(q, page, "btnSearchDocument", "ddlToInv", "202")), {"S5"}, {"S1", "S2", "S4"})
    End Sub

    <Fact>
    Public Sub Action4FindsRequestsToCreateATransfer()
        Shops(210, 12)
        ' A41 and A42 come from 211 to the page's inventory 210 with status 2. A43 has status 1,
        ' A44 comes from 212, and A45 runs the other way.
        Document(1, 210, 11, "A41", 2, 211, 210, Today)
        Document(2, 210, 11, "A42", 2, 211, 210, Today)
        Document(3, 210, 11, "A43", 1, 211, 210, Today)
        Document(4, 210, 11, "A44", 2, 212, 210, Today)
        Document(5, 210, 11, "A45", 2, 210, 211, Today)
        ' The requests are type 11, taken from RequestDocumentTypeID, although documentTypeID is
        ' 12.
        AssertShows(Html(GetPage(Query(210, "Action=4&documentTypeID=12&RequestDocumentTypeID=11"))), {"A41", "A42"}, {"A43", "A44", "A45"})
    End Sub

    <Fact>
    Public Sub Action5FindsRequestsInNoBatch()
        Shops(220, 11)
        Document(1, 220, 11, "A51", 1, 221, 220, Today)
        Document(2, 220, 11, "A52", 2, 222, 220, Today)
        ' A53 matches A51 except for its batch ID, so belonging to a batch is what hides it. A52
        ' shows that status 2 is accepted as well as 1.
        Document(3, 220, 11, "A53", 1, 221, 220, Today, batchID:=1)
        Document(4, 220, 11, "A54", 1, 220, 221, Today)
        Dim page = Html(GetPage(Query(220, "Action=5&documentTypeID=11")))
        AssertShows(page, {"A51", "A52"}, {"A53", "A54"})
        ' A row value joins the document ID and the shop ID, as in 1-220 for A51.
        Assert.Contains("value=""1-220""", page)
    End Sub

    <Fact>
    Public Sub Actions6And10FindTheInventorysBatches()
        Shops(230, 11)
        ' B63 has status 2, B64 belongs to inventory 231 and B65 has type 12. Each is expected to
        ' be left out.
        Batch(1, 230, 11, "B61", 1, 230, Today)
        Batch(2, 230, 11, "B62", 1, 230, Today)
        Batch(3, 230, 11, "B63", 2, 230, Today)
        Batch(4, 230, 11, "B64", 1, 231, Today)
        Batch(5, 230, 12, "B65", 1, 230, Today)
        Exec("UPDATE documentbatch SET BatchNote = 'Fragile <glass>' WHERE BatchID = 1 AND ShopID = 230")
        Dim page = Html(GetPage(Query(230, "Action=6&documentTypeID=11")))
        AssertShows(page, {"B61", "B62"}, {"B63", "B64", "B65"})
        Assert.Contains("Fragile &lt;glass&gt;", page)
        page = Html(GetPage(Query(230, "Action=10&documentTypeID=11")))
        AssertShows(page, {"B61", "B62"}, {"B63", "B64", "B65"})
        Assert.Contains("Fragile &lt;glass&gt;", page)
        ' Under Action 10 the batch rows carry batch ID and shop, as in 2-230 for B62.
        Assert.Contains("value=""2-230""", page)
    End Sub

    <Fact>
    Public Sub Action7FindsTransfersNotReceivedYet()
        Shops(240, 13)
        ' Transfers with status 2 or 3 are expected. A73 has status 99, A74 comes from 242 and A75
        ' is old.
        Document(1, 240, 12, "A71", 2, 241, 240, Today)
        Document(2, 240, 12, "A72", 3, 241, 240, Today)
        Document(3, 240, 12, "A73", 99, 241, 240, Today)
        Document(4, 240, 12, "A74", 2, 242, 240, Today)
        Document(5, 240, 12, "A75", 2, 241, 240, LongAgo)
        AssertShows(Html(GetPage(Query(240, "Action=7&documentTypeID=13&TranferDocumentTypeID=12"))), {"A71", "A72"}, {"A73", "A74", "A75"})
    End Sub

    <Fact>
    Public Sub Action8FindsReceiveDocumentsWithTheirTransfer()
        Shops(250, 13)
        ' T250 fails both the status and the date rules. Its number can appear only because A81
        ' refers to it through refDocumentID.
        Document(1, 250, 12, "T250", 99, 251, 250, LongAgo)
        Document(2, 250, 13, "A81", 1, 250, 251, Today, refDocumentID:=1)
        ' A82 has no reference and still shows. A83 has status 99 and A84 runs the other way.
        Document(3, 250, 13, "A82", 1, 250, 251, Today)
        Document(4, 250, 13, "A83", 99, 250, 251, Today)
        Document(5, 250, 13, "A84", 1, 251, 250, Today)
        AssertShows(Html(GetPage(Query(250, "Action=8&documentTypeID=13"))), {"A81", "A82", "T250"}, {"A83", "A84"})
    End Sub

    <Fact>
    Public Sub Action9FindsStockCountRequests()
        Shops(260, 5)
        ' Action 9 is asked for type 5 but expects type 1 rows. A93 is type 5 and A94 goes to 262.
        Document(1, 260, 1, "A91", 1, 260, 261, Today)
        Document(2, 260, 1, "A92", 1, 260, 261, Today)
        Document(3, 260, 5, "A93", 1, 260, 261, Today)
        Document(4, 260, 1, "A94", 1, 260, 262, Today)
        AssertShows(Html(GetPage(Query(260, "Action=9&documentTypeID=5"))), {"A91", "A92"}, {"A93", "A94"})
    End Sub

    <Fact>
    Public Sub DeliveryCheckBoxesChangeTheDateRule()
        Shops(280, 3)
        ' Without the check boxes, the document date decides, so recent D1, D2 and D4 show. With
        ' chkDelivery the due date decides, so D1 and D3 show and D2, due in three months, is
        ' hidden. chkIncludeNoDelivery adds D4 and D5, which have no due date.
        Document(1, 280, 3, "D1", 1, 280, 281, Today, dueDate:=Today)
        Document(2, 280, 3, "D2", 1, 280, 281, Today, dueDate:=Today.AddMonths(3))
        Document(3, 280, 3, "D3", 1, 280, 281, LongAgo, dueDate:=Today)
        Document(4, 280, 3, "D4", 1, 280, 281, Today)
        Document(5, 280, 3, "D5", 1, 280, 281, LongAgo)
        Dim q As String = Query(280, "documentTypeID=3")
        Dim page = Html(GetPage(q))
        AssertShows(page, {"D1", "D2", "D4"}, {"D3", "D5"})
        AssertShows(Html(PostBack(q, page, "btnSearchDocument", "chkDelivery", "on")), {"D1", "D3"}, {"D2", "D4", "D5"})
        AssertShows(Html(PostBack(q, page, "btnSearchDocument", "chkDelivery", "on", "chkIncludeNoDelivery", "on")), {"D1", "D3", "D4", "D5"}, {"D2"})
    End Sub

    <Fact>
    Public Sub ResultsPastFiveHundredShowOnPage2()
        Shops(290, 3)
        ' One row is inserted for each number from 1 to 510, numbered P1 to P510, all type 3,
        ' status 1, from 290 to 291.
        Exec("INSERT INTO document (DocumentID, ShopID, DocumentTypeID, DocumentNumber, DocumentStatus, InventoryID, ToInventoryID, DocumentDate)" &
             " SELECT seq, @n, 3, CONCAT('P', seq), 1, @n, @n + 1, @today FROM seq_1_to_510", "@n", 290, "@today", Today)
        Dim q As String = Query(290, "documentTypeID=3")
        Dim page = Html(GetPage(q))
        ' Pages hold 500 rows, so 510 rows make page 1 show 1-500 and page 2 show 501-510. The
        ' double space matches the page text.
        Assert.Contains("View  1-500 of 510", page)
        ' No button is named; choosing 2 in ddlDisplay is what posts back the page change.
        page = Html(PostBack(q, page, "", "ddlDisplay", "2"))
        Assert.Contains("View  501-510 of 510", page)
        AssertShows(page, {"P501", "P510"}, {"P1", "P500"})
    End Sub

    <Fact>
    Public Sub ChangingTheInventoryRefreshesTheToInventoryList()
        Shops(300, 3)
        Shops(303, 3)
        Dim q As String = Query(300, "documentTypeID=3")
        ' ddlInv is both the event source and the changed field. Moving from 300 to 303 should
        ' list 304 and 305.
        Dim page = Html(PostBack(q, Html(GetPage(q)), "ddlInv", "ddlInv", "303"))
        Assert.Equal({"304", "305"}, Options(page, "ddlToInv"))
    End Sub

    <Fact>
    Public Sub HeadOfficeModeSearchesTheHeadOfficeDatabase()
        Dim hq As String = DbName & "_hq"
        ' The ipconnection row points at the _hq database on the local host.
        Exec("REPLACE INTO ipconnection VALUES (1, '127.0.0.1', @hq)", "@hq", hq)
        Shops(310, 1)
        Shops(310, 1, hq)
        ' In the head-office database, staffroleinventory holds one row for 310. So, unlike the
        ' fallback to every shop, ddlInv offers only 310.
        ExecIn(hq, "DELETE FROM staffroleinventory; INSERT INTO staffroleinventory VALUES (2, 310, 1)")
        Document(1, 310, 1, "M1", 1, 310, 311, Today)
        Document(2, 310, 1, "H1", 1, 310, 311, Today, database:=hq)
        Document(3, 310, 1, "H2", 1, 310, 311, Today, database:=hq)
        ' With headHQOrBranch=1, the results come from the head-office database. H1 and H2 show
        ' there, and M1 in the main database does not.
        Dim page = Html(GetPage(Query(310, "documentTypeID=1&headHQOrBranch=1&selInvID=310")))
        Assert.Equal({"310"}, Options(page, "ddlInv"))
        AssertShows(page, {"H1", "H2"}, {"M1"})
    End Sub
End Class
