<%@ Page Language="vb" AutoEventWireup="false" Codebehind="AddSolution.aspx.vb" Inherits="oblevex.HelpDesk.AddSolution" %>
<html>
<head>
<title>新增解决方案</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../../scripts/cam.js"></script>
</head>
<body onload="popupDone()">
<form id="Form1" method="post" runat="server">
<h3>新增解决方案至服务记录</h3>
<div id="divError" runat="server" visible="false" style="color:red"><asp:Label id="lblErrorMsg" runat="server" /></div>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="SubCatID" CellPadding="3" Width="100%">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn ItemStyle-Width="24">
      <HeaderTemplate><input type="checkbox" id="selectAll1" onclick="selectAll(this)"></HeaderTemplate>
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" onclick="setTDColor(this, 'selectAll1')" />
      </ItemTemplate></asp:TemplateColumn>
    <asp:BoundColumn HeaderText="解决方案" DataField="SubCatName" />
  </Columns>
</asp:DataGrid>
<p><asp:Button id="cmdSave" runat="server" Text="新增" /> <input type="button" value="关闭" onclick="window.close()"></p>
<div style="display:none"><asp:Label id="lblJobID" runat="server" Text="0" /><asp:CheckBox id="chkClose" runat="server" /></div>
</form>
</body>
</html>
