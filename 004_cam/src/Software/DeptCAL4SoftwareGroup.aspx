<%@ Page Language="vb" AutoEventWireup="false" Codebehind="DeptCAL4SoftwareGroup.aspx.vb" Inherits="cam.Software.DeptCAL4SoftwareGroup" %>
<html>
<head>
<title>部门软件群组许可证分配</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="catPopupDone()">
<form id="Form1" method="post" runat="server">
<h3>部门软件群组许可证分配</h3>
<table cellpadding="2">
  <tr><td>软件群组</td><td><asp:Label id="lblSoftwareGroup" runat="server" Font-Bold="True" /></td></tr>
  <tr><td>许可证数量</td><td><asp:Label id="lblCAL" runat="server">0</asp:Label></td></tr>
  <tr><td>已分配部门</td><td><asp:Label id="lblAllocated" runat="server">0</asp:Label></td></tr>
</table>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="DeptID"
    CellPadding="3" BorderWidth="1" GridLines="Both">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
  <Columns>
    <asp:BoundColumn HeaderText="部门" DataField="DeptName" />
    <asp:TemplateColumn HeaderText="许可证数量">
      <ItemTemplate>
        <asp:TextBox id="txtCAL" runat="server" Columns="5" Text='<%# DataBinder.Eval(Container.DataItem, "CAL") %>' />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:BoundColumn DataField="OrgCAL" Visible="False" />
    <asp:BoundColumn HeaderText="已安装" DataField="Installed" />
  </Columns>
</asp:DataGrid>
<p><asp:Button id="cmdSave" runat="server" Text="贮存" /> <input type="button" value="关闭" onclick="window.close()"></p>
<span style="display:none">
  <asp:Label id="lblID" runat="server" />
  <asp:CheckBox id="chkClose" runat="server" />
</span>
</form>
</body>
</html>
