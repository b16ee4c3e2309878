<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Scan.aspx.vb" Inherits="cam.Scan" %>
<html>
<head>
<title>扫瞄计算机</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
<script src="j.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3>扫瞄计算机</h3>
<table cellpadding="3">
  <tr><td>服务器</td><td><asp:Label id="lblServer" runat="server" /></td></tr>
  <tr><td>计算机</td><td><asp:Label id="lblComputer" runat="server" /></td></tr>
</table>
</form>
<!-- scannerInit() (j.js) fills this form from the CAM control and posts it to the scanner page;
     CloseFlag keeps the result window open. -->
<form name="frm" method="post" action="process.aspx">
  <input type="hidden" name="CloseFlag" value="1">
  <input type="hidden" name="Email" value="">
</form>
<p><input type="button" id="cmdScan" value="扫瞄本计算机" onclick="startScan()"></p>
<object id="CAM" codebase="CAM.CAB#version=1,1,0,0" classid="CLSID:C4400748-72D5-4A23-8C9B-4495A3DC0B27" viewastext></object>
</body>
</html>
