<%@ Page Language="vb" AutoEventWireup="false" Codebehind="roles.aspx.vb" Inherits="cam.Roles" %>
<html>
<head>
<title>职务</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> &gt; 职务</p>
<h3>职务</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="4"><tr valign="top"><td>
<table id="tblAction" runat="server" cellpadding="2">
  <tr id="trNew" runat="server"><td><a href="RoleEdit.aspx" onclick="return openPopup(this.href, 400, 220)">新增职务</a></td></tr>
  <tr id="trDel" runat="server"><td><asp:LinkButton id="cmdDelete" runat="server" Text="删除所选职务" OnClientClick="return checkDelete('dgItems')" /></td></tr>
</table>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="RoleID" CellPadding="3" BorderWidth="1">
  <HeaderStyle BackColor="#DDDDDD" Font-Bold="True" />
  <SelectedItemStyle BackColor="#FFFFCC" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn>
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:TemplateColumn>
      <ItemTemplate>
        <asp:HyperLink id="lnkMembers" runat="server" Text="成员" NavigateUrl='<%# "role-members.aspx?id=" & DataBinder.Eval(Container.DataItem, "RoleID") %>' />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:ButtonColumn HeaderText="职务名称" DataTextField="RoleName" CommandName="Select" ButtonType="LinkButton" />
    <asp:TemplateColumn>
      <ItemTemplate>
        <asp:HyperLink id="lnkRename" runat="server" Text="改名" NavigateUrl='<%# "RoleEdit.aspx?RoleID=" & DataBinder.Eval(Container.DataItem, "RoleID") %>' onclick="return openPopup(this.href, 400, 220)" />
      </ItemTemplate>
    </asp:TemplateColumn>
  </Columns>
</asp:DataGrid>
</td><td>
<div id="tblPermission" runat="server">
  <a href="#" onclick="return openPopup('RoleAddTasks.aspx?RoleID=' + document.getElementById('lblRoleID').innerHTML, 520, 600)">授权</a> |
  <asp:LinkButton id="cmdRevoke" runat="server" Text="解除所选权限" OnClientClick="return checkDelete('dgPermissions', '解除')" />
</div>
<asp:DataGrid id="dgPermissions" runat="server" AutoGenerateColumns="False" DataKeyField="TaskID" CellPadding="3" BorderWidth="1">
  <HeaderStyle BackColor="#DDDDDD" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn>
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:BoundColumn HeaderText="权限组" DataField="GroupName" />
    <asp:BoundColumn HeaderText="已授权限" DataField="TaskName" />
  </Columns>
</asp:DataGrid>
</td></tr></table>
<asp:Label id="lblRoleID" runat="server" style="display:none" />
<asp:CheckBox id="chkReload" runat="server" style="display:none" />
</form>
</body>
</html>
