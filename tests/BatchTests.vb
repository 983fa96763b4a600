'Checked request documents go into a batch, checked batches go to print
Public Class BatchTests
    ''' <summary>
    ''' The batch id is appended after DocumentID=, so Query &amp; "9" opens batch 9 of shop 320.
    ''' </summary>
    Private Const Query As String = "InvenID=320&requestFormID=RequestDocument&documentTypeID=11&Action=5&DocumentShopID=320&DocumentID="

    Private Shared Function BatchOf(documentID As Integer) As Object
        ' Gives DBNull when the document is in no batch, and Nothing when no such document exists.
        Return Exec("SELECT BatchID FROM document WHERE DocumentID = @id AND ShopID = 320", "@id", documentID)
    End Function

    <Fact>
    Public Sub CheckedDocumentsAreAddedToTheBatch()
        ' Shop 320 can see 321 and 322. The three request documents below are issued by 321 to 320
        ' and belong to no batch.
        Shops(320, 11)
        Batch(9, 320, 11, "BATCH9", 1, 320, Today)
        Document(1, 320, 11, "R1", 1, 321, 320, Today)
        Document(2, 320, 11, "R2", 1, 321, 320, Today)
        Document(3, 320, 11, "R3", 1, 321, 320, Today)
        ' Each checked box posts chk with the value documentID-shopID, and the name repeats once
        ' per box.
        Dim response = PostBack(Query & "9", Html(GetPage(Query & "9")), "DoAddRequestDocumentToBatch", "chk", "1-320", "chk", "2-320")
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Assert.Contains("RequestDocument.aspx?Action=2&DocumentID=9&DocumentShopID=320", response.Headers.Location.ToString())
        Assert.Equal(9, BatchOf(1))
        Assert.Equal(9, BatchOf(2))
        ' R3, left unchecked, is still offered, while R1 and R2 are not.
        AssertShows(Html(GetPage(Query & "9")), {"R3"}, {"R1", "R2"})
    End Sub

    <Fact>
    Public Sub FailedAddsChangeNothing()
        Shops(320, 11)
        Batch(9, 320, 11, "BATCH9", 1, 320, Today)
        Document(1, 320, 11, "R1", 1, 321, 320, Today)
        Dim page = Html(GetPage(Query & "8"))
        'no such batch
        Dim response = PostBack(Query & "8", page, "DoAddRequestDocumentToBatch", "chk", "1-320")
        ' With a missing batch the page stays (200, no redirect) and shows the error in
        ' msgResponse.
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Matches("<span id=""msgResponse"">[^<]+</span>", Html(response))
        'one checked document does not exist
        page = Html(GetPage(Query & "9"))
        ' Document 1 exists but 99 does not, so the whole add is undone.
        response = PostBack(Query & "9", page, "DoAddRequestDocumentToBatch", "chk", "1-320", "chk", "99-320")
        Assert.Matches("<span id=""msgResponse"">[^<]+</span>", Html(response))
        'nothing checked
        response = PostBack(Query & "9", page, "DoAddRequestDocumentToBatch")
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        ' Still NULL after all three posts, which shows that the second post's update of document
        ' 1 was rolled back.
        Assert.Equal(DBNull.Value, BatchOf(1))
    End Sub

    <Fact>
    Public Sub CheckedBatchesGoToTheReport()
        Shops(330, 11)
        Batch(1, 330, 11, "PB1", 1, 330, Today)
        Batch(2, 330, 11, "PB2", 1, 330, Today)
        Dim q As String = "InvenID=330&requestFormID=RequestDocument&documentTypeID=11&Action=10"
        ' Batches are checked in the same documentID-shopID form as documents.
        Dim response = PostBack(q, Html(GetPage(q)), "DoPrintDocTransfer", "chk", "1-330", "chk", "2-330")
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Assert.Contains("Report/CrDocRequestAndTransfer.aspx?0=0", response.Headers.Location.ToString())
    End Sub
End Class
