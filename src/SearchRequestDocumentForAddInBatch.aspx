<%@ Page Language="C#" AutoEventWireup="false" Inherits="Inventory_SearchRequestDocumentForAddInBatch" %>
<%@ Register Src="~/UserControl/Menu.ascx" TagName="Menu" TagPrefix="uc1" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Search documents</title>
</head>
<body>
    <form id="form1" runat="server">
        <uc1:Menu ID="menu" runat="server" />
        <h3 id="xHeader" runat="server"><asp:Label ID="lb1" runat="server" /></h3>
        <table>
            <tr>
                <td><asp:Label ID="lb2" runat="server" /></td>
                <td>
                    <asp:DropDownList ID="ddlInv" runat="server" AutoPostBack="true" />
                    <button id="btnSearchDocument" runat="server" type="button"></button>
                    <button id="btnBack" runat="server" type="button"></button>
                </td>
            </tr>
            <tr>
                <td><asp:Label ID="lb5" runat="server" /></td>
                <td><asp:DropDownList ID="ddlDocumentStatus" runat="server" /></td>
            </tr>
            <tr>
                <td><asp:Label ID="lb3" runat="server" /></td>
                <td><asp:DropDownList ID="ddlToInv" runat="server" /></td>
            </tr>
            <tr id="trPMD" runat="server">
                <td><asp:Label ID="lb6" runat="server" /></td>
                <td>
                    <asp:CheckBox ID="chkDelivery" runat="server" />
                    <asp:CheckBox ID="chkIncludeNoDelivery" runat="server" />
                </td>
            </tr>
            <tr>
                <td><asp:Label ID="lb4" runat="server" /></td>
                <td>
                    <asp:DropDownList ID="RdoDocs_DdlDay" runat="server" />
                    <asp:DropDownList ID="RdoDocs_DdlMonth" runat="server" />
                    <asp:DropDownList ID="RdoDocs_DdlYear" runat="server" />
                    <asp:Label ID="lb7" runat="server" />
                    <asp:DropDownList ID="RdoDoce_DdlDay" runat="server" />
                    <asp:DropDownList ID="RdoDoce_DdlMonth" runat="server" />
                    <asp:DropDownList ID="RdoDoce_DdlYear" runat="server" />
                </td>
            </tr>
        </table>
        <asp:Label ID="lbbuttonAdd" runat="server" />
        <div id="responseText" runat="server"></div>
        <button id="DoAddRequestDocumentToBatch" runat="server" type="button"></button>
        <button id="DoPrintDocTransfer" runat="server" type="button"></button>
        <button id="DoCloseWindow" runat="server" type="button"></button>
        <asp:HiddenField ID="hddCloseBrowser" runat="server" />
        <asp:Label ID="msgResponse" runat="server" />
    </form>
    <script>
        document.addEventListener('click', function (e) {
            if (e.target.className != 'chks_11') return;
            var boxes = document.getElementsByClassName('chks_12');
            for (var i = 0; i < boxes.length; i++) boxes[i].checked = e.target.checked;
        });
        window.addEventListener('unload', function () {
            var closeBrowser = document.getElementById('hddCloseBrowser').value;
            if (closeBrowser && window.opener) new Function('window.opener.document.location.href=' + closeBrowser)();
        });
    </script>
</body>
</html>
