<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Search.aspx.vb" Inherits="cam.Peripherals.Search" %>
<html>
<head>
<title>外设</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> | <a href="Search.aspx">外设</a> | <a href="brands.aspx">外设品牌</a> | <a href="cats.aspx">外设种类</a></p>
<h3>外设</h3>
<table cellpadding="2">
  <tr><td><a href="#" onclick="return openPopup('AdvanceSearch.aspx', 420, 240)">搜寻外设</a></td>
    <td>每页</td>
    <td><asp:DropDownList id="cboPageSize" runat="server" AutoPostBack="True">
      <asp:ListItem Value="10">10</asp:ListItem>
      <asp:ListItem Value="20" Selected="True">20</asp:ListItem>
      <asp:ListItem Value="50">50</asp:ListItem>
      <asp:ListItem Value="100">100</asp:ListItem>
    </asp:DropDownList></td></tr>
</table>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2">
  <tr id="trNew" runat="server"><td><a href="#" onclick="return openPopup('Edit.aspx', 460, 260)">新增外设</a></td></tr>
  <tr id="trDel" runat="server"><td><asp:LinkButton id="cmdDelete" runat="server">删除所选外设</asp:LinkButton></td></tr>
</table>
<p><asp:Label id="lblResult" runat="server" /></p>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="PeripheralID" AllowSorting="True"
    PageSize="20" CellPadding="3" BorderWidth="1" GridLines="Both">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
  <PagerStyle Mode="NumericPages" />
  <Columns>
    <asp:TemplateColumn HeaderText="选择">
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:HyperLinkColumn HeaderText="外设" SortExpression="Peripheral" DataTextField="Peripheral" DataNavigateUrlField="PeripheralID"
        DataNavigateUrlFormatString="javascript:void(openPopup('Edit.aspx?PeripheralID={0}', 460, 260))" />
    <asp:HyperLinkColumn HeaderText="计算机数量" SortExpression="ComputerCount" DataTextField="ComputerCount"
        DataNavigateUrlField="PeripheralID" DataNavigateUrlFormatString="../Computer/search.aspx?PeripheralID={0}" />
  </Columns>
</asp:DataGrid>
<span style="display:none">
  <asp:Label id="lblSort" runat="server">Peripheral</asp:Label>
  <asp:CheckBox id="chkDesc" runat="server" />
  <asp:CheckBox id="chkReload" runat="server" />
  <asp:TextBox id="txtBrandID" runat="server" />
  <asp:TextBox id="txtCatID" runat="server" />
  <asp:TextBox id="txtDescription" runat="server" />
</span>
</form>
</body>
</html>
