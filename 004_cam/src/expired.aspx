<%@ Page Language="vb" AutoEventWireup="false" %>
<html>
<head><title>ValdeNor</title><meta http-equiv="Content-Type" content="text/html; charset=utf-8"></head>
<body>
<h3>ValdeNor</h3>
<p>User account expired</p>
<p><a href="default.aspx?logout=1">登出</a></p>
</body>
</html>
