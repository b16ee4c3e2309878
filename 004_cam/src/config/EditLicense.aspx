<%@ Page Language="vb" AutoEventWireup="false" Codebehind="EditLicense.aspx.vb" Inherits="cam.EditLicense" %>
<html>
<head>
<title>新增用户证</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="popupDone()">
<form id="Form1" method="post" runat="server">
<h3>新增用户证</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2" width="100%">
  <tr><td width="30%">用户证号码</td><td><asp:TextBox id="txtLicenseKey" runat="server" MaxLength="32" /></td></tr>
  <tr><td></td><td><asp:Button id="cmdAdd" runat="server" Text="新增" /> <input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
<asp:CheckBox id="chkClose" runat="server" style="display:none" />
</form>
</body>
</html>
