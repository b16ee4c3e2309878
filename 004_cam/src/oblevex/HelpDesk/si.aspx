<%@ Page Language="vb" AutoEventWireup="false" Codebehind="si.aspx.vb" Inherits="cam.HelpDesk.SI" %>
<html>
<head>
<title>服务供货商</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3>服务供货商</h3>
<p><a href="../../default.aspx">主页</a></p>
<div id="divError" runat="server" visible="false" style="color:red"><asp:Label id="lblErrorMsg" runat="server" /></div>
<div style="display:none"><asp:CheckBox id="chkReload" runat="server" /><asp:CheckBox id="chkDesc" runat="server" /><asp:Label id="lblSort" runat="server" Text="SIName" /></div>
<table id="tblAction" runat="server" cellpadding="3">
  <tr id="trNew" runat="server"><td><a href="javascript:void(openPopup('SIEdit.aspx', 460, 320))">新增服务供货商</a></td></tr>
  <tr id="trDel" runat="server"><td><asp:LinkButton id="cmdDelete" runat="server" Text="删除所选服务供货商" /></td></tr>
</table>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="SID" AllowSorting="True" CellPadding="3">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn>
      <HeaderTemplate><input type="checkbox" id="selectAllItems" onclick="selectAll(this)"></HeaderTemplate>
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate></asp:TemplateColumn>
    <asp:HyperLinkColumn HeaderText="服务供货商" DataTextField="SIName" SortExpression="SIName" DataNavigateUrlField="SID"
        DataNavigateUrlFormatString="javascript:void(openPopup('SIEdit.aspx?SID={0}', 460, 320))" />
      <asp:BoundColumn HeaderText="联络人" DataField="Contact" SortExpression="Contact" />
      <asp:BoundColumn HeaderText="电话" DataField="Phone" SortExpression="Phone" />
      <asp:BoundColumn HeaderText="电邮" DataField="Email" SortExpression="Email" />
    <asp:HyperLinkColumn HeaderText="服务记录" DataTextField="JobCount" SortExpression="JobCount" DataNavigateUrlField="SID" DataNavigateUrlFormatString="Job.aspx?SI={0}" />
  </Columns>
</asp:DataGrid>
</form>
</body>
</html>
