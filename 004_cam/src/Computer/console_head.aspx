<%@ Page Language="vb" AutoEventWireup="false" Codebehind="console_head.aspx.vb" Inherits="cam.Computer.console_head" %>
<html>
<head>
<title>控制台</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<b>计算机控制台</b> | <a href="../default.aspx" target="_top">主页</a> | <a href="search.aspx" target="_top">计算机列表</a>
</body>
</html>
