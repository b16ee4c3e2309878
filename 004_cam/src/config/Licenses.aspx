<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Licenses.aspx.vb" Inherits="cam.Licenses" %>
<html>
<head>
<title>用户证</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> &gt; <a href="default.aspx">系统设定</a> &gt; 用户证</p>
<h3>用户证</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<p><a href="EditLicense.aspx" onclick="return openPopup(this.href, 460, 220)">新增用户证</a> |
   <a href="GetLicense.aspx" onclick="return openPopup(this.href, 460, 320)">申请用户证</a></p>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" CellPadding="3" BorderWidth="1">
  <HeaderStyle BackColor="#DDDDDD" Font-Bold="True" />
  <Columns>
    <asp:BoundColumn HeaderText="用户证号码" DataField="Key" />
    <asp:BoundColumn HeaderText="计算机数量" DataField="Qty" ItemStyle-HorizontalAlign="Right" />
  </Columns>
</asp:DataGrid>
<asp:CheckBox id="chkReload" runat="server" style="display:none" />
</form>
</body>
</html>
