<%@ Page Language="vb" AutoEventWireup="false" Codebehind="HTABuilder.aspx.vb" Inherits="cam.HTABuilder" %>
<html>
<head>
<title>扫瞄程序 (HTA)</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3>扫瞄程序 (HTA)</h3>
<p>把以下内容存为 scan.hta，在 Windows 计算机上执行即扫瞄该计算机并把结果提交到本网站。
<a href="schedule.aspx">执行时间表</a></p>
<asp:TextBox id="txtResult" runat="server" TextMode="MultiLine" ReadOnly="True" Rows="30" Columns="110" Wrap="False" />
</form>
</body>
</html>
