<%@ Page Language="vb" AutoEventWireup="false" Codebehind="DepartmentalSoftwareStat.aspx.vb" Inherits="cam.Report.DepartmentalSoftwareStat" %>
<html>
<head>
<title>部门软件许可证统计</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style>.header { color: white; font-weight: bold; }</style>
<script src="../scripts/cam.js"></script>
<script>
// The computers of a department (or of every department) with the software, or a program of the group, installed.
function read(id, deptId) { reportOpen('../Computer/search.aspx' + reportQuery(['SoftwareID', id, 'DeptID', deptId, 'DeptCal', 1])); }
function readByGroup(id, deptId) { reportOpen('../Computer/search.aspx' + reportQuery(['GroupID', id, 'DeptID', deptId, 'DeptCal', 1])); }
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> | <a href="Home.aspx">报表</a> |
  <asp:HyperLink id="lnkExport" runat="server" NavigateUrl="javascript:window.print()">打印</asp:HyperLink></p>
<h3>部门软件许可证统计</h3>
<p>只列出有许可证的软件；** 为软件组。</p>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table id="tblResult" runat="server" cellpadding="3" cellspacing="0" border="1" bgcolor="white"></table>
</form>
</body>
</html>
