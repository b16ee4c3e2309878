<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Tasks.aspx.vb" Inherits="cam.Tasks" %>
<html>
<head>
<title>权限</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> &gt; 权限</p>
<h3>权限</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="4"><tr valign="top"><td>
<asp:DataGrid id="dgTasks" runat="server" AutoGenerateColumns="False" DataKeyField="TaskID" CellPadding="3" BorderWidth="1">
  <HeaderStyle BackColor="#DDDDDD" Font-Bold="True" />
  <SelectedItemStyle BackColor="#FFFFCC" Font-Bold="True" />
  <Columns>
    <asp:BoundColumn HeaderText="权限组" DataField="GroupName" />
    <asp:ButtonColumn HeaderText="权限" DataTextField="TaskName" CommandName="Select" ButtonType="LinkButton" />
  </Columns>
</asp:DataGrid>
</td><td>
<table id="tblAction" runat="server" cellpadding="2">
  <tr><td>
    <a href="#" onclick="var id = document.getElementById('lblTaskID').innerHTML; if (id == '') { alert('请先选择权限'); return false; } return openPopup('TaskAddRoles.aspx?TaskID=' + id, 420, 500)">授权予其他职务</a> |
    <asp:LinkButton id="cmdDelete" runat="server" Text="解除所选职务的权限" OnClientClick="return checkDelete('dgItems', '解除')" />
  </td></tr>
</table>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="RoleID" CellPadding="3" BorderWidth="1">
  <HeaderStyle BackColor="#DDDDDD" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn>
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:BoundColumn HeaderText="已授权职务" DataField="RoleName" />
  </Columns>
</asp:DataGrid>
</td></tr></table>
<asp:Label id="lblTaskID" runat="server" style="display:none" />
<asp:CheckBox id="chkReload" runat="server" style="display:none" />
</form>
</body>
</html>
