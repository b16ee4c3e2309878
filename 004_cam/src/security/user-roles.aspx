<%@ Page Language="vb" AutoEventWireup="false" Codebehind="user-roles.aspx.vb" Inherits="cam.UserRoles" %>
<html>
<head>
<title>用户职务</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> &gt; <a href="Users.aspx">用户</a> &gt; 用户职务</p>
<h3>用户 '<asp:Label id="lblUserName" runat="server" />' 的职务</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<p>
  <asp:Button id="cmdAddRoles" runat="server" Text="新增职务" />
  <asp:Button id="cmdDelete" runat="server" Text="解除所选职务" />
  <asp:Button id="cmdSave" runat="server" Text="加入所选职务" />
</p>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="RoleID" CellPadding="3" BorderWidth="1">
  <HeaderStyle BackColor="#DDDDDD" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn>
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:BoundColumn HeaderText="职务" DataField="RoleName" />
  </Columns>
</asp:DataGrid>
<div style="display:none">
  <asp:Label id="lblUserID" runat="server" />
  <asp:CheckBox id="chkReload" runat="server" />
  <asp:CheckBox id="chkGoUserRole" runat="server" />
</div>
</form>
</body>
</html>
