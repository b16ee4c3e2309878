<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Users.aspx.vb" Inherits="cam.Users" %>
<html>
<head>
<title>用户</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> &gt; 用户</p>
<h3>用户</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table id="tblAction" runat="server" cellpadding="2">
  <tr id="trNew" runat="server"><td><a href="UserEdit.aspx" onclick="return openPopup(this.href, 460, 360)">新增用户</a></td></tr>
  <tr id="trDel" runat="server"><td><asp:LinkButton id="cmdDelete" runat="server" Text="删除所选用户" OnClientClick="return checkDelete('dgItems')" /></td></tr>
</table>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="UserID" CellPadding="3" BorderWidth="1">
  <HeaderStyle BackColor="#DDDDDD" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn>
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:TemplateColumn>
      <ItemTemplate>
        <asp:HyperLink id="lnkEdit" runat="server" Text="编辑" NavigateUrl='<%# "UserEdit.aspx?UserID=" & DataBinder.Eval(Container.DataItem, "UserID") %>' onclick="return openPopup(this.href, 460, 360)" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:HyperLinkColumn HeaderText="姓名" DataTextField="DisplayName" DataNavigateUrlField="UserID" DataNavigateUrlFormatString="user-roles.aspx?id={0}" />
    <asp:BoundColumn HeaderText="登入名称" DataField="UserName" />
    <asp:BoundColumn HeaderText="电邮" DataField="Email" />
    <asp:TemplateColumn HeaderText="职务">
      <ItemTemplate>
        <asp:DataGrid id="dgRoles" runat="server" AutoGenerateColumns="False" ShowHeader="False" BorderWidth="0" DataSource='<%# GetRolesDS(DataBinder.Eval(Container.DataItem, "UserID")) %>'>
          <Columns><asp:BoundColumn DataField="RoleName" /></Columns>
        </asp:DataGrid>
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:BoundColumn HeaderText="状态" DataField="Status" />
    <asp:HyperLinkColumn Text="更改密码" DataNavigateUrlField="UserID" />
  </Columns>
</asp:DataGrid>
<asp:Label id="lblSort" runat="server" Text="DisplayName" style="display:none" />
<asp:CheckBox id="chkReload" runat="server" style="display:none" />
</form>
</body>
</html>
