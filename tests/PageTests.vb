'The page opens, Back and Close send the opener's form back
Public Class PageTests
    ''' <summary>
    ''' The query names the inventory, the document type, the form to return to, and the opener's
    ''' DocumentID and DocumentShopID. The Back test expects those last two at the end of its
    ''' redirect address.
    ''' </summary>
    Private Const PageQuery As String = "InvenID=100&documentTypeID=1&requestFormID=RequestDocument&DocumentID=7&DocumentShopID=100"

    <Fact>
    Public Sub PageOpensWithItsListsAndResultTable()
        Shops(100, 1)
        Dim response = GetPage(PageQuery)
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Dim page = Html(response)
        'no staffroleinventory rows: the inventory list falls back to every shop
        Assert.Subset(New HashSet(Of String)(Options(page, "ddlInv")), New HashSet(Of String)({"100", "101", "102"}))
        ' The selected inventory, 100, is not offered as a destination. Only 101 and 102 are, in
        ' that order.
        Assert.Equal({"101", "102"}, Options(page, "ddlToInv"))
        Assert.Contains("<table class=""adminlist""", page)
    End Sub

    <Fact>
    Public Sub BackRedirectsToTheRequestForm()
        Shops(103, 1)
        Dim q As String = PageQuery.Replace("InvenID=100", "InvenID=103")
        ' The postback is built from the HTML of a GET with the same query, so the page is loaded
        ' before the button is pressed.
        Dim response = PostBack(q, Html(GetPage(q)), "btnBack")
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Dim location As String = response.Headers.Location.ToString()
        Assert.Contains("RequestDocument.aspx?Action=1&", location)
        Assert.EndsWith("&DocumentID=7&DocumentShopID=100", location)
        'a form named by a full address is not followed off the site
        q = q.Replace("requestFormID=RequestDocument", "requestFormID=http://other.example/RequestDocument")
        ' Only the absence of the outside host is checked, not where the redirect ends up instead.
        Assert.DoesNotContain("other.example", PostBack(q, Html(GetPage(q)), "btnBack").Headers.Location.ToString())
    End Sub

    <Fact>
    Public Sub CloseRedirectsWithTheNewDocument()
        Shops(106, 1)
        ' With Action=5 added, Close is expected to redirect with Action=2 and the opener's
        ' document and shop IDs.
        Dim q As String = PageQuery.Replace("InvenID=100", "InvenID=106") & "&Action=5"
        Dim response = PostBack(q, Html(GetPage(q)), "DoCloseWindow")
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Assert.Contains("RequestDocument.aspx?Action=2&DocumentID=7&DocumentShopID=100", response.Headers.Location.ToString())
    End Sub
End Class
