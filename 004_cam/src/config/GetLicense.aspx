<%@ Page Language="vb" AutoEventWireup="false" Codebehind="GetLicense.aspx.vb" Inherits="cam.GetLicense" %>
<html>
<head>
<title>申请用户证</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3>申请用户证</h3>
<p>请把以下资料交给供应商，以取得用户证号码。用户证号码可以绑定这台服务器的计算机名称。</p>
<table cellpadding="2" width="100%">
  <tr><td width="30%">公司名称</td><td><asp:TextBox id="s" runat="server" /></td></tr>
  <tr><td>电邮</td><td><asp:TextBox id="e" runat="server" /></td></tr>
  <tr><td>服务器计算机名称</td><td><asp:TextBox id="v" runat="server" ReadOnly="True" /></td></tr>
  <tr><td>所需计算机数量</td><td><asp:TextBox id="r" runat="server" /></td></tr>
  <tr><td></td><td><input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
</form>
</body>
</html>
