<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SetPass.vb" Inherits="cam.SetPass" %>
<html>
<head>
<title>更改密码</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="popupDone()">
<form id="Form1" method="post" runat="server">
<h3>更改密码 <asp:Label id="lblUserName" runat="server" /></h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<p id="msgDone" style="display:none">密码已更改。 <a href="../default.aspx">主页</a></p>
<table id="tblData" runat="server" cellpadding="2" width="100%">
  <tr id="trOld" runat="server"><td width="30%">旧密码</td><td><asp:TextBox id="txtOld" runat="server" TextMode="Password" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtOld" ErrorMessage="请输入旧密码" Display="Dynamic" /></td></tr>
  <tr><td width="30%">新密码</td><td><asp:TextBox id="txtNew" runat="server" TextMode="Password" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator2" runat="server" ControlToValidate="txtNew" ErrorMessage="请输入新密码" Display="Dynamic" /></td></tr>
  <tr><td>确认密码</td><td><asp:TextBox id="txtConfirm" runat="server" TextMode="Password" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator3" runat="server" ControlToValidate="txtConfirm" ErrorMessage="请输入确认密码" Display="Dynamic" />
    <asp:CompareValidator id="CompareValidator1" runat="server" ControlToValidate="txtConfirm" ControlToCompare="txtNew" ErrorMessage="确认密码不符" Display="Dynamic" /></td></tr>
  <tr><td></td><td><asp:Button id="cmdOK" runat="server" Text="确定" /></td></tr>
</table>
<div style="display:none">
  <asp:Label id="lblUserID" runat="server" Text="0" />
  <asp:CheckBox id="chkClose" runat="server" />
</div>
<script>
  // Opened from the menu rather than as a popup: say that the password was changed.
  if (document.getElementById('chkClose').checked && !window.opener) document.getElementById('msgDone').style.display = '';
</script>
</form>
</body>
</html>
