<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Config.aspx.vb" Inherits="cam.EmailConfig" %>
<html>
<head>
<title>电邮设定</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="enableConfig()">
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> &gt; <a href="default.aspx">系统设定</a> &gt; 电邮设定</p>
<h3>电邮设定</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="3" width="700">
  <tr><td width="60%">SMTP 服务器</td><td><asp:TextBox id="txtSMTPServer" runat="server" MaxLength="100" /></td></tr>
  <tr><td>寄件人电邮</td><td><asp:TextBox id="txtReturnEmail" runat="server" MaxLength="100" /></td></tr>
  <tr><td>预设收件人电邮 (以 ; 分隔)</td><td><asp:TextBox id="txtRcpt" runat="server" MaxLength="255" /></td></tr>
  <tr><td>啟动电邮通知</td><td><asp:RadioButtonList id="rbl11" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
    <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr><td>当计算机扫瞄后发出电邮通知</td><td><asp:RadioButtonList id="rbl12" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
    <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr><td>当计算机扫瞄后发现禁止安装的软件，发出电邮通知</td><td><asp:RadioButtonList id="rbl13" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
    <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr><td>当计算机扫瞄后发现计算机配置改变，发出电邮通知</td><td><asp:RadioButtonList id="rbl14" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
    <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr><td>当计算机扫瞄后发现固定式磁盘总容量改变，发出电邮通知</td><td><asp:RadioButtonList id="rbl15" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
    <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr><td>当计算机扫瞄后发现处理器改变，发出电邮通知</td><td><asp:RadioButtonList id="rbl16" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
    <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr><td>当软件许可证数量改变，发出电邮通知</td><td><asp:RadioButtonList id="rbl17" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
    <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr><td>软件允许使用权改变，发出电邮通知</td><td><asp:RadioButtonList id="rbl18" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
    <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr><td>IP过滤设定改变，发出电邮通知</td><td><asp:RadioButtonList id="rbl19" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
    <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr><td>职务成员改变，发出电邮通知</td><td><asp:RadioButtonList id="rbl20" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
    <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr><td>权限改变，发出电邮通知</td><td><asp:RadioButtonList id="rbl21" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
    <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr><td>计算机日志被清除，发出电邮通知</td><td><asp:RadioButtonList id="rbl22" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
    <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr><td>系统日志被清除，发出电邮通知</td><td><asp:RadioButtonList id="rbl23" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
    <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr><td>发现新计算机，发出电邮通知</td><td><asp:RadioButtonList id="rbl24" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
    <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr><td>序号沖突，发出电邮通知</td><td><asp:RadioButtonList id="rbl25" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
    <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr><td>硬磁盘改变，发出电邮通知</td><td><asp:RadioButtonList id="rbl26" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
    <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr><td>硬磁盘分割模式改变，发出电邮通知</td><td><asp:RadioButtonList id="rbl27" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
    <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
</table>
<table id="tblAction" runat="server" cellpadding="3">
  <tr id="trDel" runat="server"><td><asp:LinkButton id="cmdSave" runat="server" Text="储存设定" /></td></tr>
</table>
<asp:CheckBox id="chkReload" runat="server" style="display:none" />
</form>
</body>
</html>
