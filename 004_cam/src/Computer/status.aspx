<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" Codebehind="shared.vb" Inherits="cam.Computer.Status" %>
<html>
<head>
<title>计算机状态</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> &gt; 计算机状态</p>
<div style="display:none"><asp:Label id="lblSort" runat="server" Text="Status" /><asp:CheckBox id="chkReload" runat="server" /><asp:CheckBox id="chkDesc" runat="server" /></div>
<table id="tblAction" runat="server" cellpadding="2">
  <tr id="trNew" runat="server"><td><a href="#" onclick="return openPopup('status_edit.aspx', 420, 220);">新增计算机状态</a></td></tr>
  <tr id="trDel" runat="server"><td><asp:LinkButton id="cmdDelete" runat="server">删除计算机状态</asp:LinkButton></td></tr>
</table>
<div id="divError" runat="server"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="StatusID" AllowSorting="True" CellPadding="3">
  <HeaderStyle BackColor="#dddddd" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn>
      <HeaderTemplate><input type="checkbox" id="selectAll" onclick="selectAll(this)"></HeaderTemplate>
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:HyperLinkColumn HeaderText="状态名称" DataTextField="Status" DataNavigateUrlField="StatusID" DataNavigateUrlFormatString="javascript:openPopup('status_edit.aspx?StatusID={0}', 420, 220)" SortExpression="Status" />
    <asp:HyperLinkColumn HeaderText="计算机数量" DataTextField="ComputerCount" DataNavigateUrlField="StatusID" DataNavigateUrlFormatString="search.aspx?StatusID={0}" SortExpression="ComputerCount" />
  </Columns>
</asp:DataGrid>
</form>
</body>
</html>
