<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SIEdit.aspx.vb" Inherits="cam.HelpDesk.SIEdit" %>
<html>
<head>
<title>服务供货商</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../../scripts/cam.js"></script>
</head>
<body onload="hdPopupDone('txtSID', 'lblSID')">
<form id="Form1" method="post" runat="server">
<h3>服务供货商</h3>
<div id="divError" runat="server" visible="false" style="color:red"><asp:Label id="lblErrorMsg" runat="server" /></div>
<table cellpadding="3" width="100%">
  <tr><td width="110">服务供货商名称</td><td><asp:TextBox id="txtName" runat="server" MaxLength="255" />
    <asp:RequiredFieldValidator id="rfvName" runat="server" ControlToValidate="txtName" Display="Dynamic" ErrorMessage="服务供货商名称未输入" /></td></tr>
  <tr><td>联络人</td><td><asp:TextBox id="txtContact" runat="server" MaxLength="50" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtContact" Display="Dynamic" ErrorMessage="联络人未输入" /></td></tr>
  <tr><td>电话</td><td><asp:TextBox id="txtPhone" runat="server" MaxLength="20" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator2" runat="server" ControlToValidate="txtPhone" Display="Dynamic" ErrorMessage="电话未输入" /></td></tr>
  <tr><td>电邮</td><td><asp:TextBox id="txtEmail" runat="server" MaxLength="255" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator3" runat="server" ControlToValidate="txtEmail" Display="Dynamic" ErrorMessage="电邮未输入" />
    <asp:RegularExpressionValidator id="RegularExpressionValidator1" runat="server" ControlToValidate="txtEmail" Display="Dynamic"
      ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*" ErrorMessage="电邮格式不正确" /></td></tr>
  <tr><td></td><td><asp:Button id="cmdSave" runat="server" Text="储存" /> <input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
<div style="display:none">
  <asp:Label id="lblSID" runat="server" Text="0" /><asp:CheckBox id="chkClose" runat="server" />
  <asp:Label id="lblName" runat="server" /><asp:Label id="lblContact" runat="server" /><asp:Label id="lblPhone" runat="server" /><asp:Label id="lblEmail" runat="server" />
</div>
</form>
</body>
</html>
