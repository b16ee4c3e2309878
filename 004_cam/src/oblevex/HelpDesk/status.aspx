<%@ Page Language="vb" AutoEventWireup="false" Codebehind="status.aspx.vb" Inherits="cam.HelpDesk.Status" %>
<html>
<head>
<title>服务记录状态</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3>服务记录状态</h3>
<p><a href="../../default.aspx">主页</a></p>
<div id="divError" runat="server" visible="false" style="color:red"><asp:Label id="lblErrorMsg" runat="server" /></div>
<div style="display:none"><asp:CheckBox id="chkReload" runat="server" /><asp:CheckBox id="chkDesc" runat="server" /><asp:Label id="lblSort" runat="server" Text="Status" /></div>
<table id="tblAction" runat="server" cellpadding="3">
  <tr id="trNew" runat="server"><td><a href="javascript:void(openPopup('statusedit.aspx', 420, 220))">新增服务记录状态</a></td></tr>
  <tr id="trDel" runat="server"><td><asp:LinkButton id="cmdDelete" runat="server" Text="删除所选服务记录状态" /></td></tr>
</table>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="StatusID" AllowSorting="True" CellPadding="3">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn>
      <HeaderTemplate><input type="checkbox" id="selectAllItems" onclick="selectAll(this)"></HeaderTemplate>
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate></asp:TemplateColumn>
    <asp:HyperLinkColumn HeaderText="服务记录状态" DataTextField="Status" SortExpression="Status" DataNavigateUrlField="StatusID"
        DataNavigateUrlFormatString="javascript:void(openPopup('statusedit.aspx?StatusID={0}', 420, 220))" />
    <asp:HyperLinkColumn HeaderText="服务记录" DataTextField="JobCount" SortExpression="JobCount" DataNavigateUrlField="StatusID" DataNavigateUrlFormatString="Job.aspx?StatusID={0}" />
  </Columns>
</asp:DataGrid>
</form>
</body>
</html>
