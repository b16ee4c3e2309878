<%@ Page Language="vb" AutoEventWireup="false" Codebehind="shared.vb" Inherits="cam.Computer.StatusEdit" %>
<html>
<head>
<title>计算机状态</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="popupDone()">
<form id="Form1" method="post" runat="server">
<h3>计算机状态 <asp:Label id="lblName" runat="server" /></h3>
<div style="display:none"><asp:Label id="lblStatusID" runat="server" Text="0" /><asp:CheckBox id="chkClose" runat="server" /></div>
<div id="divError" runat="server"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<p>状态名称 <asp:TextBox id="txtName" runat="server" />
  <asp:RequiredFieldValidator id="rfvName" runat="server" ControlToValidate="txtName" ErrorMessage="请输入状态名称" Display="Dynamic" /></p>
<p><asp:Button id="cmdSave" runat="server" Text="储存" /> <input type="button" value="关闭" onclick="window.close()"></p>
</form>
</body>
</html>
