<%@ Page AutoEventWireup="false" Inherits="Inventory_Stock" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>Stock card and stock count</title>
</head>
<body>
    <form id="form1" runat="server">
        <div><%= StaffInfo(System.Convert.ToInt32(Request.QueryString.Get("StaffID"))) %></div>
        <input type="hidden" id="selInventoryID" runat="server" />
        <div id="chkInvGroup" runat="server">
            <asp:Label ID="lblInventoryGroup" runat="server" />
            <asp:Panel ID="pnlInventoryGroup" runat="server">
                <asp:CheckBoxList ID="chkbInventoryGroup" runat="server" AutoPostBack="true" RepeatDirection="Horizontal" />
            </asp:Panel>
        </div>
        <div>
            <asp:Label ID="lb2" runat="server" />
            <asp:CheckBox ID="chkSelectAllInventory" runat="server"
                onclick="var c = document.getElementById('chkSelectAllInventory').checked; var b = document.querySelectorAll('#chkbInventory input'); for (var i = 0; i < b.length; i++) b[i].checked = c;" />
            <asp:Panel ID="pnlInventory" runat="server">
                <asp:CheckBoxList ID="chkbInventory" runat="server" RepeatDirection="Horizontal" />
            </asp:Panel>
        </div>
        <div>
            <asp:Label ID="lb7" runat="server" />
            <asp:DropDownList ID="RdoDocs_DdlDay" runat="server" />
            <asp:DropDownList ID="RdoDocs_DdlMonth" runat="server" />
            <asp:DropDownList ID="RdoDocs_DdlYear" runat="server" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="RdoDocs_DdlDay" Text="*" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="RdoDocs_DdlMonth" Text="*" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="RdoDocs_DdlYear" Text="*" />
            <asp:Label ID="lb8" runat="server" />
            <asp:DropDownList ID="RdoDues_DdlDay" runat="server" />
            <asp:DropDownList ID="RdoDues_DdlMonth" runat="server" />
            <asp:DropDownList ID="RdoDues_DdlYear" runat="server" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator4" runat="server" ControlToValidate="RdoDues_DdlDay" Text="*" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator5" runat="server" ControlToValidate="RdoDues_DdlMonth" Text="*" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator6" runat="server" ControlToValidate="RdoDues_DdlYear" Text="*" />
            <asp:CheckBox ID="chkDisplayShortReport" runat="server" />
        </div>
        <div id="xButton" runat="server">
            <button id="btnSearch" runat="server"></button>
            <button id="btnExportExcel" runat="server"></button>
        </div>
        <asp:Label ID="msgResponse" runat="server" ForeColor="Red" />
        <div id="ResultSearchText" runat="server"></div>
        <asp:Label ID="lblCreateReportDate" runat="server" />
        <div id="responseText" runat="server"></div>
        <asp:Label ID="lblStockCountNote" runat="server" Text="In stock = the previous count + receipts - issues since it; difference = counted - in stock; % = difference / sale (or waste and sale) x 100" />
        <asp:Label ID="lh1" runat="server" Visible="false" />
        <asp:Label ID="lh2" runat="server" Visible="false" />
        <asp:Label ID="lh3" runat="server" Visible="false" />
        <asp:Label ID="lblStockCardHeader" runat="server" Visible="false" Text="Stock card" />
        <asp:Label ID="lblStockCountHeader" runat="server" Visible="false" Text="Stock count" />
        <asp:Label ID="lblStockCountDate" runat="server" Visible="false" Text="Count date" />
        <asp:Label ID="lblInStockAmount" runat="server" Visible="false" Text="In stock" />
        <asp:Label ID="lblCountAmount" runat="server" Visible="false" Text="Counted" />
        <asp:Label ID="lblDiffCountAmount" runat="server" Visible="false" Text="Difference" />
        <asp:Label ID="lblComparePercent" runat="server" Visible="false" Text="% of sale" />
        <asp:Label ID="lblCompareStockAndSalePercent" runat="server" Visible="false" Text="% of stock and sale" />
        <asp:Label ID="lblCompareWasteAndSalePercent" runat="server" Visible="false" Text="% of waste and sale" />
    </form>
</body>
</html>
