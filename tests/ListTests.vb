'Labels from the language file, the status, year and month lists
Public Class ListTests
    <Fact>
    Public Sub ThaiTextsShowForLangID1()
        Shops(110, 1)
        ' LangID=1 turns the language-file labels and the month and status lists to Thai.
        Dim page = Html(GetPage("InvenID=110&documentTypeID=1&requestFormID=RequestDocument&LangID=1"))
        Assert.Contains(">ย้อนกลับ</button>", page)
        Assert.Contains(">ค้นหา</button>", page)
        Assert.Contains("<span id=""lb2"">ค้นหาเอกสาร</span>", page)
        Assert.Contains(">มกราคม</option>", page)
        Assert.Contains(">รออนุมัติ</option>", page)
    End Sub

    <Fact>
    Public Sub StatusListsAndYearList()
        Shops(113, 1)
        Dim page = Html(GetPage("InvenID=113&documentTypeID=1&requestFormID=RequestDocument"))
        ' Without LangID, the status list is the full one from Documents.Status, in its order.
        Assert.Equal({"-1", "1", "2", "3", "99"}, Options(page, "ddlDocumentStatus"))
        Assert.Contains(CStr(Date.Today.Year + 1), Options(page, "RdoDoce_DdlYear"))
        Assert.Contains(">December</option>", page)
        page = Html(GetPage("InvenID=113&documentTypeID=1&requestFormID=RequestDocument&Action=4"))
        ' With Action=4 the page shows the shorter list that Status builds for forCreateDocument =
        ' 1.
        Assert.Equal({"-1", "2", "3"}, Options(page, "ddlDocumentStatus"))
    End Sub
End Class
