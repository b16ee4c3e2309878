<%@ Page Language="vb" AutoEventWireup="false" Codebehind="MAItemStat.aspx.vb" Inherits="cam.Report.MAItemStat" %>
<html>
<head>
<title>保养合约项目</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> | <a href="Home.aspx">报表</a> |
  <asp:HyperLink id="lnkExport" runat="server" NavigateUrl="javascript:window.print()">打印</asp:HyperLink></p>
<h3>保养合约项目</h3>
<table id="tblResult" runat="server" cellpadding="2">
  <tr><td>部门</td><td><asp:DropDownList id="cboDepts" runat="server" AutoPostBack="True" DataTextField="DeptName" DataValueField="DeptID" /></td>
      <td>地点</td><td><asp:DropDownList id="cboSites" runat="server" AutoPostBack="True" DataTextField="SiteName" DataValueField="SiteID" /></td></tr>
  <tr><td>保养商</td><td><asp:DropDownList id="cboSI" runat="server" AutoPostBack="True" DataTextField="SIName" DataValueField="SID" /></td>
      <td>保养合约编号</td><td><asp:DropDownList id="cboMANo" runat="server" AutoPostBack="True" DataTextField="MANo" DataValueField="MANo" /></td></tr>
  <tr><td>保养到期 (或之前)</td><td><asp:TextBox id="txtMAExpiry" runat="server" AutoPostBack="True" /></td>
      <td>订单编号</td><td><asp:TextBox id="txtPONo" runat="server" AutoPostBack="True" /></td></tr>
  <tr><td>发票编号</td><td><asp:TextBox id="txtInvoiceNo" runat="server" /></td>
      <td></td><td><asp:Button id="cmdSearch" runat="server" Text="搜寻" /></td></tr>
</table>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="ComputerID" AllowSorting="True"
    CellPadding="3" BorderWidth="1" GridLines="Both">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" Wrap="False" />
  <Columns>
    <asp:BoundColumn DataField="SIName" HeaderText="保养商" SortExpression="SIName" />
    <asp:BoundColumn DataField="MANo" HeaderText="保养合约编号" SortExpression="MANo" />
    <asp:BoundColumn DataField="MAExpiryDate" HeaderText="保养到期" SortExpression="MAExpiryDate" DataFormatString="{0:yyyy-MM-dd}" />
    <asp:HyperLinkColumn HeaderText="计算机名称" SortExpression="ComputerName" DataTextField="ComputerName"
        DataNavigateUrlField="ComputerID" DataNavigateUrlFormatString="../Computer/computers.aspx?ComputerID={0}" />
    <asp:BoundColumn DataField="DeviceType" HeaderText="类别" SortExpression="DeviceType" />
    <asp:BoundColumn DataField="Model" HeaderText="型号" SortExpression="Model" />
    <asp:BoundColumn DataField="SerialNo" HeaderText="序号" SortExpression="SerialNo" />
    <asp:BoundColumn DataField="DeptName" HeaderText="部门" SortExpression="DeptName" />
    <asp:BoundColumn DataField="SiteName" HeaderText="地点" SortExpression="SiteName" />
  </Columns>
</asp:DataGrid>
<span style="display:none"><asp:Label id="lblSort" runat="server">MAExpiryDate</asp:Label><asp:CheckBox id="chkDesc" runat="server" /></span>
</form>
</body>
</html>
