<%@ Page Language="vb" AutoEventWireup="false" Codebehind="PeripheralUsage.aspx.vb" Inherits="cam.Report.PeripheralUsage" %>
<html>
<head>
<title>外设统计</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style>.header { color: white; font-weight: bold; }</style>
<script src="../scripts/cam.js"></script>
<script>
// The computers with the peripheral, in one department (-1: none) or one site, or anywhere.
function openComputers(peripheralId, deptId, siteId) {
  reportOpen('../Computer/search.aspx' + reportQuery(['PeripheralID', peripheralId, 'DeptID', deptId, 'SiteID', siteId]));
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> | <a href="Home.aspx">报表</a> |
  <asp:HyperLink id="lnkExport" runat="server" NavigateUrl="javascript:window.print()">打印</asp:HyperLink></p>
<h3>外设统计</h3>
<table cellpadding="2">
  <tr><td>列</td><td><asp:DropDownList id="cboColumnType" runat="server" AutoPostBack="True">
        <asp:ListItem Value="0">部门</asp:ListItem>
        <asp:ListItem Value="1">地点</asp:ListItem>
        <asp:ListItem Value="2">计算机</asp:ListItem>
      </asp:DropDownList></td><td></td><td></td></tr>
  <tr><td>品牌</td><td><asp:DropDownList id="cboBrands" runat="server" AutoPostBack="True" DataTextField="Brand" DataValueField="BrandID" /></td>
      <td>种类</td><td><asp:DropDownList id="cboCats" runat="server" AutoPostBack="True" DataTextField="Category" DataValueField="CatID" /></td></tr>
  <tr><td>部门</td><td><asp:DropDownList id="cboDepts" runat="server" AutoPostBack="True" DataTextField="DeptName" DataValueField="DeptID" /></td>
      <td>地点</td><td><asp:DropDownList id="cboSites" runat="server" AutoPostBack="True" DataTextField="SiteName" DataValueField="SiteID" /></td></tr>
</table>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table id="tblResult" runat="server" cellpadding="3" cellspacing="1" bgcolor="gray"></table>
</form>
</body>
</html>
