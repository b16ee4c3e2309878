<%@ Page Language="vb" AutoEventWireup="false" Codebehind="TaskAddRoles.aspx.vb" Inherits="cam.TaskAddRoles" %>
<html>
<head>
<title>授权</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="popupDone()">
<form id="Form1" method="post" runat="server">
<h3>授权 '<asp:Label id="lblTask" runat="server" />' 予以下职务</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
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
<p><asp:Button id="cmdSave" runat="server" Text="授权" /> <input type="button" value="关闭" onclick="window.close()"></p>
<div style="display:none">
  <asp:Label id="lblTaskID" runat="server" />
  <asp:CheckBox id="chkClose" runat="server" />
</div>
</form>
</body>
</html>
