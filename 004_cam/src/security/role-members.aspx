<%@ Page Language="vb" AutoEventWireup="false" Codebehind="role-members.aspx.vb" Inherits="cam.RoleMembers" %>
<html>
<head>
<title>职务成员</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> &gt; <a href="roles.aspx">职务</a> &gt; 职务成员</p>
<h3>职务 '<asp:Label id="lblRoleName" runat="server" />' 的成员</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<p>
  <asp:Button id="cmdAddUsers" runat="server" Text="新增成员" />
  <asp:Button id="cmdDelete" runat="server" Text="解除所选成员" />
  <asp:Button id="cmdSave" runat="server" Text="加入所选用户" />
</p>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="UserID" CellPadding="3" BorderWidth="1">
  <HeaderStyle BackColor="#DDDDDD" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn>
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:BoundColumn HeaderText="用户" DataField="DisplayName" />
  </Columns>
</asp:DataGrid>
<div style="display:none">
  <asp:Label id="lblRoleID" runat="server" />
  <asp:CheckBox id="chkReload" runat="server" />
  <asp:CheckBox id="chkGoUserRole" runat="server" />
</div>
</form>
</body>
</html>
