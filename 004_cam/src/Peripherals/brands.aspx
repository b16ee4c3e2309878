<%@ Page Language="vb" AutoEventWireup="false" Codebehind="brands.aspx.vb" Inherits="cam.Peripherals.Brands" %>
<html>
<head>
<title>外设品牌</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> | <a href="Search.aspx">外设</a> | <a href="brands.aspx">外设品牌</a> | <a href="cats.aspx">外设种类</a></p>
<h3>外设品牌</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table id="tblAction" runat="server" cellpadding="2">
  <tr id="trNew" runat="server"><td><a href="#" onclick="return openPopup('EditBrand.aspx', 420, 220)">新增品牌</a></td></tr>
  <tr id="trDel" runat="server"><td><asp:LinkButton id="cmdDelete" runat="server">删除所选品牌</asp:LinkButton></td></tr>
</table>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="BrandID" AllowSorting="True"
    CellPadding="3" BorderWidth="1" GridLines="Both">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn HeaderText="选择">
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:HyperLinkColumn HeaderText="品牌" SortExpression="Brand" DataTextField="Brand" DataNavigateUrlField="BrandID"
        DataNavigateUrlFormatString="javascript:void(openPopup('EditBrand.aspx?BrandID={0}', 420, 220))" />
    <asp:HyperLinkColumn HeaderText="外设数量" SortExpression="ItemCount" DataTextField="ItemCount"
        DataNavigateUrlField="BrandID" DataNavigateUrlFormatString="Search.aspx?BrandID={0}" />
  </Columns>
</asp:DataGrid>
<span style="display:none">
  <asp:Label id="lblSort" runat="server">Brand</asp:Label>
  <asp:CheckBox id="chkDesc" runat="server" />
  <asp:CheckBox id="chkReload" runat="server" />
</span>
</form>
</body>
</html>
