<%@ Page Language="vb" AutoEventWireup="false" Codebehind="default.aspx.vb" Inherits="cam.Login" %>
<html>
<head>
<title>ValdeNor</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3>ValdeNor</h3>
<asp:Panel id="pnlLogin" runat="server">
  <table>
    <tr><td>用户名称</td><td><asp:TextBox id="txtUserName" runat="server" /></td></tr>
    <tr><td>密码</td><td><asp:TextBox id="txtPassword" runat="server" TextMode="Password" /></td></tr>
    <tr><td></td><td><asp:Button id="cmdLogin" runat="server" Text="登入" /></td></tr>
  </table>
  <asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" />
</asp:Panel>
<asp:Panel id="pnlMenu" runat="server">
  <p><asp:Label id="lblUser" runat="server" /> | <a href="security/setpass.aspx">更改密码</a> | <a href="default.aspx?logout=1">登出</a></p>
  <table cellpadding="4">
    <tr><th align="left">计算机</th><td>
      <a href="Computer/search.aspx">计算机</a> |
      <a href="Computer/console.htm">控制台</a> |
      <a href="Computer/log.aspx">扫瞄日志</a> |
      <a href="Computer/FindLog.aspx">搜寻日志</a> |
      <a href="Computer/status.aspx">计算机状态</a> |
      <a href="ImportFile.aspx">导入扫瞄档案</a></td></tr>
    <tr><th align="left">软件</th><td>
      <a href="Software/Search.aspx">软件</a> |
      <a href="oblevex/Software/GroupSearch.aspx">软件组</a></td></tr>
    <tr><th align="left">资料</th><td>
      <a href="Departments/Search.aspx">部门</a> |
      <a href="MachineTypes/Search.aspx">计算机类型</a> |
      <a href="Peripherals/Search.aspx">外设</a> |
      <a href="Peripherals/brands.aspx">外设品牌</a> |
      <a href="Peripherals/cats.aspx">外设种类</a> |
      <a href="Sites/Edit.aspx">地点</a></td></tr>
    <tr><th align="left">服务中心</th><td>
      <a href="oblevex/HelpDesk/Job.aspx">服务记录</a> |
      <a href="oblevex/HelpDesk/Problems.aspx">疑难问题</a> |
      <a href="oblevex/HelpDesk/Solutions.aspx">解决方案</a> |
      <a href="oblevex/HelpDesk/si.aspx">服务供货商</a> |
      <a href="oblevex/HelpDesk/status.aspx">服务记录状态</a></td></tr>
    <tr><th align="left">报表</th><td><a href="Report/Home.aspx">报表</a></td></tr>
    <tr><th align="left">保安</th><td>
      <a href="security/Users.aspx">用户</a> |
      <a href="security/roles.aspx">职务</a> |
      <a href="security/Tasks.aspx">权限</a></td></tr>
    <tr><th align="left">系统</th><td>
      <a href="config/default.aspx">系统设定</a> |
      <a href="config/Config.aspx">电邮设定</a> |
      <a href="config/Licenses.aspx">用户证</a> |
      <a href="FendaVia/Log.aspx">系统日志</a> |
      <a href="scanner/HTABuilder.aspx">扫瞄程序</a> |
      <a href="scanner/schedule.aspx">执行时间表</a></td></tr>
  </table>
</asp:Panel>
</form>
</body>
</html>
