<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SoftwareStat.aspx.vb" Inherits="cam.Report.SoftwareStat" %>
<html>
<head>
<title>软件统计</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style>.header { color: white; font-weight: bold; }</style>
<script src="../scripts/cam.js"></script>
<script>
// The computers with (or, for the option "not installed", without) the software or a program of the group,
// in one department (-1: none) or one site, or anywhere.
function openComputers(softwareId, groupId, deptId, siteId) {
  var ex = document.getElementById('cboOption').value == '3' ? 1 : '';
  reportOpen('../Computer/search.aspx' + reportQuery(['SoftwareID', softwareId, 'GroupID', groupId, 'DeptID', deptId, 'SiteID', siteId, 'ex', ex]));
}
// Shows what the chosen option counts.
function checkFilter() {
  var hint = document.getElementById('spnExceptionHint');
  if (hint) hint.style.display = document.getElementById('cboOption').value == '3' ? '' : 'none';
}
</script>
</head>
<body onload="checkFilter()">
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> | <a href="Home.aspx">报表</a> |
  <asp:HyperLink id="lnkExport" runat="server" NavigateUrl="javascript:window.print()">打印</asp:HyperLink></p>
<h3>软件统计</h3>
<table cellpadding="2">
  <tr><td>选项</td><td><asp:DropDownList id="cboOption" runat="server" AutoPostBack="True">
        <asp:ListItem Value="0">已安装</asp:ListItem>
        <asp:ListItem Value="1">未认可</asp:ListItem>
        <asp:ListItem Value="2">有许可证</asp:ListItem>
        <asp:ListItem Value="3">未安装</asp:ListItem>
      </asp:DropDownList> <span id="spnExceptionHint" style="display:none">(没有安装该软件的计算机数量)</span></td>
      <td>列</td><td><asp:DropDownList id="cboColumnField" runat="server" AutoPostBack="True">
        <asp:ListItem Value="0">部门</asp:ListItem>
        <asp:ListItem Value="1">地点</asp:ListItem>
        <asp:ListItem Value="2">计算机</asp:ListItem>
      </asp:DropDownList></td></tr>
  <tr><td>部门</td><td><asp:DropDownList id="cboDepts" runat="server" AutoPostBack="True" DataTextField="DeptName" DataValueField="DeptID" /></td>
      <td>地点</td><td><asp:DropDownList id="cboSites" runat="server" AutoPostBack="True" DataTextField="SiteName" DataValueField="SiteID" /></td></tr>
  <tr><td>软件名称</td><td><asp:TextBox id="txtName" runat="server" AutoPostBack="True" /></td><td></td><td></td></tr>
</table>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table id="tblResult" runat="server" cellpadding="3" cellspacing="1" bgcolor="gray"></table>
</form>
</body>
</html>
