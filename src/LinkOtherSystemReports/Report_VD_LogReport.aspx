<%@ Page Language="C#" AutoEventWireup="false" Inherits="LinkOtherSystemReports_Report_VD_LogReport" %>
<html>
<head id="Head1" runat="server"><title>Value Design Log</title><link href="../StyleSheet/admin.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="form1" runat="server">
<div id="showPage" runat="server">
<h3><asp:Label ID="lblHeader" runat="server" /></h3>
<table id="tbCondition" runat="server">
<tr><td>Shop</td><td><asp:DropDownList ID="cboShop" runat="server" /></td></tr>
<tr><td>Function</td><td><asp:DropDownList ID="cboFunctionType" runat="server" /></td></tr>
<tr><td><asp:RadioButton ID="optDaily" runat="server" GroupName="optReport" Text="Daily" Checked="true" /></td>
<td><asp:DropDownList ID="cboDailyDay" runat="server" /><asp:DropDownList ID="cboDailyMonth" runat="server" /><asp:DropDownList ID="cboDailyYear" runat="server" /></td></tr>
<tr><td><asp:RadioButton ID="optMonthly" runat="server" GroupName="optReport" Text="Monthly" /></td>
<td><asp:DropDownList ID="cboMonthlyMonth" runat="server" /><asp:DropDownList ID="cboMonthlyYear" runat="server" /></td></tr>
<tr><td><asp:RadioButton ID="optDateRange" runat="server" GroupName="optReport" Text="Date Range" /></td>
<td><asp:DropDownList ID="cboRangeStartDay" runat="server" /><asp:DropDownList ID="cboRangeStartMonth" runat="server" /><asp:DropDownList ID="cboRangeStartYear" runat="server" /> -
<asp:DropDownList ID="cboRangeEndDay" runat="server" /><asp:DropDownList ID="cboRangeEndMonth" runat="server" /><asp:DropDownList ID="cboRangeEndYear" runat="server" /></td></tr>
<tr><td><asp:Label ID="lblSearchCardNo" runat="server" /></td><td><asp:TextBox ID="txtSearchCardNo" runat="server" /></td></tr>
<tr><td></td><td><asp:Button ID="cmdDisplayReport" runat="server" /></td></tr>
</table>
<div id="HeaderResult" runat="server"></div>
<div id="CreateReportDate" runat="server"></div>
<asp:LinkButton ID="cmdExportData" runat="server" />
<div id="ResultData" runat="server"></div>
</div>
<div id="errorMsg" runat="server"></div>
</form>
</body>
</html>
