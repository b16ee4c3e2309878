<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Solutions.aspx.vb" Inherits="cam.HelpDesk.Solutions" %>
<html>
<head>
<title>解决方案种类</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3>解决方案种类及解决方案</h3>
<p><a href="../../default.aspx">主页</a></p>
<div id="divError" runat="server" visible="false" style="color:red"><asp:Label id="lblErrorMsg" runat="server" /></div>
<div style="display:none"><asp:CheckBox id="chkReload" runat="server" /><asp:Label id="lblCatID" runat="server" Text="0" /></div>
<table cellpadding="4"><tr valign="top"><td>
  <table id="tblCat" runat="server" cellpadding="3">
    <tr id="trNew" runat="server"><td><a href="javascript:void(openPopup('SolutionCatEdit.aspx', 420, 200))">新增解决方案种类</a></td></tr>
    <tr id="trDel" runat="server"><td><asp:LinkButton id="cmdDelete" runat="server" Text="删除所选解决方案种类" OnClientClick="return checkDelete('dgItems')" /></td></tr>
  </table>
  <asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="CatID" CellPadding="3">
    <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
    <SelectedItemStyle BackColor="#FFFFCC" Font-Bold="True" />
    <Columns>
      <asp:TemplateColumn>
        <HeaderTemplate><input type="checkbox" id="selectAllCats" onclick="selectAll(this)"></HeaderTemplate>
        <ItemTemplate>
          <asp:CheckBox id="chkSelect" runat="server" />
        </ItemTemplate></asp:TemplateColumn>
      <asp:ButtonColumn HeaderText="解决方案种类" DataTextField="CatName" CommandName="Select" ButtonType="LinkButton" />
      <asp:TemplateColumn><ItemTemplate><asp:HyperLink runat="server" Text="编辑" NavigateUrl='<%# "SolutionCatEdit.aspx?CatID=" & Eval("CatID") %>'
        onclick="return openPopup(this.href, 420, 200)" /></ItemTemplate></asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
</td><td>
  <div id="tblSubCat" runat="server">
    <p><a href="javascript:void(hdOpenWithId('SolutionSubCatEdit.aspx?CatID=', 'lblCatID', 420, 220))">新增解决方案</a> |
      <asp:LinkButton id="cmdRevoke" runat="server" Text="删除所选解决方案" OnClientClick="return checkDelete('dgSubCats')" /></p>
    <asp:DataGrid id="dgSubCats" runat="server" AutoGenerateColumns="False" DataKeyField="SubCatID" CellPadding="3">
      <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
      <Columns>
        <asp:TemplateColumn>
          <HeaderTemplate><input type="checkbox" id="selectAll1" onclick="selectAll(this)"></HeaderTemplate>
          <ItemTemplate>
            <asp:CheckBox id="chkSelect" runat="server" />
          </ItemTemplate></asp:TemplateColumn>
        <asp:HyperLinkColumn HeaderText="解决方案" DataTextField="SubCatName" DataNavigateUrlField="SubCatID"
          DataNavigateUrlFormatString="javascript:void(openPopup('SolutionSubCatEdit.aspx?SubCatID={0}', 420, 220))" />
      </Columns>
    </asp:DataGrid>
  </div>
</td></tr></table>
</form>
</body>
</html>
