<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ClearLog.aspx.vb" Inherits="cam.FendaVia.ClearLog" %>
<html>
<head>
<title>清除日志</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="popupDone()">
<form id="Form1" method="post" runat="server">
<h3>清除日志</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<p>删除以下日期以前的日志纪录:</p>
<table cellpadding="2">
  <tr><td><input id="rdo0" runat="server" type="radio" name="rdoBefore" checked> 六个月以前</td></tr>
  <tr><td><input id="rdo1" runat="server" type="radio" name="rdoBefore"> 三个月以前</td></tr>
  <tr><td><input id="rdo2" runat="server" type="radio" name="rdoBefore"> 一个月以前</td></tr>
  <tr><td><input id="rdo3" runat="server" type="radio" name="rdoBefore"> 两星期以前</td></tr>
  <tr><td><input id="rdo4" runat="server" type="radio" name="rdoBefore"> 一星期以前</td></tr>
  <tr><td><input id="rdo5" runat="server" type="radio" name="rdoBefore"> 以下日期以前 (yyyy-mm-dd)
    <asp:TextBox id="txtDate" runat="server" MaxLength="10" Width="90" />
    <asp:HyperLink id="lnkTo" runat="server" NavigateUrl="#" Text="今天" onclick="document.getElementById('txtDate').value = camToday(); document.getElementById('rdo5').checked = true; return false" />
    <asp:RequiredFieldValidator id="rfvDate" runat="server" ControlToValidate="txtDate" ErrorMessage="请输入日期" Display="Dynamic" />
    <asp:CompareValidator id="CompareValidator1" runat="server" ControlToValidate="txtDate" Operator="DataTypeCheck" Type="Date" ErrorMessage="日期不正确" Display="Dynamic" /></td></tr>
  <tr><td><asp:Button id="cmdSave" runat="server" Text="删除" /> <input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
<div style="display:none">
  <asp:CheckBox id="chkIsSysLog" runat="server" />
  <asp:CheckBox id="chkClose" runat="server" />
</div>
</form>
</body>
</html>
