Imports System.Text
Imports System.Web
Imports System.Globalization
Imports System.Collections.Generic
Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls

Imports POSMySQL
Imports POSInventoryPOROModule

Imports ClsWebInventory

Partial Class Inventory_SearchRequestDocumentForAddInBatch
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' objDB and objCnn are the local database helper and its connection. Page_Load opens the
    ''' connection before anything else reads data, and Page_Unload closes it.
    ''' </summary>
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    Dim objCnn As New MySqlConnection
    ''' <summary>
    ''' This second helper and connection are used when requestFormID is "RequestDocument" and
    ''' headHQOrBranch is 1. Page_Unload closes objCnnHQ on every request, including requests that
    ''' never opened it.
    ''' </summary>
    Dim objDBHQ As New POSMySQL.POSControl.CDBUtil
    Dim objCnnHQ As New MySqlConnection
    ''' <summary>
    ''' Both values are filled from the first row returned by Shops.GetIPConnection. The HQ
    ''' connection is opened only when neither value is empty.
    ''' </summary>
    Dim IPServer As String = ""
    Dim DBName As String = ""
    ''' <summary>
    ''' docData is filled by the three-argument LoadNewDocument. docBatchData is filled by the
    ''' five-argument LoadNewDocument and then handed to AddRequestDocumentToBatch.
    ''' </summary>
    Dim docData As Document_Data
    Dim docBatchData As RequestAndPrepareBatch_Data
    ''' <summary>
    ''' Page_Load builds objInv against either the local or the HQ connection. Every search and
    ''' inventory-list call on this page goes through it, so it must exist before ShopInfo,
    ''' ToShopInfo or SearchDocument run.
    ''' </summary>
    Dim objInv As POSInventoryPOROModule.POSInventoryPOROModule
    Dim InvC As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
    ''' <summary>
    ''' SetLanguage reloads this list three times, once per section of language group 10010. Each
    ''' label is taken from the list by position, so the order of entries in the language file
    ''' decides which text lands where.
    ''' </summary>
    Dim ListLangData As New List(Of pRoMiSeLanguage.Language_Data)

    ''' <summary>
    ''' The default of 1 is replaced in Page_Load by CInt of the InvenID query value. The batch
    ''' searches (Action 6 and 10) and the fallback inventory list read this value instead of the
    ''' dropdown.
    ''' </summary>
    Dim InvId As Integer = 1
    Dim langID As Integer = 2
    Dim staffID As Integer = 2 'staffID
    Dim staffRoleID As Integer = 2 'staffRoleID
    Dim documentID As Integer = 0
    Dim documentShopID As Integer = 0
    ''' <summary>
    ''' This is the page name used to build every return URL as requestFormID &amp; ".aspx?...".
    ''' Page_Load resets it to "0" if it holds any character other than a letter, digit or
    ''' underscore.
    ''' </summary>
    Dim requestFormID As String = "0"
    ''' <summary>
    ''' Page_Load takes this from the documentTypeID query value when it is numeric. A value of 1002
    ''' moves the default end date two days ahead instead of one, and the value is passed to every
    ''' search and inventory list.
    ''' </summary>
    Dim documentTypeID As Integer = 0
    Dim RequestDocumentTypeID As Integer = 0 'doc request type that you want to search
    Dim TranferDocumentTypeID As Integer = 0 'doc tranfer type that you want to search
    Dim headHQOrBranch As Integer = 0 '0 = show all shops in group, 1 = show only that branch name and not allow to create document of other shop
    ''' <summary>
    ''' This query-string tail carries language, staff, role, branch mode, document types and
    ''' InvenID. It is appended to every outgoing link and redirect, so the caller page receives the
    ''' same context it sent.
    ''' </summary>
    Dim pms_url As String = ""

    ''' <summary>
    ''' lh1 to lh8 hold the results-table header texts read from language section 3. They are fields
    ''' that are not kept in view state, so SetLanguage must refill them on every request before any
    ''' ShowReport overload runs.
    ''' </summary>
    Dim lh1 As String = ""
    Dim lh2 As String = ""
    Dim lh3 As String = ""
    Dim lh4 As String = ""
    Dim lh5 As String = ""
    Dim lh6 As String = ""
    Dim lh7 As String = ""
    Dim lh8 As String = ""
    ''' <summary>
    ''' The Action query value is compared against these numbers. Values 1 to 4 are sent back to the
    ''' caller page as its Action; values 5 to 10 choose which search this page runs and which
    ''' buttons and columns it shows.
    ''' </summary>
    Enum ActionForm
        LoadOldDocument = 1
        LoadNewDocument = 2
        LoadNewUpdateDocument = 3
        LoadForCreateDocument = 4
        SearchRequestForAddtoBatch = 5
        SearchRequestBatch = 6
        SearchTranferDocumentForCreateDocument = 7
        SearchRecieveFromTranferDocument = 8
        SearchStockCountAndRequestDocument = 9
        SearchBatchNumberForPrint = 10
    End Enum
    ''' <summary>
    ''' This selects which status list Documents.Status returns. SearchDocumentForCreateROPO passes
    ''' an extra argument of 1; SearchDocumentNormal passes only the language.
    ''' </summary>
    Enum ActionSearchForm
        SearchDocumentForCreateROPO = 1
        SearchDocumentNormal = 2
    End Enum
    ''' <summary>
    ''' The steps run in this order: read the query values, build pms_url, set button visibility,
    ''' pick the connection and objInv, then load the labels. On first load it then fills the
    ''' dropdowns and runs the default search; on a postback from the page selector it searches
    ''' again.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The connection must be open first, because Shops.InventoryDefault and the local objInv
        ' constructor both use it.
        objCnn = objDB.EstablishConnection
        If Request.QueryString("headHQOrBranch") IsNot Nothing Then
            ' A String is assigned to an Integer here by implicit conversion, so a non-numeric
            ' value throws instead of falling back to 0.
            headHQOrBranch = Request.QueryString("headHQOrBranch")
        End If
        requestFormID = Request.QueryString("requestFormID")
        ' The Like pattern matches any string with at least one character outside 0-9, A-Z, a-z
        ' and underscore. For example, "RequestDocument" is kept, while "../Other" becomes "0".
        ' This keeps the value a bare page name before it is placed in redirect URLs and onclick
        ' scripts.
        If requestFormID Like "*[!0-9A-Za-z_]*" Then requestFormID = "0"
        ' These three use CInt without an IsNumeric check, so a non-numeric value throws. A
        ' missing value keeps the field default of 2.
        If Not Request.QueryString("LangID") Is Nothing Then langID = CInt(Request.QueryString("LangID"))
        If Not Request.QueryString("StaffID") Is Nothing Then staffID = CInt(Request.QueryString("StaffID"))
        If Not Request.QueryString("StaffRoleID") Is Nothing Then staffRoleID = CInt(Request.QueryString("StaffRoleID"))
        ' The IsNumeric checks make a missing or non-numeric value keep its default of 0.
        If IsNumeric(Request.QueryString("documentTypeID")) Then
            documentTypeID = CInt(Request.QueryString("documentTypeID"))
        End If
        If IsNumeric(Request.QueryString("RequestDocumentTypeID")) Then
            RequestDocumentTypeID = CInt(Request.QueryString("RequestDocumentTypeID"))
        End If

        If IsNumeric(Request.QueryString("TranferDocumentTypeID")) Then
            TranferDocumentTypeID = CInt(Request.QueryString("TranferDocumentTypeID"))
        End If
        ' For example, with LangID 2, StaffID 5, StaffRoleID 3, headHQOrBranch 0, documentTypeID
        ' 1002, TranferDocumentTypeID 0 and InvenID 4, this gives
        ' "&LangID=2&StaffID=5&StaffRoleID=3&headHQOrBranch=0&DocumentTypeID=1002&TranferDocumentTypeID=0&InvenID=4".
        ' InvenID is copied as received.
        pms_url = "&LangID=" & langID & "&StaffID=" & staffID & "&StaffRoleID=" & staffRoleID & "&headHQOrBranch=" & headHQOrBranch & "&DocumentTypeID=" & documentTypeID & "&TranferDocumentTypeID=" & TranferDocumentTypeID & "&InvenID=" & _
                  Request.QueryString("InvenID")
        ' RequestDocumentTypeID is forwarded only when it is positive, so the default of 0 is not
        ' sent on.
        If RequestDocumentTypeID > 0 Then pms_url = pms_url & "&RequestDocumentTypeID=" & RequestDocumentTypeID

        Dim pv_Msg As String = ""
        Dim p_Shop As List(Of Shop_Data) = New List(Of Shop_Data)
        Shops.InventoryDefault(objDB, objCnn, staffRoleID, p_Shop, pv_Msg)
        InvId = CInt(Request.QueryString("InvenID"))
        ' Action 5 (search requests to add to a batch) shows the add and close buttons; any other
        ' value hides both.
        If Request.QueryString("Action") = ActionForm.SearchRequestForAddtoBatch Then
            DoAddRequestDocumentToBatch.Visible = True
            DoCloseWindow.Visible = True
        Else
            DoAddRequestDocumentToBatch.Visible = False
            DoCloseWindow.Visible = False
        End If
        ' QueryString keys are case-insensitive, so "action" reads the same value as "Action".
        ' Action 10 shows the print button and the close button. Close stays visible if the block
        ' above turned it on for Action 5, because this block never hides it.
        If Request.QueryString("action") = ActionForm.SearchBatchNumberForPrint Then
            DoPrintDocTransfer.Visible = True
            DoCloseWindow.Visible = True
        Else
            DoPrintDocTransfer.Visible = False
        End If
        docData = New Document_Data
        docBatchData = New RequestAndPrepareBatch_Data
        ' For the PackingManagement caller, the hidden field holds the return URL as a
        ' JavaScript-encoded, single-quoted string followed by window.close();. For other callers
        ' it is empty.
        If Request.QueryString("RequestFormID") = "PackingManagement" Then
            hddCloseBrowser.Value = "'" & HttpUtility.JavaScriptStringEncode(requestFormID & ".aspx?Action=" & ActionForm.LoadNewDocument & "&DocumentID=" & Request.QueryString("DocumentID") & "&DocumentShopID=" & Request.QueryString("DocumentShopID") & "&OldDocumentID=" & Request.QueryString("DocumentID") & "&OldDocumentShopID=" & Request.QueryString("DocumentShopID") & pms_url) & "';window.close();"
        Else
            hddCloseBrowser.Value = ""
        End If
        ' In HQ mode for request documents, the page reads and searches through the connection
        ' described by the first IPConnection row. An empty list makes dtIP(0) throw. objInv is
        ' created here only when both DBName and IPServer are non-empty.
        If requestFormID = "RequestDocument" And headHQOrBranch = 1 Then
            Dim dtIP As List(Of IPConnection_Data) = Shops.GetIPConnection(objDB, objCnn, 1, pv_Msg)
            DBName = dtIP(0).DatabaseName
            IPServer = dtIP(0).IPConnection
            If Not DBName = "" And Not IPServer = "" Then
                objCnnHQ = objDBHQ.EstablishConnection(IPServer, DBName)
                objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDBHQ, objCnnHQ, staffID, InvId, langID)
            End If
        Else
            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffID, InvId, langID)
        End If
        '==================================
        Dim dtStart As Date
        ' dtStart is set only on first load, and it is read only inside the first-load block
        ' further down, so leaving it unset on postback is harmless.
        If Not Page.IsPostBack Then
            'เอกสารที่จะเอาไป create ailes ขอที่+1 เอกสารที่ไม่ใช่+1
            If documentTypeID = 1002 Then
                ' For example, if today is the 10th, a document of type 1002 gets a default end
                ' date of the 12th, and any other type gets the 11th.
                dtStart = Now.AddDays(2)
            Else
                dtStart = Now.AddDays(1)
            End If

        End If
        ' SetLanguage runs on every request, postbacks included, because the lh header fields and
        ' button texts it sets are needed by any search made during this request.
        SetLanguage()
        '==================================

        If Not Page.IsPostBack Then
            ' Each list is filled before its SelectedValue is set, because ASP.NET cannot select a
            ' value that is not yet among the items. The start date defaults to the 1st of the
            ' current month and year; the end date defaults to dtStart.
            ShowYear()
            RdoDocs_DdlYear.SelectedValue = Now.Year
            ShowDueYear()
            RdoDoce_DdlYear.SelectedValue = dtStart.Year
            ShowMonth()
            RdoDocs_DdlMonth.SelectedValue = Now.Month
            ShowDueMonth()
            RdoDoce_DdlMonth.SelectedValue = dtStart.Month
            ShowDay()
            RdoDocs_DdlDay.SelectedValue = 1
            ShowDueDay()
            RdoDoce_DdlDay.SelectedValue = dtStart.Day

            ' In branch-listing mode, actions 6, 5, 7 and 9 select the parsed InvId, while other
            ' actions select the raw InvenID string; both lead to the same ToShopInfo fill. In HQ
            ' mode, the selInvID query value drives the destination list.
            If headHQOrBranch = 0 Then
                If Request.QueryString("Action") = ActionForm.SearchRequestBatch Or Request.QueryString("Action") = ActionForm.SearchRequestForAddtoBatch Or Request.QueryString("Action") = ActionForm.SearchTranferDocumentForCreateDocument Or Request.QueryString("Action") = ActionForm.SearchStockCountAndRequestDocument Then
                    ShopInfo(0)
                    ddlInv.SelectedValue = InvId
                    ToShopInfo(0, InvId)
                Else
                    ShopInfo(0)
                    ddlInv.SelectedValue = Request.QueryString("InvenID")
                    ToShopInfo(0, Request.QueryString("InvenID"))
                End If
            Else
                ShopInfo(CInt(Request.QueryString("selInvID")))
                ToShopInfo(0, CInt(Request.QueryString("selInvID")))
            End If


            ' Actions 4, 5 and 7 use the create-ROPO status list with "2" preselected. Any other
            ' action, or no action, uses the normal list with "1" preselected.
            If Not Request.QueryString("Action") Is Nothing Then
                If Request.QueryString("Action") = ActionForm.LoadForCreateDocument Or Request.QueryString("Action") = ActionForm.SearchRequestForAddtoBatch Or Request.QueryString("Action") = ActionForm.SearchTranferDocumentForCreateDocument Then 'Search document with status 2, 3 only
                    ShowDocumentStatus(ActionSearchForm.SearchDocumentForCreateROPO)

                    ddlDocumentStatus.SelectedValue = "2" 'กำลังจัดส่งสินค้า
                Else
                    ShowDocumentStatus(ActionSearchForm.SearchDocumentNormal)
                    ddlDocumentStatus.SelectedValue = "1"
                End If
            Else
                ShowDocumentStatus(ActionSearchForm.SearchDocumentNormal)
                ddlDocumentStatus.SelectedValue = "1" 'รออนุมัต
            End If

            '**********************************Search Document*******************************
            If RdoDocs_DdlYear.SelectedValue > -1 And RdoDocs_DdlMonth.SelectedValue > -1 And RdoDocs_DdlDay.SelectedValue > -1 And RdoDoce_DdlYear.SelectedValue > -1 And RdoDoce_DdlMonth.SelectedValue > -1 And RdoDoce_DdlDay.SelectedValue > -1 Then
                Dim dtE As Date = New Date(CInt(RdoDocs_DdlYear.SelectedValue), CInt(RdoDocs_DdlMonth.SelectedValue), CInt(RdoDocs_DdlDay.SelectedValue))
                Dim dtT As Date = New Date(CInt(RdoDoce_DdlYear.SelectedValue), CInt(RdoDoce_DdlMonth.SelectedValue), CInt(RdoDoce_DdlDay.SelectedValue))

                SearchDocument(documentTypeID, CInt(ddlDocumentStatus.SelectedValue), CInt(ddlInv.SelectedValue), CInt(ddlToInv.SelectedValue), dtE, dtT)
            End If

            '*********************************************************************************
        End If

        ' ddlDisplay is the page selector rendered by ShowReport, whose onchange submits the form.
        ' A numeric value reruns the search so ShowReport can read the requested page. A
        ' search-button postback also posts ddlDisplay, so this search runs and the click handler
        ' then searches again, replacing this output.
        If Request.Form("ddlDisplay") IsNot Nothing Then
            If (IsNumeric(Request.Form("ddlDisplay"))) Then
                If RdoDocs_DdlYear.SelectedValue > -1 And RdoDocs_DdlMonth.SelectedValue > -1 And RdoDocs_DdlDay.SelectedValue > -1 And RdoDoce_DdlYear.SelectedValue > -1 And RdoDoce_DdlMonth.SelectedValue > -1 And RdoDoce_DdlDay.SelectedValue > -1 Then
                    Dim dtE As Date = New Date(CInt(RdoDocs_DdlYear.SelectedValue), CInt(RdoDocs_DdlMonth.SelectedValue), CInt(RdoDocs_DdlDay.SelectedValue))
                    Dim dtT As Date = New Date(CInt(RdoDoce_DdlYear.SelectedValue), CInt(RdoDoce_DdlMonth.SelectedValue), CInt(RdoDoce_DdlDay.SelectedValue))

                    SearchDocument(documentTypeID, CInt(ddlDocumentStatus.SelectedValue), CInt(ddlInv.SelectedValue), CInt(ddlToInv.SelectedValue), dtE, dtT)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' The labels come from Resources\Language02.xml under the application root, group 10010,
    ''' sections 1, 2 and 3, each picked by list index. Any exception is swallowed: labels set
    ''' before the failure keep their new text, and the rest keep their markup text or an empty
    ''' header.
    ''' </summary>
    Sub SetLanguage()
        Try
            Dim LangFile As String = "Language02.xml"
            Dim LangPath As String = Request.PhysicalApplicationPath

            LangPath = LangPath & "\Resources\"
            LangPath = LangPath & LangFile
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10010, 1, -1, langID, LangPath)
            btnBack.InnerText = ListLangData(0).Lang  '"ย้อนกลับ"
            btnSearchDocument.InnerText = ListLangData(1).Lang  '"ค้นหา"
            DoAddRequestDocumentToBatch.InnerText = ListLangData(2).Lang
            DoCloseWindow.InnerText = ListLangData(3).Lang
            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10010, 2, -1, langID, LangPath)
            ' Actions 4 and 5 take lb1 and lb3 from entries 9 and 10, Action 7 from 11 and 10, and
            ' every other action from 0 and 2.
            If Request.QueryString("Action") = ActionForm.LoadForCreateDocument Or Request.QueryString("Action") = ActionForm.SearchRequestForAddtoBatch Then
                lb1.Text = ListLangData(9).Lang  '"เลือกใบส่งสินค้า"
                lb3.Text = ListLangData(10).Lang  '"เลือกร้าน"
            ElseIf Request.QueryString("Action") = ActionForm.SearchTranferDocumentForCreateDocument Then
                lb1.Text = ListLangData(11).Lang  '"เลือกใบตรวจนับสต็อก"
                lb3.Text = ListLangData(10).Lang  '"เลือกร้าน"
            ElseIf Request.QueryString("Action") = ActionForm.SearchRequestBatch Then
                lb1.Text = ListLangData(0).Lang  '"เลือกรหัสเอกสารอ้างอิง"
                lb3.Text = ListLangData(2).Lang  '"เลือกร้าน"
            Else
                lb1.Text = ListLangData(0).Lang  '"เลือกรหัสเอกสารอ้างอิง"
                lb3.Text = ListLangData(2).Lang  '"เลือกร้านเก็บ"
            End If

            lb2.Text = ListLangData(1).Lang  '"ค้นหาเอกสาร"
            lb4.Text = ListLangData(3).Lang  '"ช่วงเวลาออกเอกสาร:"
            lb5.Text = ListLangData(4).Lang  '"สถานะเอกสาร :"
            lb6.Text = ListLangData(5).Lang  '"ร้าน :"
            lb7.Text = ListLangData(6).Lang  '"ถึง"
            chkDelivery.Text = ListLangData(7).Lang  '"เอกสารส่งสินค้าทุกเอกสาร"
            chkIncludeNoDelivery.Text = ListLangData(8).Lang  '"รวมเอกสารไม่ระบุผู้ส่ง"

            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10010, 3, -1, langID, LangPath)
            lh1 = ListLangData(0).Lang 'index
            lh2 = ListLangData(1).Lang 'ส่งของ
            lh3 = ListLangData(2).Lang 'ร้าน
            lh4 = ListLangData(3).Lang 'ว/ด/ป ที่ทำเอกสาร
            ' The fifth column header uses entry 6 for Action 4 and entry 4 otherwise. This
            ' matches ShowReport, which fills that column with a status name either way.
            If Not Request.QueryString("Action") Is Nothing AndAlso Request.QueryString("Action") = ActionForm.LoadForCreateDocument Then
                lh5 = ListLangData(6).Lang 'เอกสารเกินกำหนดวันที่ต้องการหรือไม่
            Else
                lh5 = ListLangData(4).Lang 'สถานะ
            End If
            lh6 = ListLangData(5).Lang
            lh7 = ListLangData(7).Lang
            lh8 = ListLangData(8).Lang
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' This overload renders document search results as an HTML table into responseText, 500 rows
    ''' per page. It takes the page from the posted ddlDisplay, and each row either links back to
    ''' the caller or, for Action 5, carries a checkbox.
    ''' </summary>
    Public Sub ShowReport(ByVal objData As List(Of SearchDocumentResult_Data))
        Dim pageNumber As Integer
        Dim rowsPerPage As Integer
        Dim strParam As String = ""
        Dim i As Integer
        Dim j As Integer

        Dim pageTotal As Double = 0
        Dim dataTotal As Double = 0
        Dim startdata As Integer = 0
        Dim enddata As Integer = 0

        ' With no posted ddlDisplay (first load), page 1 is used. Otherwise the posted number
        ' wins, and the query-string value is the fallback.
        If Request.Form("ddlDisplay") Is Nothing Then
            pageNumber = 1
            'using for page next or previous
        ElseIf IsNumeric(Request.Form("ddlDisplay")) Then
            pageNumber = CInt(Request.Form("ddlDisplay"))
        ElseIf IsNumeric(Request.QueryString("ddlDisplay")) Then
            pageNumber = CInt(Request.QueryString("ddlDisplay"))
        End If

        ' Paging example: 1234 rows gives pageTotal Ceiling(1234/500) = 3. Page 2 shows indexes
        ' 500 to 999, and page 3, the last, shows 1000 to 1233. A request for page 7 is clamped to
        ' page 3 with startdata 1000.
        rowsPerPage = 500
        dataTotal = 0
        pageTotal = 0

        startdata = 0
        enddata = 0
        '======chk Request Document ship to request        
        If headHQOrBranch = 1 Then
            If Request.QueryString("Action") = ActionForm.LoadForCreateDocument Or Request.QueryString("Action") = ActionForm.SearchTranferDocumentForCreateDocument Then
                strParam = requestFormID & ".aspx?Action=" & ActionForm.LoadForCreateDocument & pms_url
            Else
                strParam = requestFormID & ".aspx?Action=" & ActionForm.LoadNewDocument & pms_url
            End If

        Else
            If Request.QueryString("Action") = ActionForm.LoadForCreateDocument Or Request.QueryString("Action") = ActionForm.SearchTranferDocumentForCreateDocument Then
                strParam = requestFormID & ".aspx?Action=" & ActionForm.LoadForCreateDocument & pms_url
            Else
                strParam = requestFormID & ".aspx?Action=" & ActionForm.LoadNewDocument & pms_url
            End If
        End If

        Dim RowNo As Integer = 0
        ' The trPMD row is hidden for Action 8, receiving from a transfer document.
        If Request.QueryString("Action") = ActionForm.SearchRecieveFromTranferDocument Then
            trPMD.Style.Add("display", "none")
        End If
        Dim Htmlstr As New Text.StringBuilder
        Htmlstr.Append("<table class=""adminlist"" cellspacing""1"">")
        Htmlstr.Append("<thead>")
        Htmlstr.Append("<tr style=""height:30px;"">")
        Htmlstr.Append("<th style=""width:2%;"">#</th>")
        ' For Action 5, a header checkbox (class chks_11) is added above per-row checkboxes named
        ' "chk". The browser posts the checked rows as a comma-separated list of
        ' "DocumentID-DocumentShopID" values, which DoAddRequestDocumentToBatch_ServerClick
        ' parses.
        If Request.QueryString("Action") = ActionForm.SearchRequestForAddtoBatch Then
            Htmlstr.Append("<th style=""width:2%;""><input type=""checkbox"" id=""chks_11"" type=""checkbox"" class=""chks_11""></th>")
        End If

        Htmlstr.Append("<th nowrap=""nowrap"" style=""width:15%;"">" & lh1 & "</th>")
        If Request.QueryString("Action") = ActionForm.SearchRecieveFromTranferDocument Then
            'case recieve need ref number
            Htmlstr.Append("<th nowrap=""nowrap"">" & lh7 & "</th>")
        End If

        Htmlstr.Append("<th nowrap=""nowrap"" style=""width:15%;"">" & lh2 & "</th>")
        Htmlstr.Append("<th nowrap=""nowrap"" style=""width:15%;"">" & lh8 & "</th>") 'due date
        Htmlstr.Append(" <th nowrap=""nowrap"" style=""width:15%;"">" & lh3 & "</th>")
        Htmlstr.Append("<th nowrap=""nowrap"">" & lh5 & "</th>")
        Htmlstr.Append("<th nowrap=""nowrap"">" & lh6 & "</th>")

        Htmlstr.Append("</tr>")
        Htmlstr.Append("<thead>")
        Htmlstr.Append("<tbody>")
        If objData.Count > 0 Then
            dataTotal = objData.Count
            pageTotal = Math.Ceiling(dataTotal / rowsPerPage)
            If pageNumber > pageTotal Then
                pageNumber = CInt(pageTotal)
                startdata = CInt((pageTotal - 1) * rowsPerPage)
            Else
                startdata = (pageNumber - 1) * rowsPerPage
            End If

            If pageNumber = pageTotal Then
                enddata = dataTotal - 1
            Else
                enddata = startdata + rowsPerPage - 1
            End If

            For i = startdata To enddata

                ' RowNo alternates the CSS classes row1 and row0, starting with row1 on each page.
                If RowNo = 0 Then
                    Htmlstr.Append("<tr class=""row1"" >")
                    RowNo = 1
                Else
                    Htmlstr.Append("<tr class=""row0"" >")
                    RowNo = 0
                End If

                ' The number shown is the absolute index plus one, so page 2 starts at 501.
                Htmlstr.Append("<td style=""text-align:center;"">" & i + 1 & "</td>")
                If Request.QueryString("Action") IsNot Nothing Then
                    If Request.QueryString("Action") = ActionForm.SearchRequestForAddtoBatch Then
                        Htmlstr.Append("<td style=""text-align:center;""><input type=""checkbox"" id=""cb" & i & """ class=""chks_12"" name=""chk"" value=""" & objData(i).DocumentID & "-" & objData(i).DocumentShopID & """></td>")
                        Htmlstr.Append("<td> " & HttpUtility.HtmlEncode(objData(i).DocumentNumber) & " </td>")
                    Else
                        ' Clicking the link points the opener window at the caller page with the
                        ' chosen document's IDs, status and inventories. It passes the current
                        ' DocumentID and DocumentShopID as OldDocumentID and OldDocumentShopID,
                        ' then closes this popup. ScriptUrlAttribute makes the URL fit inside the
                        ' single-quoted script string within the attribute.
                        Htmlstr.Append("<td><a href=""#"" onclick=""javascript:window.parent.opener.document.location.href='" & ScriptUrlAttribute(strParam & "&DocumentID=" & objData(i).DocumentID & "&DocumentShopID=" & objData(i).DocumentShopID & "&OldDocumentID=" & Request.QueryString("DocumentID") & "&OldDocumentShopID=" & Request.QueryString("DocumentShopID") & "&DocumentStatus=" & objData(i).DocumentStatus & "&RefDocumentShopID=" & objData(i).DocumentInventoryID & "&invID=" & objData(i).DocumentToInventoryID) & "';window.close();"">" & HttpUtility.HtmlEncode(objData(i).DocumentNumber) & "</a></td>")
                    End If
                Else
                    Htmlstr.Append("<td><a href=""#"" onclick=""javascript:window.parent.opener.document.location.href='" & ScriptUrlAttribute(strParam & "&DocumentID=" & objData(i).DocumentID & "&DocumentShopID=" & objData(i).DocumentShopID & "&OldDocumentID=" & Request.QueryString("DocumentID") & "&OldDocumentShopID=" & Request.QueryString("DocumentShopID") & "&DocumentStatus=" & objData(i).DocumentStatus & "&RefDocumentShopID=" & objData(i).DocumentInventoryID & "&invID=" & objData(i).DocumentToInventoryID) & "';window.close();"">" & HttpUtility.HtmlEncode(objData(i).DocumentNumber) & "</a></td>")

                End If
                ' This extra reference-number cell lines up with the lh7 header that is added for
                ' Action 8 only.
                If Request.QueryString("Action") = ActionForm.SearchRecieveFromTranferDocument Then
                    'case recieve need ref number
                    Htmlstr.Append("<td>" & HttpUtility.HtmlEncode(objData(i).DocumentRefNumber) & "</td>")
                End If
                ' The two date cells use the default string form of the values as returned by
                ' objInv.
                Htmlstr.Append("<td>" & objData(i).DocumentDate & "</td>") ' date create document
                Htmlstr.Append("<td>" & objData(i).DueDate & "</td>") ' due date

                ' Actions 4, 5 and 7 show the status name from the create-ROPO list and
                ' DocumentInvetoryName. Any other action shows the normal status name and
                ' DocumentToInventoryName.
                If Request.QueryString("Action") = ActionForm.LoadForCreateDocument Or Request.QueryString("Action") = ActionForm.SearchRequestForAddtoBatch Then
                    Htmlstr.Append("<td>" & ShowStatusName(objData(i).DocumentStatus, ActionSearchForm.SearchDocumentForCreateROPO) & "</td>")
                    Htmlstr.Append("<td>" & HttpUtility.HtmlEncode(objData(i).DocumentInvetoryName) & "</td>")
                ElseIf Request.QueryString("Action") = ActionForm.SearchTranferDocumentForCreateDocument Then
                    Htmlstr.Append("<td>" & ShowStatusName(objData(i).DocumentStatus, ActionSearchForm.SearchDocumentForCreateROPO) & "</td>")
                    Htmlstr.Append("<td>" & HttpUtility.HtmlEncode(objData(i).DocumentInvetoryName) & "</td>")
                Else
                    Htmlstr.Append("<td>" & ShowStatusName(objData(i).DocumentStatus, ActionSearchForm.SearchDocumentNormal) & "</td>")
                    Htmlstr.Append("<td>" & HttpUtility.HtmlEncode(objData(i).DocumentToInventoryName) & "</td>")
                End If
                Htmlstr.Append("<td>" & HttpUtility.HtmlEncode(objData(i).DocumentNote) & "</td>")

                Htmlstr.Append("</tr>")

            Next
        End If

        Htmlstr.Append("</tbody>")
        Htmlstr.Append("<tfoot>")
        Htmlstr.Append("<tr>")
        Htmlstr.Append("<td colspan=""8"">")
        Htmlstr.Append("<div class=""pagination"">")

        ' With an empty result, startdata and enddata stay 0, so the footer reads "View 1-1 of 0"
        ' and the page selector has no options.
        Htmlstr.Append("<span>View  " & startdata + 1 & "-" & enddata + 1 & " of " & Format(dataTotal, "#,##0") & "</span>  ")
        Htmlstr.Append("<span>  Page</span>")
        Htmlstr.Append("<select name=""ddlDisplay"" id=""ddlDisplay"" style=""width:50px;"" onchange=""submit()"">")
        ' One option is written per page, and the current page is preselected. Changing it submits
        ' the form and posts ddlDisplay back to Page_Load.
        For j = 1 To pageTotal
            If j = pageNumber Then
                Htmlstr.Append("<option value=""" & j & """ selected=""selected"">" & j & "</option>")
            Else
                Htmlstr.Append("<option value=""" & j & """>" & j & "</option>")
            End If
        Next
        Htmlstr.Append("</select>")

        Htmlstr.Append("</div>")
        Htmlstr.Append("</td>")
        Htmlstr.Append("</tr>")
        Htmlstr.Append("</tfoot>")
        Htmlstr.Append("</table>")
        responseText.InnerHtml = Htmlstr.ToString

    End Sub

    ''' <summary>
    ''' This overload renders batch search results (Actions 6) with the same 500-row paging as the
    ''' document overload. Each batch number links back to the caller with LoadNewDocument, and
    ''' trPMD is hidden.
    ''' </summary>
    Public Sub ShowReport(ByVal objData As List(Of SearchDocumentBatchResult_Data))
        Dim pageNumber As Integer
        Dim rowsPerPage As Integer
        Dim strParam As String = ""
        Dim i As Integer
        Dim j As Integer

        Dim pageTotal As Double = 0
        Dim dataTotal As Double = 0
        Dim startdata As Integer = 0
        Dim enddata As Integer = 0

        If Request.Form("ddlDisplay") Is Nothing Then
            pageNumber = 1
            'using for page next or previous
        ElseIf IsNumeric(Request.Form("ddlDisplay")) Then
            pageNumber = CInt(Request.Form("ddlDisplay"))
        ElseIf IsNumeric(Request.QueryString("ddlDisplay")) Then
            pageNumber = CInt(Request.QueryString("ddlDisplay"))
        End If

        rowsPerPage = 500
        dataTotal = 0
        pageTotal = 0

        startdata = 0
        enddata = 0

        strParam = requestFormID & ".aspx?Action=" & ActionForm.LoadNewDocument & pms_url

        Dim RowNo As Integer = 0

        trPMD.Style.Add("display", "none")

        Dim Htmlstr As New Text.StringBuilder
        Htmlstr.Append("<table class=""adminlist"" cellspacing""1"">")
        Htmlstr.Append("<thead>")
        Htmlstr.Append("<tr style=""height:30px;"">")
        Htmlstr.Append("<th style=""width:2%;"">#</th>")
        Htmlstr.Append("<th nowrap=""nowrap"" style=""width:15%;"">" & lh1 & "</th>")
        Htmlstr.Append("<th nowrap=""nowrap"" style=""width:15%;"">" & lh2 & "</th>")
        Htmlstr.Append(" <th nowrap=""nowrap"" style=""width:15%;"">" & lh3 & "</th>")
        Htmlstr.Append("<th nowrap=""nowrap"">" & lh6 & "</th>")
        Htmlstr.Append("</tr>")
        Htmlstr.Append("<thead>")
        Htmlstr.Append("<tbody>")
        If objData.Count > 0 Then
            dataTotal = objData.Count
            pageTotal = Math.Ceiling(dataTotal / rowsPerPage)
            If pageNumber > pageTotal Then
                pageNumber = CInt(pageTotal)
                startdata = CInt((pageTotal - 1) * rowsPerPage)
            Else
                startdata = (pageNumber - 1) * rowsPerPage
            End If

            If pageNumber = pageTotal Then
                enddata = dataTotal - 1
            Else
                enddata = startdata + rowsPerPage - 1
            End If

            For i = startdata To enddata

                If RowNo = 0 Then
                    Htmlstr.Append("<tr class=""row1"" >")
                    RowNo = 1
                Else
                    Htmlstr.Append("<tr class=""row0"" >")
                    RowNo = 0
                End If

                Htmlstr.Append("<td style=""text-align:center;"">" & i + 1 & "</td>")

                ' The link sends DocumentBatchID as DocumentID, BatchStatus as DocumentStatus and
                ' DocumentRefShopID as RefDocumentShopID. No invID is sent.
                Htmlstr.Append("<td><a href=""#"" onclick=""avascript:window.parent.opener.document.location.href='" & ScriptUrlAttribute(strParam & "&DocumentID=" & objData(i).DocumentBatchID & "&DocumentShopID=" & objData(i).DocumentShopID & "&OldDocumentID=" & Request.QueryString("DocumentID") & "&OldDocumentShopID=" & Request.QueryString("DocumentShopID") & "&DocumentStatus=" & objData(i).BatchStatus & "&RefDocumentShopID=" & objData(i).DocumentRefShopID) & "';window.close();"">" & HttpUtility.HtmlEncode(objData(i).BatchNumber) & "</a></td>")

                Htmlstr.Append("<td>" & objData(i).BatchDate & "</td>") ' date create document

                Htmlstr.Append("<td>" & ShowStatusName(objData(i).BatchStatus, ActionSearchForm.SearchDocumentNormal) & "</td>")

                Htmlstr.Append("<td>" & HttpUtility.HtmlEncode(objData(i).BatchNote) & "</td>")

                Htmlstr.Append("</tr>")

            Next
        End If

        Htmlstr.Append("</tbody>")
        Htmlstr.Append("<tfoot>")
        Htmlstr.Append("<tr>")
        Htmlstr.Append("<td colspan=""5"">")
        Htmlstr.Append("<div class=""pagination"">")

        Htmlstr.Append("<span>View  " & startdata + 1 & "-" & enddata + 1 & " of " & Format(dataTotal, "#,##0") & "</span>  ")
        Htmlstr.Append("<span>  Page</span>")
        Htmlstr.Append("<select name=""ddlDisplay"" id=""ddlDisplay"" style=""width:50px;"" onchange=""submit()"">")
        For j = 1 To pageTotal
            If j = pageNumber Then
                Htmlstr.Append("<option value=""" & j & """ selected=""selected"">" & j & "</option>")
            Else
                Htmlstr.Append("<option value=""" & j & """>" & j & "</option>")
            End If
        Next
        Htmlstr.Append("</select>")

        Htmlstr.Append("</div>")
        Htmlstr.Append("</td>")
        Htmlstr.Append("</tr>")
        Htmlstr.Append("</tfoot>")
        Htmlstr.Append("</table>")
        responseText.InnerHtml = Htmlstr.ToString
    End Sub
    ''' <summary>
    ''' A caller picks this overload by passing a second argument, as SearchDocument does for Action
    ''' 10. It shows batches with checkboxes instead of links, so several batches can be selected
    ''' for printing.
    ''' </summary>
    Public Sub ShowReport(ByVal objData As List(Of SearchDocumentBatchResult_Data), ByVal ForPrintTranfer As Boolean)
        Dim pageNumber As Integer
        Dim rowsPerPage As Integer
        Dim strParam As String = ""
        Dim i As Integer
        Dim j As Integer

        Dim pageTotal As Double = 0
        Dim dataTotal As Double = 0
        Dim startdata As Integer = 0
        Dim enddata As Integer = 0

        If Request.Form("ddlDisplay") Is Nothing Then
            pageNumber = 1
            'using for page next or previous
        ElseIf IsNumeric(Request.Form("ddlDisplay")) Then
            pageNumber = CInt(Request.Form("ddlDisplay"))
        ElseIf IsNumeric(Request.QueryString("ddlDisplay")) Then
            pageNumber = CInt(Request.QueryString("ddlDisplay"))
        End If

        rowsPerPage = 500
        dataTotal = 0
        pageTotal = 0

        startdata = 0
        enddata = 0

        strParam = requestFormID & ".aspx?Action=" & ActionForm.LoadNewDocument & pms_url

        Dim RowNo As Integer = 0

        trPMD.Style.Add("display", "none")

        Dim Htmlstr As New Text.StringBuilder
        Htmlstr.Append("<table class=""adminlist"" cellspacing""1"">")
        Htmlstr.Append("<thead>")
        Htmlstr.Append("<tr style=""height:30px;"">")
        Htmlstr.Append("<th style=""width:2%;"">#</th>")
        Htmlstr.Append("<th style=""width:2%;""><input type=""checkbox"" id=""chks_11"" type=""checkbox"" class=""chks_11""></th>")

        Htmlstr.Append("<th nowrap=""nowrap"" style=""width:15%;"">" & lh1 & "</th>")
        Htmlstr.Append("<th nowrap=""nowrap"" style=""width:15%;"">" & lh2 & "</th>")
        Htmlstr.Append(" <th nowrap=""nowrap"" style=""width:15%;"">" & lh3 & "</th>")
        Htmlstr.Append("<th nowrap=""nowrap"">" & lh6 & "</th>")
        Htmlstr.Append("</tr>")
        Htmlstr.Append("<thead>")
        Htmlstr.Append("<tbody>")
        If objData.Count > 0 Then
            dataTotal = objData.Count
            pageTotal = Math.Ceiling(dataTotal / rowsPerPage)
            If pageNumber > pageTotal Then
                pageNumber = CInt(pageTotal)
                startdata = CInt((pageTotal - 1) * rowsPerPage)
            Else
                startdata = (pageNumber - 1) * rowsPerPage
            End If

            If pageNumber = pageTotal Then
                enddata = dataTotal - 1
            Else
                enddata = startdata + rowsPerPage - 1
            End If

            For i = startdata To enddata

                If RowNo = 0 Then
                    Htmlstr.Append("<tr class=""row1"" >")
                    RowNo = 1
                Else
                    Htmlstr.Append("<tr class=""row0"" >")
                    RowNo = 0
                End If

                Htmlstr.Append("<td style=""text-align:center;"">" & i + 1 & "</td>")
                ' Each checkbox value is "DocumentBatchID-DocumentShopID". The values are posted
                ' as "chk" and split by DoPrintDocTransfer_ServerClick.
                Htmlstr.Append("<td style=""text-align:center;""><input type=""checkbox"" id=""cb" & i & """ class=""chks_12"" name=""chk"" value=""" & objData(i).DocumentBatchID & "-" & objData(i).DocumentShopID & """></td>")

                Htmlstr.Append("<td>" & HttpUtility.HtmlEncode(objData(i).BatchNumber) & "</a></td>")

                Htmlstr.Append("<td>" & objData(i).BatchDate & "</td>") ' date create document


                Htmlstr.Append("<td>" & ShowStatusName(objData(i).BatchStatus, ActionSearchForm.SearchDocumentNormal) & "</td>")

                Htmlstr.Append("<td>" & HttpUtility.HtmlEncode(objData(i).BatchNote) & "</td>")

                Htmlstr.Append("</tr>")

            Next
        End If

        Htmlstr.Append("</tbody>")
        Htmlstr.Append("<tfoot>")
        Htmlstr.Append("<tr>")
        Htmlstr.Append("<td colspan=""7"">")
        Htmlstr.Append("<div class=""pagination"">")

        Htmlstr.Append("<span>View  " & startdata + 1 & "-" & enddata + 1 & " of " & Format(dataTotal, "#,##0") & "</span>  ")
        Htmlstr.Append("<span>  Page</span>")
        Htmlstr.Append("<select name=""ddlDisplay"" id=""ddlDisplay"" style=""width:50px;"" onchange=""submit()"">")
        For j = 1 To pageTotal
            If j = pageNumber Then
                Htmlstr.Append("<option value=""" & j & """ selected=""selected"">" & j & "</option>")
            Else
                Htmlstr.Append("<option value=""" & j & """>" & j & "</option>")
            End If
        Next
        Htmlstr.Append("</select>")

        Htmlstr.Append("</div>")
        Htmlstr.Append("</td>")
        Htmlstr.Append("</tr>")
        Htmlstr.Append("</tfoot>")
        Htmlstr.Append("</table>")
        responseText.InnerHtml = Htmlstr.ToString
    End Sub
    ''' <summary>
    ''' This fills the start-year list from Shops.DropDownListDate.Year(langID, 3). Page_Load then
    ''' selects the current year, so that year has to be among the returned values.
    ''' </summary>
    Public Sub ShowYear()
        RdoDocs_DdlYear.Items.Clear()
        Dim DT As List(Of DropDownListDate_Data)
        DT = Shops.DropDownListDate.Year(langID, 3)

        If DT.Count > 0 Then
            Dim ddlItems As ListItem
            For i As Integer = 0 To DT.Count - 1
                ddlItems = New ListItem
                ddlItems.Text = DT(i).Text
                ddlItems.Value = CStr(DT(i).Value)

                RdoDocs_DdlYear.Items.Add(ddlItems)
            Next
        End If
    End Sub
    ''' <summary>
    ''' This fills the end-year list from the same source. Page_Load selects dtStart.Year, which can
    ''' be the next year when dtStart crosses New Year.
    ''' </summary>
    Public Sub ShowDueYear()
        RdoDoce_DdlYear.Items.Clear()
        Dim DT As List(Of DropDownListDate_Data)
        DT = Shops.DropDownListDate.Year(langID, 3)

        If DT.Count > 0 Then
            Dim ddlItems As ListItem
            For i As Integer = 0 To DT.Count - 1
                ddlItems = New ListItem
                ddlItems.Text = DT(i).Text
                ddlItems.Value = CStr(DT(i).Value)

                RdoDoce_DdlYear.Items.Add(ddlItems)
            Next
        End If
    End Sub
    ''' <summary>
    ''' This fills the start-month list. The values must be month numbers, because Page_Load selects
    ''' Now.Month and SearchDocument callers pass them to New Date.
    ''' </summary>
    Public Sub ShowMonth()
        RdoDocs_DdlMonth.Items.Clear()
        Dim DT As List(Of DropDownListDate_Data)
        DT = Shops.DropDownListDate.Month(langID)

        If DT.Count > 0 Then
            Dim ddlItems As ListItem
            For i As Integer = 0 To DT.Count - 1
                ddlItems = New ListItem
                ddlItems.Text = DT(i).Text
                ddlItems.Value = CStr(DT(i).Value)

                RdoDocs_DdlMonth.Items.Add(ddlItems)
            Next
        End If
    End Sub
    ''' <summary>
    ''' This fills the end-month list, from which Page_Load selects dtStart.Month.
    ''' </summary>
    Public Sub ShowDueMonth()
        RdoDoce_DdlMonth.Items.Clear()
        Dim DT As List(Of DropDownListDate_Data)
        DT = Shops.DropDownListDate.Month(langID)

        If DT.Count > 0 Then
            Dim ddlItems As ListItem
            For i As Integer = 0 To DT.Count - 1
                ddlItems = New ListItem
                ddlItems.Text = DT(i).Text
                ddlItems.Value = CStr(DT(i).Value)

                RdoDoce_DdlMonth.Items.Add(ddlItems)
            Next
        End If
    End Sub
    ''' <summary>
    ''' The day list does not depend on the chosen month. An impossible pick such as 31 with April
    ''' makes New Date throw; btnSearchDocument_ServerClick catches this and shows the message.
    ''' </summary>
    Public Sub ShowDay()
        RdoDocs_DdlDay.Items.Clear()
        Dim DT As List(Of DropDownListDate_Data)
        DT = Shops.DropDownListDate.Day(langID)

        If DT.Count > 0 Then
            Dim ddlItems As ListItem
            For i As Integer = 0 To DT.Count - 1
                ddlItems = New ListItem
                ddlItems.Text = DT(i).Text
                ddlItems.Value = CStr(DT(i).Value)

                RdoDocs_DdlDay.Items.Add(ddlItems)
            Next
        End If
    End Sub
    ''' <summary>
    ''' This fills the end-day list, from which Page_Load selects dtStart.Day.
    ''' </summary>
    Public Sub ShowDueDay()
        RdoDoce_DdlDay.Items.Clear()
        Dim DT As List(Of DropDownListDate_Data)
        DT = Shops.DropDownListDate.Day(langID)

        If DT.Count > 0 Then
            Dim ddlItems As ListItem
            For i As Integer = 0 To DT.Count - 1
                ddlItems = New ListItem
                ddlItems.Text = DT(i).Text
                ddlItems.Value = CStr(DT(i).Value)

                RdoDoce_DdlDay.Items.Add(ddlItems)
            Next
        End If
    End Sub
    ''' <summary>
    ''' This rebuilds ddlDocumentStatus for the given mode. Each item's value is parsed with CInt
    ''' and passed to SearchDocument as docStatus, where -1 expands to a status list for Actions 4,
    ''' 6 and 10.
    ''' </summary>
    Public Sub ShowDocumentStatus(ByVal action As ActionSearchForm) ' show only normal document 1 = อนุมัตรแล้ว ,(2=รอตรวจรับ,3=กำลังจัดส่ง) 99 = ตรวจรับแล้ว
        'Display รออนุมัต, อนุมัตแล้ว, ตรวจรับแล้ว
        Dim ddlItems As ListItem
        Dim DT As List(Of ListItem_Data)
        Select Case action
            Case ActionSearchForm.SearchDocumentForCreateROPO 'Document for created transfer
                DT = Documents.Status(langID, 1)
            Case ActionSearchForm.SearchDocumentNormal
                DT = Documents.Status(langID)
        End Select
        ddlDocumentStatus.Items.Clear()
        If DT.Count > 0 Then

            For i As Integer = 0 To DT.Count - 1
                ddlItems = New ListItem
                ddlItems.Text = DT(i).Text
                ddlItems.Value = CStr(DT(i).Value)

                ddlDocumentStatus.Items.Add(ddlItems)
            Next
        End If
    End Sub
    ''' <summary>
    ''' This fills the source inventory list from objInv.ListInventoryName for the staff role and
    ''' document type. If that list is empty, it falls back to Shops.GetInventoryView for InvId,
    ''' then preselects the InvenID query value.
    ''' </summary>
    Public Sub ShopInfo(ByVal selShop As Integer)
        Dim ListInv As New List(Of ListInventory_Data)
        Dim DT As New List(Of Shop_Data)
        Dim msg As String = ""
        objInv.ListInventoryName(staffRoleID, documentTypeID, ListInv, msg)
        If ListInv.Count > 0 Then
            ddlInv.Items.Clear()

            ' Items were cleared just above, so this Count = 0 check holds on every call.
            If ddlInv.Items.Count = 0 Then
                For i As Integer = 0 To ListInv.Count - 1
                    ddlInv.Items.Insert(i, ListInv(i).InventoryName)
                    ddlInv.Items(i).Value = ListInv(i).InventoryID
                Next
            End If
        Else
            DT = Shops.GetInventoryView(objDB, objCnn, InvId, staffRoleID)
            ddlInv.Items.Clear()

            If ddlInv.Items.Count = 0 Then
                For i As Integer = 0 To DT.Count - 1
                    ddlInv.Items.Insert(i, DT(i).ProductLevelName)
                    ddlInv.Items(i).Value = DT(i).ProductLevelID
                Next
            End If
        End If

        If ddlInv.Items.Count > 0 Then
            ddlInv.SelectedValue = Request.QueryString("InvenID")
        End If
    End Sub
    ''' <summary>
    ''' This fills the destination list from objInv.ListInventoryViewForSelectInventory for the
    ''' currently selected ddlInv value. The fromInvID argument is used only by the
    ''' Shops.GetToInventoryView fallback when that list is empty.
    ''' </summary>
    Public Sub ToShopInfo(ByVal selShop As Integer, ByVal fromInvID As Integer)
        Dim ListInv As New List(Of ListInventory_Data)
        Dim DT As New List(Of Shop_Data)
        Dim msg As String = ""
        objInv.ListInventoryViewForSelectInventory(ddlInv.SelectedValue, documentTypeID, ListInv, msg)
        If ListInv.Count > 0 Then
            ddlToInv.Items.Clear()

            If ddlToInv.Items.Count = 0 Then
                For i As Integer = 0 To ListInv.Count - 1
                    ddlToInv.Items.Insert(i, ListInv(i).InventoryName)
                    ddlToInv.Items(i).Value = ListInv(i).InventoryID
                Next
            End If
        Else
            DT = Shops.GetToInventoryView(objDB, objCnn, fromInvID, staffRoleID)
            ddlToInv.Items.Clear()

            If ddlToInv.Items.Count = 0 Then
                For i As Integer = 0 To DT.Count - 1
                    ddlToInv.Items.Insert(i, DT(i).ProductLevelName)
                    ddlToInv.Items(i).Value = DT(i).ProductLevelID
                Next
            End If
        End If

        ' The code tries to preselect destination value 1. If no item has that value, the
        ' exception is swallowed and the list keeps its default selection.
        If ddlToInv.Items.Count > 0 Then
            Try
                ddlToInv.SelectedValue = 1
            Catch ex As Exception

            End Try

        End If
    End Sub
    ''' <summary>
    ''' This builds the inventory filter, runs the search for the current Action, and hands the rows
    ''' to the matching ShowReport overload. The documentTypeID parameter hides the field of the
    ''' same name; every caller passes the field.
    ''' </summary>
    Public Sub SearchDocument(ByVal documentTypeID As Integer, ByVal docStatus As Integer, ByVal cInvID As Integer, ByVal toInvID As Integer, ByVal startDate As Date, ByVal endDate As Date)
        '==================Call ListInventoryViewForSelectInventory ===================
        Dim msg As String = ""
        Dim ListInv As New List(Of ListInventory_Data)
        ' ListInv is filled first by ListInventoryName and then passed on to
        ' ListInventoryViewForSelectInventory. Whatever the list holds after that second call is
        ' what gets joined below.
        objInv.ListInventoryName(staffRoleID, documentTypeID, ListInv, msg)
        Dim invListView As String = ""
        If objInv.ListInventoryViewForSelectInventory(cInvID, documentTypeID, ListInv, msg) = True Then
            If ListInv.Count > 0 Then
                ' When toInvID is -1, the filter joins every listed InventoryID; for example, 3, 5
                ' and 8 give "3,5,8". Otherwise, or when the list is empty or the call fails, the
                ' filter is just toInvID, such as "5".
                If toInvID = -1 Then
                    'get all ListInventory
                    If ListInv.Count > 0 Then
                        For ininv As Integer = 0 To ListInv.Count - 1
                            If invListView = "" Then
                                invListView = ListInv(ininv).InventoryID
                            Else
                                invListView = invListView & "," & ListInv(ininv).InventoryID
                            End If
                        Next
                    End If
                Else
                    invListView = toInvID
                End If
            Else
                invListView = toInvID
            End If

        Else
            invListView = toInvID
        End If

        '================ End Call ListInventoryViewForSelectInventory ===================
        '******** Search Document*********
        Dim dtList As New List(Of SearchDocumentResult_Data)
        Dim dtListBatch As New List(Of SearchDocumentBatchResult_Data)
        Dim docSreachStatus As String = ""
        ' The search runs for Action 4, 5, 6, 7, 8, 9 or 10. Any other Action, or none, falls
        ' through to SearchTransferOrRequestDocument.
        If Not Request.QueryString("Action") Is Nothing Then
            If Request.QueryString("Action") = ActionForm.LoadForCreateDocument Then

                ' For Action 4, a status of -1 expands to "2,3"; any other status is passed as a
                ' single value.
                If docStatus = -1 Then
                    docSreachStatus = "2,3"
                Else
                    docSreachStatus = docStatus
                End If
                dtList = objInv.SearchRequestDocumentToCreateNewTransferDocument(RequestDocumentTypeID, docSreachStatus, startDate, endDate, invListView, cInvID, chkDelivery.Checked, chkIncludeNoDelivery.Checked)
                ShowReport(dtList) 'showing แสดงยอดที่สามารถโอนได้ 
            ElseIf Request.QueryString("Action") = ActionForm.SearchRequestForAddtoBatch Then
                ' Action 5 shows trPMD and hides the destination label and dropdown, because this
                ' search filters by the source inventory alone. A checked chkDelivery moves the
                ' end date forward one day; for example, the 15th becomes the 16th.
                trPMD.Style.Add("display", "")
                lb3.Style.Add("display", "none")
                ddlToInv.Style.Add("display", "none")
                If chkDelivery.Checked Then
                    endDate = endDate.AddDays(1)
                End If
                dtList = objInv.Batch_SearchRequestDocumentForAddToBatch(CStr(documentTypeID), startDate, endDate, ddlInv.SelectedValue, chkDelivery.Checked, chkIncludeNoDelivery.Checked)
                ShowReport(dtList)
            ElseIf Request.QueryString("Action") = ActionForm.SearchRequestBatch Then ' 6
                ' Actions 6 and 10 expand -1 to "1,2,3,4,99". They filter on InvId from the query
                ' string rather than on the selected inventory.
                If docStatus = -1 Then
                    docSreachStatus = "1,2,3,4,99"
                Else
                    docSreachStatus = docStatus
                End If
                dtListBatch = objInv.Batch_SearchRequestBatch(documentTypeID, docSreachStatus, startDate, endDate, CStr(InvId), chkDelivery.Checked, chkIncludeNoDelivery.Checked)
                ShowReport(dtListBatch)
            ElseIf Request.QueryString("Action") = ActionForm.SearchTranferDocumentForCreateDocument Then 'Search Document for creating new  document
                ' Action 7 searches with TranferDocumentTypeID rather than documentTypeID.
                dtList = objInv.SearchTransferDocumentToCreateNewRODocument(CStr(TranferDocumentTypeID), startDate, endDate, invListView, cInvID)
                ShowReport(dtList)
            ElseIf Request.QueryString("Action") = ActionForm.SearchRecieveFromTranferDocument Then
                ' Action 8 passes docStatus unchanged, so -1 reaches objInv as is.
                dtList = objInv.SearchROFromTransferDocument(documentTypeID, docStatus, startDate, endDate, CStr(cInvID))
                ShowReport(dtList)
            ElseIf Request.QueryString("Action") = ActionForm.SearchStockCountAndRequestDocument Then
                ' Action 9 passes the literal 1 as the first argument instead of documentTypeID.
                dtList = objInv.StockCountAndRequest_SearchDocument(1, docStatus, startDate, endDate, CStr(cInvID), invListView, chkDelivery.Checked, chkIncludeNoDelivery.Checked)
                ShowReport(dtList)
            ElseIf Request.QueryString("Action") = ActionForm.SearchBatchNumberForPrint Then
                If docStatus = -1 Then
                    docSreachStatus = "1,2,3,4,99"
                Else
                    docSreachStatus = docStatus
                End If
                dtListBatch = objInv.Batch_SearchRequestBatch(documentTypeID, docSreachStatus, startDate, endDate, CStr(InvId), chkDelivery.Checked, chkIncludeNoDelivery.Checked)
                ' Action 10 uses the checkbox overload so that batches can be selected for
                ' printing.
                ShowReport(dtListBatch, True)
            Else
                dtList = objInv.SearchTransferOrRequestDocument(documentTypeID, docStatus, startDate, endDate, cInvID, invListView, chkDelivery.Checked, chkIncludeNoDelivery.Checked)
                ShowReport(dtList)
            End If
        Else
            dtList = objInv.SearchTransferOrRequestDocument(documentTypeID, docStatus, startDate, endDate, cInvID, invListView, chkDelivery.Checked, chkIncludeNoDelivery.Checked)
            ShowReport(dtList)
        End If

    End Sub
    ''' <summary>
    ''' This splits each "docID-docShopID" entry into two parallel integer arrays and asks objInv to
    ''' add those documents to the batch in docData. For example, {"12-3","15-3"} gives pDocID
    ''' {12,15} and pDocShopID {3,3}. An entry without "-" or with non-numeric parts throws.
    ''' </summary>
    Public Function AddRequestDocumentToBatch(ByVal docData As RequestAndPrepareBatch_Data, ByVal docParam() As String, ByRef resultText As String) As Boolean
        Dim Result As Boolean = True
        ' A bound of -1 makes an empty array, so each ReDim Preserve to the current Length grows
        ' the array by exactly one slot.
        Dim pDocID(-1) As Integer
        Dim pDocShopID(-1) As Integer
        For i As Integer = 0 To docParam.Length - 1
            Dim strChk() As String
            Dim strDocID As String = docParam(i)
            'document chk data ex. docID-docShopID
            'index 0 = docID and 1 = docShopID
            strChk = strDocID.Split("-")

            ReDim Preserve pDocID(pDocID.Length)
            pDocID(pDocID.Length - 1) = strChk(0)
            ReDim Preserve pDocShopID(pDocShopID.Length)
            pDocShopID(pDocShopID.Length - 1) = strChk(1)

        Next
        If Not objInv.RequestPrepareBatch_AddDocumentDataInToBatch(pDocID, pDocShopID, docData, resultText) Then
            Result = False
        Else
            Result = True
        End If

        Return Result
    End Function
    ''' <summary>
    ''' This loads the batch identified by DocID and ShopID into the docBatchData field. It must
    ''' succeed before AddRequestDocumentToBatch, which writes into that field's batch.
    ''' </summary>
    Public Function LoadNewDocument(ByVal ShopID As Integer, ByVal DocID As Integer, ByVal oldShopID As Integer, ByVal oldDocID As Integer, ByRef resultText As String) As Boolean
        If objInv.RequestPrepareBatch_LoadDocumentBatchDetail(DocID, ShopID, oldDocID, oldShopID, docBatchData, resultText) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' This loads a document into the docData field, passing docData's own current DocumentID and
    ''' DocumentShopID as the old document identifiers.
    ''' </summary>
    Public Function LoadNewDocument(ByVal ShopID As Integer, ByVal DocID As Integer, ByRef resultText As String) As Boolean
        If objInv.LoadDocumentDetail(DocID, ShopID, False, docData.DocumentID, docData.DocumentShopID, docData, resultText) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' If a colon comes before the first "/", "?" or "#", the code prefixes "./" so the browser
    ''' reads the URL as a relative path and not a scheme; for example, "x:y.aspx" becomes
    ''' "./x:y.aspx", while "P.aspx?a=b:c" is unchanged. The URL is JavaScript-encoded first for the
    ''' quoted string, then HTML-attribute-encoded for the onclick attribute.
    ''' </summary>
    Private Function ScriptUrlAttribute(ByVal url As String) As String
        Dim pathEnd As Integer = url.IndexOfAny(New Char() {"/"c, "?"c, "#"c})
        Dim colon As Integer = url.IndexOf(":"c)
        If colon >= 0 AndAlso (pathEnd < 0 OrElse colon < pathEnd) Then
            url = "./" & url
        End If
        Return HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(url))
    End Function

    ''' <summary>
    ''' This looks up the display name for a status ID in the list for the given mode. It scans the
    ''' whole list, so the last match wins; an ID not in the list gives "". Each call fetches
    ''' Documents.Status again, once per rendered row.
    ''' </summary>
    Public Function ShowStatusName(ByVal statusID As Integer, ByVal action As ActionSearchForm) As String
        'Display รออนุมัต, อนุมัตแล้ว, ตรวจรับแล้ว
        Dim DT As List(Of ListItem_Data)
        Dim StatusName As String = ""
        Select Case action
            Case ActionSearchForm.SearchDocumentForCreateROPO 'Document for created transfer
                DT = Documents.Status(langID, 1)
            Case ActionSearchForm.SearchDocumentNormal
                DT = Documents.Status(langID)
        End Select
        If DT.Count > 0 Then
            For i As Integer = 0 To DT.Count - 1
                If DT(i).Value = statusID Then StatusName = DT(i).Text
            Next
        End If

        Return StatusName
    End Function

    ''' <summary>
    ''' Both connections are closed. objCnnHQ is closed even when the HQ path was not taken, in
    ''' which case it is still the instance created when the field was initialized.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
        objCnnHQ.Close()
    End Sub

    ''' <summary>
    ''' This uses the same date check as Page_Load. Errors from an impossible date or from the
    ''' search are shown in msgResponse instead of failing the page.
    ''' </summary>
    Protected Sub btnSearchDocument_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchDocument.ServerClick
        If RdoDocs_DdlYear.SelectedValue > -1 And RdoDocs_DdlMonth.SelectedValue > -1 And RdoDocs_DdlDay.SelectedValue > -1 And RdoDoce_DdlYear.SelectedValue > -1 And RdoDoce_DdlMonth.SelectedValue > -1 And RdoDoce_DdlDay.SelectedValue > -1 Then

            Try
                Dim dtE As Date = New Date(CInt(RdoDocs_DdlYear.SelectedValue), CInt(RdoDocs_DdlMonth.SelectedValue), CInt(RdoDocs_DdlDay.SelectedValue))
                Dim dtT As Date = New Date(CInt(RdoDoce_DdlYear.SelectedValue), CInt(RdoDoce_DdlMonth.SelectedValue), CInt(RdoDoce_DdlDay.SelectedValue))

                SearchDocument(documentTypeID, CInt(ddlDocumentStatus.SelectedValue), CInt(ddlInv.SelectedValue), CInt(ddlToInv.SelectedValue), dtE, dtT)
            Catch ex As Exception
                msgResponse.Text = ex.Message

            End Try
        End If
    End Sub

    ''' <summary>
    ''' The back button returns to the caller with LoadOldDocument and the original DocumentID and
    ''' DocumentShopID. Response.Redirect ends this request here.
    ''' </summary>
    Protected Sub btnBack_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnBack.ServerClick
        Dim strParam As String = ""
        strParam = requestFormID & ".aspx?Action=" & ActionForm.LoadOldDocument & pms_url
        Response.Redirect(strParam & "&DocumentID=" & Request.QueryString("DocumentID") & "&DocumentShopID=" & Request.QueryString("DocumentShopID"))
    End Sub

    ''' <summary>
    ''' Changing the source inventory rebuilds the destination list, because the available
    ''' destinations depend on the source.
    ''' </summary>
    Protected Sub ddlInv_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlInv.SelectedIndexChanged
        ToShopInfo(0, ddlInv.SelectedValue)
    End Sub

    ''' <summary>
    ''' When several checkboxes share the name "chk", Request.Form joins their values with commas.
    ''' With nothing checked, chk is Nothing, which VB compares as equal to "", so chkArr stays
    ''' empty and nothing is done.
    ''' </summary>
    Protected Sub DoAddRequestDocumentToBatch_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles DoAddRequestDocumentToBatch.ServerClick
        Dim chk As String = ""
        Dim msg As String = ""
        chk = Request.Form("chk")
        Dim str As String
        Dim chkArr() As String = {}
        str = ""
        If chk <> "" Then
            str = chk
            If str.IndexOf(",") >= 0 Then
                Dim chArr1() As String = str.Split(",")
                Dim j As Integer
                For j = 0 To chArr1.Length - 1

                    ReDim Preserve chkArr(chkArr.Length)
                    chkArr(chkArr.Length - 1) = chArr1(j)
                Next
            Else
                ReDim Preserve chkArr(chkArr.Length)
                chkArr(chkArr.Length - 1) = str
            End If
        End If
        If chkArr.Count > 0 Then
            ' The batch named by the DocumentID and DocumentShopID query values is loaded first,
            ' so AddRequestDocumentToBatch has docBatchData to fill. On success the page returns
            ' to the caller; on failure the message stays here.
            If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), msg) Then
                If AddRequestDocumentToBatch(docBatchData, chkArr, msg) Then
                    Response.Redirect(requestFormID & ".aspx?Action=" & ActionForm.LoadNewDocument & "&DocumentID=" & Request.QueryString("DocumentID") & "&DocumentShopID=" & Request.QueryString("DocumentShopID") & "&OldDocumentID=" & Request.QueryString("DocumentID") & "&OldDocumentShopID=" & Request.QueryString("DocumentShopID") & pms_url)
                Else
                    msgResponse.Text = msg
                End If
            Else
                msgResponse.Text = msg
            End If
        End If
    End Sub

    ''' <summary>
    ''' The batch IDs chosen for printing are handed to the report page through Session. Both
    ''' entries are cleared first, so an earlier selection cannot carry over when nothing is checked
    ''' now.
    ''' </summary>
    Protected Sub DoPrintDocTransfer_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles DoPrintDocTransfer.ServerClick
        Dim chk As String = ""
        Dim chkDocIdArr() As Integer
        Dim chkDocShopArr() As Integer
        Dim msg As String = ""
        chk = Request.Form("chk")
        chkDocIdArr = New Integer() {}
        chkDocShopArr = New Integer() {}
        Dim str As String
        Dim chArr() As String = {}
        str = ""
        Session("docBatchId") = Nothing
        Session("docBatchShopId") = Nothing
        If chk <> "" Then
            'checked values are docBatchId-docBatchShopId separated by commas
            str = chk
            Dim dbaval As String
            Dim dbaStr() As String
            If str.IndexOf(",") >= 0 Then
                Dim chArr1() As String = str.Split(",")
                Dim j As Integer
                For j = 0 To chArr1.Length - 1

                    ReDim Preserve chArr(chArr.Length)
                    chArr(chArr.Length - 1) = chArr1(j)
                    ' chArr starts empty and grows in step with j, so chArr(j) is the entry just
                    ' appended.
                    dbaval = chArr(j)
                    dbaStr = dbaval.Split("-")

                    ReDim Preserve chkDocIdArr(chkDocIdArr.Length)
                    chkDocIdArr(chkDocIdArr.Length - 1) = CInt(dbaStr(0))

                    ReDim Preserve chkDocShopArr(chkDocShopArr.Length)
                    chkDocShopArr(chkDocShopArr.Length - 1) = CInt(dbaStr(1))
                Next
            Else
                ReDim Preserve chArr(chArr.Length)
                chArr(chArr.Length - 1) = str
                dbaval = chArr(0)
                dbaStr = dbaval.Split("-")

                ReDim Preserve chkDocIdArr(chkDocIdArr.Length)
                chkDocIdArr(chkDocIdArr.Length - 1) = CInt(dbaStr(0))

                ReDim Preserve chkDocShopArr(chkDocShopArr.Length)
                chkDocShopArr(chkDocShopArr.Length - 1) = CInt(dbaStr(1))
            End If
        End If
        If chArr.Count > 0 Then
            Session("docBatchId") = chkDocIdArr
            Session("docBatchShopId") = chkDocShopArr
            ' The dummy "0=0" pair starts the query string, so the leading "&" of pms_url attaches
            ' correctly.
            Response.Redirect("Report/CrDocRequestAndTransfer.aspx?0=0" & pms_url)
        End If
    End Sub
    ''' <summary>
    ''' Closing returns to the caller with LoadNewDocument and reuses DocumentID and DocumentShopID
    ''' as the old identifiers. This is the same URL that hddCloseBrowser holds for the
    ''' PackingManagement caller.
    ''' </summary>
    Protected Sub DoCloseWindow_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles DoCloseWindow.ServerClick
        Response.Redirect(requestFormID & ".aspx?Action=" & ActionForm.LoadNewDocument & "&DocumentID=" & Request.QueryString("DocumentID") & "&DocumentShopID=" & Request.QueryString("DocumentShopID") & "&OldDocumentID=" & Request.QueryString("DocumentID") & "&OldDocumentShopID=" & Request.QueryString("DocumentShopID") & pms_url)
    End Sub
End Class
