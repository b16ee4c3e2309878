<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Peripheral_List.aspx.vb" Inherits="cam.Report.PeripheralList" %>
<html>
<head>
<title>外设清单</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> | <a href="Home.aspx">报表</a> |
  <asp:HyperLink id="lnkExport" runat="server" NavigateUrl="javascript:window.print()">打印</asp:HyperLink></p>
<h3>外设清单</h3>
<table cellpadding="2">
  <tr><td>品牌</td><td><asp:DropDownList id="cboBrands" runat="server" AutoPostBack="True" DataTextField="Brand" DataValueField="BrandID" /></td>
      <td>种类</td><td><asp:DropDownList id="cboCats" runat="server" AutoPostBack="True" DataTextField="Category" DataValueField="CatID" /></td></tr>
  <tr><td>部门</td><td><asp:DropDownList id="cboDepts" runat="server" AutoPostBack="True" DataTextField="DeptName" DataValueField="DeptID" /></td>
      <td>地点</td><td><asp:DropDownList id="cboSites" runat="server" AutoPostBack="True" DataTextField="SiteName" DataValueField="SiteID" /></td></tr>
</table>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="PeripheralID" AllowSorting="True"
    CellPadding="3" BorderWidth="1" GridLines="Both">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" Wrap="False" />
  <Columns>
    <asp:BoundColumn DataField="Description" HeaderText="外设" SortExpression="Description" />
    <asp:BoundColumn DataField="SerialNo" HeaderText="序号" SortExpression="SerialNo" />
    <asp:HyperLinkColumn HeaderText="计算机名称" SortExpression="ComputerName" DataTextField="ComputerName"
        DataNavigateUrlField="ComputerID" DataNavigateUrlFormatString="../Computer/computers.aspx?ComputerID={0}" />
    <asp:BoundColumn DataField="TypeName" HeaderText="类型" SortExpression="TypeName" />
    <asp:BoundColumn DataField="UserName" HeaderText="用户" SortExpression="UserName" />
    <asp:BoundColumn DataField="DeptName" HeaderText="部门" SortExpression="DeptName" />
    <asp:BoundColumn DataField="SiteName" HeaderText="地点" SortExpression="SiteName" />
    <asp:BoundColumn DataField="Model" HeaderText="型号" SortExpression="Model" />
    <asp:BoundColumn DataField="OS" HeaderText="操作系统" SortExpression="OS" />
    <asp:BoundColumn DataField="IP" HeaderText="IP" SortExpression="IP" />
    <asp:BoundColumn DataField="Memory" HeaderText="内存" SortExpression="Memory" />
    <asp:BoundColumn DataField="Language" HeaderText="语言" SortExpression="Language" />
  </Columns>
</asp:DataGrid>
<span style="display:none"><asp:Label id="lblSort" runat="server">Description</asp:Label></span>
</form>
</body>
</html>
