<%@ Page Language="vb" AutoEventWireup="false" Codebehind="RoleEdit.aspx.vb" Inherits="cam.RoleEdit" %>
<html>
<head>
<title>职务</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="popupDone()">
<form id="Form1" method="post" runat="server">
<h3>职务</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2" width="100%">
  <tr><td width="30%">职务名称</td><td><asp:TextBox id="txtName" runat="server" MaxLength="50" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtName" ErrorMessage="请输入职务名称" Display="Dynamic" /></td></tr>
  <tr><td></td><td><asp:Button id="cmdSave" runat="server" Text="储存" /> <input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
<div style="display:none">
  <asp:Label id="lblRoleID" runat="server" Text="0" />
  <asp:Label id="lblName" runat="server" />
  <asp:CheckBox id="chkClose" runat="server" />
</div>
</form>
</body>
</html>
