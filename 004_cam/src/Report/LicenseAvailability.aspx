<%@ Page Language="vb" AutoEventWireup="false" Codebehind="LicenseAvailability.aspx.vb" Inherits="cam.Report.LicenseAvailability" %>
<html>
<head>
<title>软件许可证使用情况</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
<script>
// The computers with the software (or a program of the group) installed.
function read(id) { reportOpen('../Computer/search.aspx' + reportQuery(['SoftwareID', id])); }
function readByGroup(id) { reportOpen('../Computer/search.aspx' + reportQuery(['GroupID', id])); }
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> | <a href="Home.aspx">报表</a> |
  <asp:HyperLink id="lnkExport" runat="server" NavigateUrl="javascript:window.print()">打印</asp:HyperLink></p>
<h3>软件许可证使用情况</h3>
<p>只列出已认可并有许可证的软件；** 为软件组。</p>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="SoftwareID" AllowSorting="True"
    CellPadding="3" BorderWidth="1" GridLines="Both">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
  <Columns>
    <asp:HyperLinkColumn HeaderText="软件名称" SortExpression="Description" DataTextField="Description"
        DataNavigateUrlField="SoftwareID" DataNavigateUrlFormatString="javascript:read({0})" />
    <asp:BoundColumn DataField="Version" HeaderText="版本" SortExpression="Version" />
    <asp:BoundColumn DataField="CAL" HeaderText="许可证数量" SortExpression="CAL" ItemStyle-HorizontalAlign="Right" />
    <asp:HyperLinkColumn HeaderText="已安装" SortExpression="Installed" DataTextField="Installed" ItemStyle-HorizontalAlign="Right"
        DataNavigateUrlField="SoftwareID" DataNavigateUrlFormatString="javascript:read({0})" />
    <asp:BoundColumn DataField="Available" HeaderText="可用" SortExpression="Available" ItemStyle-HorizontalAlign="Right" />
  </Columns>
</asp:DataGrid>
<span style="display:none"><asp:Label id="lblSort" runat="server">Description</asp:Label></span>
</form>
</body>
</html>
