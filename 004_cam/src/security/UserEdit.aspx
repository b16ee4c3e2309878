<%@ Page Language="vb" AutoEventWireup="false" Codebehind="UserEdit.aspx.vb" Inherits="cam.UserEdit" %>
<html>
<head>
<title>用户</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="popupDone()">
<form id="Form1" method="post" runat="server">
<h3>用户</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2" width="100%">
  <tr><td width="30%">姓名</td><td><asp:TextBox id="txtName" runat="server" MaxLength="50" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtName" ErrorMessage="请输入姓名" Display="Dynamic" /></td></tr>
  <tr><td>登入名称</td><td><asp:TextBox id="txtLoginName" runat="server" MaxLength="50" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator2" runat="server" ControlToValidate="txtLoginName" ErrorMessage="请输入登入名称" Display="Dynamic" /></td></tr>
  <tr><td>电话</td><td><asp:TextBox id="txtPhone" runat="server" MaxLength="50" /></td></tr>
  <tr><td>电邮</td><td><asp:TextBox id="txtEmail" runat="server" MaxLength="50" /></td></tr>
  <tr id="trPassword" runat="server"><td>密码</td><td><asp:TextBox id="txtPassword" runat="server" TextMode="Password" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator3" runat="server" ControlToValidate="txtPassword" ErrorMessage="请输入密码" Display="Dynamic" /></td></tr>
  <tr id="trPassword2" runat="server"><td>确认密码</td><td><asp:TextBox id="txtPassword2" runat="server" TextMode="Password" />
    <asp:CompareValidator id="CompareValidator1" runat="server" ControlToValidate="txtPassword2" ControlToCompare="txtPassword" ErrorMessage="确认密码不符" Display="Dynamic" /></td></tr>
  <tr id="trExpired" runat="server" visible="false"><td>无效</td><td><asp:CheckBox id="chkExpired" runat="server" Text="帐户无效" /></td></tr>
  <tr><td></td><td><asp:Button id="cmdSave" runat="server" Text="储存" /> <input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
<div style="display:none">
  <asp:Label id="lblUserID" runat="server" Text="0" />
  <asp:Label id="lblName" runat="server" />
  <asp:Label id="lblLoginName" runat="server" />
  <asp:Label id="lblPhone" runat="server" />
  <asp:Label id="lblEmail" runat="server" />
  <asp:CheckBox id="chkExpiredOld" runat="server" />
  <asp:CheckBox id="chkClose" runat="server" />
</div>
</form>
</body>
</html>
