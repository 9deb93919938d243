<%@ Page AutoEventWireup="false" CodeBehind="Report_ProductDetailInFlexible.aspx.vb" Inherits="Reports_Report_ProductDetailInFlexible" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><title>Product Detail In Set Report</title></head>
<body>
<form id="form1" runat="server">
<div id="showPage" runat="server">
<h3><asp:Label ID="lblHeader" runat="server" /></h3>
<table id="tbCondition" runat="server">
<tr><td id="tdMasterShop" runat="server"><div id="ShowMasterShop" runat="server"><asp:Panel ID="pnlMasterShop" runat="server">
<asp:CheckBoxList ID="chklMasterShop" runat="server" AutoPostBack="true" RepeatDirection="Horizontal" /></asp:Panel></div></td></tr>
<tr><td id="tdShopInfo" runat="server"><table><tr>
<td id="ShowShopInfoList" runat="server"><asp:CheckBox ID="chkSelectAllShop" runat="server" Text="All Shops" />
<asp:Panel ID="pnlShop" runat="server"><asp:CheckBoxList ID="chklShopInfo" runat="server" RepeatColumns="4" /></asp:Panel></td>
<td id="ShowShopInfoCombo" runat="server"><asp:DropDownList ID="cboShopInfo" runat="server" /></td>
</tr></table></td></tr>
<tr><td>
<asp:RadioButton ID="optDaily" runat="server" GroupName="period" Text="Daily" Checked="true" />
<asp:DropDownList ID="cboDailDay" runat="server" /><asp:DropDownList ID="cboDailyMonth" runat="server" /><asp:DropDownList ID="cboDailyYear" runat="server" /><br />
<asp:RadioButton ID="optMonthly" runat="server" GroupName="period" Text="Monthly" />
<asp:DropDownList ID="cboMonthlyMonth" runat="server" /><asp:DropDownList ID="cboMonthlyYear" runat="server" /><br />
<asp:RadioButton ID="optYearLy" runat="server" GroupName="period" Text="Yearly" />
<asp:DropDownList ID="cboYearlyYear" runat="server" /><br />
<asp:RadioButton ID="optDateRange" runat="server" GroupName="period" Text="Date Range" />
<asp:DropDownList ID="cboRangeStartDay" runat="server" /><asp:DropDownList ID="cboRangeStartMonth" runat="server" /><asp:DropDownList ID="cboRangeStartYear" runat="server" /> -
<asp:DropDownList ID="cboRangeEndDay" runat="server" /><asp:DropDownList ID="cboRangeEndMonth" runat="server" /><asp:DropDownList ID="cboRangeEndYear" runat="server" />
</td></tr>
<tr><td><asp:CheckBox ID="chkDisplayByShop" runat="server" /> <asp:CheckBox ID="chkDisplayBySaleMode" runat="server" />
<asp:Button ID="cmdDisplayReport" runat="server" /></td></tr>
</table>
<div id="HeaderResult" runat="server" />
<div id="CreateReportDate" runat="server" />
<asp:LinkButton ID="cmdExportData" runat="server" />
<div id="ResultData" runat="server" />
</div>
<div id="errorMsg" runat="server" />
</form>
</body>
</html>
