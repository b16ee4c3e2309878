<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SolutionSubCatEdit.aspx.vb" Inherits="cam.HelpDesk.SolutionSubCatEdit" %>
<html>
<head>
<title>解决方案</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../../scripts/cam.js"></script>
</head>
<body onload="popupDone()">
<form id="Form1" method="post" runat="server">
<h3>解决方案</h3>
<div id="divError" runat="server" visible="false" style="color:red"><asp:Label id="lblErrorMsg" runat="server" /></div>
<table cellpadding="3" width="100%">
  <tr><td width="90">名称</td><td><asp:TextBox id="txtName" runat="server" MaxLength="255" />
    <asp:RequiredFieldValidator id="rfvName" runat="server" ControlToValidate="txtName" Display="Dynamic" ErrorMessage="名称未输入" /></td></tr>
  <tr><td></td><td><asp:Button id="cmdSave" runat="server" Text="储存" /> <input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
<div style="display:none"><asp:Label id="lblCatID" runat="server" Text="0" /><asp:Label id="lblSubCatID" runat="server" Text="0" /><asp:Label id="lblName" runat="server" /><asp:CheckBox id="chkClose" runat="server" /></div>
</form>
</body>
</html>
