<%@ Page Language="vb" AutoEventWireup="false" Codebehind="AdvanceSearch.aspx.vb" Inherits="oblevex.Software.AdvanceSearch" %>
<html>
<head>
<title>进阶搜寻软件</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server" onsubmit="return softwareAdvanceSearch()">
<h3>进阶搜寻软件</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2" width="100%">
  <tr><td nowrap>软件名称</td><td><asp:TextBox id="txtSearch" runat="server" style="width:100%" /></td></tr>
  <tr><td nowrap>软件</td>
    <td><select id="cboOption" style="width:100%">
      <option value="0">-- 全部 --</option>
      <option value="1">软件需要被授权</option>
      <option value="2">软件已被授权</option>
      <option value="3">软件需要购买许可证</option>
      <option value="4">软件已安装</option>
    </select></td></tr>
  <tr><td></td>
    <td><input type="button" value="搜寻" onclick="softwareAdvanceSearch()"> <input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
</form>
</body>
</html>
