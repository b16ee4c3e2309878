<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Schedule.aspx.vb" Inherits="cam.schedule" %>
<html>
<head>
<title>扫瞄执行时间表</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="scheduleInit()">
<form id="Form1" method="post" runat="server">
<h3>扫瞄执行时间表 <asp:Label id="lblComputerName" runat="server" /></h3>
<table cellpadding="3">
  <tr><th align="left" colspan="2">频率</th></tr>
  <tr><td colspan="2">
    <asp:RadioButton id="rdoDaily" runat="server" GroupName="Freq" Text="每天" Checked="True" />
    <asp:RadioButton id="rdoWeekly" runat="server" GroupName="Freq" Text="每星期" /></td></tr>
  <tr><td colspan="2">
    <asp:CheckBox id="chkMon" runat="server" Text="星期一" Checked="True" />
    <asp:CheckBox id="chkTue" runat="server" Text="星期二" Checked="True" />
    <asp:CheckBox id="chkWed" runat="server" Text="星期三" Checked="True" />
    <asp:CheckBox id="chkThur" runat="server" Text="星期四" Checked="True" />
    <asp:CheckBox id="chkFri" runat="server" Text="星期五" Checked="True" />
    <asp:CheckBox id="chkSat" runat="server" Text="星期六" />
    <asp:CheckBox id="chkSun" runat="server" Text="星期日" /></td></tr>
  <tr><th align="left" colspan="2">扫瞄时间 (HH:mm)</th></tr>
  <tr><td><asp:CheckBox id="chkTime1Enabled" runat="server" Text="时间一" Checked="True" /></td>
      <td><asp:TextBox id="txtTime1" runat="server" Text="10:00" Columns="5" />
      <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtTime1" ErrorMessage="时间一未输入" Display="Dynamic" /></td></tr>
  <tr><td><asp:CheckBox id="chkTime2Enabled" runat="server" Text="时间二" Checked="True" /></td>
      <td><asp:TextBox id="txtTime2" runat="server" Text="13:15" Columns="5" />
      <asp:RequiredFieldValidator id="RequiredFieldValidator2" runat="server" ControlToValidate="txtTime2" ErrorMessage="时间二未输入" Display="Dynamic" /></td></tr>
  <tr><th align="left" colspan="2">服务器 (本网站: <asp:Label id="lblServer" runat="server" />:<asp:Label id="lblPort" runat="server" />/<asp:Label id="lblApp" runat="server" />)</th></tr>
  <tr><td>服务器名称</td><td><asp:TextBox id="txtServer" runat="server" />
      <asp:RequiredFieldValidator id="Requiredfieldvalidator3" runat="server" ControlToValidate="txtServer" ErrorMessage="服务器名称未输入" Display="Dynamic" /></td></tr>
  <tr><td>端口</td><td><asp:TextBox id="txtPort" runat="server" Columns="5" />
      <asp:RequiredFieldValidator id="Requiredfieldvalidator4" runat="server" ControlToValidate="txtPort" ErrorMessage="端口未输入" Display="Dynamic" /></td></tr>
  <tr><td>应用程序名称</td><td><asp:TextBox id="txtApp" runat="server" />
      <asp:RequiredFieldValidator id="Requiredfieldvalidator5" runat="server" ControlToValidate="txtApp" ErrorMessage="应用程序名称未输入" Display="Dynamic" /></td></tr>
  <tr><td colspan="2"><input type="button" id="cmdConfig" value="产生 init.config" onclick="scheduleConfig()"></td></tr>
</table>
<p><asp:Label id="lblConnectMsg" runat="server" /></p>
<textarea id="txtConfig" rows="17" cols="40" readonly="readonly" style="display:none"></textarea>
<p>按「产生 init.config」，把产生的内容存为客户端 ValdeNorClient.exe 旁边的 init.config，客户端服务第一次启动时会导入。
<asp:HyperLink id="lnkRef" runat="server" NavigateUrl="HTABuilder.aspx" Text="扫瞄程序 (HTA)" /></p>
</form>
</body>
</html>
