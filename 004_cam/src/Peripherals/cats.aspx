<%@ Page Language="vb" AutoEventWireup="false" Codebehind="cats.aspx.vb" Inherits="cam.Peripherals.Cats" %>
<html>
<head>
<title>外设种类</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> | <a href="Search.aspx">外设</a> | <a href="brands.aspx">外设品牌</a> | <a href="cats.aspx">外设种类</a></p>
<h3>外设种类</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table id="tblAction" runat="server" cellpadding="2">
  <tr id="trNew" runat="server"><td><a href="#" onclick="return openPopup('EditCat.aspx', 420, 220)">新增种类</a></td></tr>
  <tr id="trDel" runat="server"><td><asp:LinkButton id="cmdDelete" runat="server">删除所选种类</asp:LinkButton></td></tr>
</table>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="CatID" AllowSorting="True"
    CellPadding="3" BorderWidth="1" GridLines="Both">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn HeaderText="选择">
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:HyperLinkColumn HeaderText="种类" SortExpression="Category" DataTextField="Category" DataNavigateUrlField="CatID"
        DataNavigateUrlFormatString="javascript:void(openPopup('EditCat.aspx?CatID={0}', 420, 220))" />
    <asp:HyperLinkColumn HeaderText="外设数量" SortExpression="ItemCount" DataTextField="ItemCount"
        DataNavigateUrlField="CatID" DataNavigateUrlFormatString="Search.aspx?CatID={0}" />
  </Columns>
</asp:DataGrid>
<span style="display:none">
  <asp:Label id="lblSort" runat="server">Category</asp:Label>
  <asp:CheckBox id="chkDesc" runat="server" />
  <asp:CheckBox id="chkReload" runat="server" />
</span>
</form>
</body>
</html>
