<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Home.aspx.vb" Inherits="cam.Report.Home" %>
<html>
<head>
<title>报表</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a></p>
<h3>报表</h3>
<table cellpadding="4">
  <tr><td><asp:HyperLink id="lnkComputerListImage" runat="server" NavigateUrl="computerlist.aspx">&#9656;</asp:HyperLink></td>
      <td><asp:HyperLink id="lnkComputerList" runat="server" NavigateUrl="computerlist.aspx">计算机清单</asp:HyperLink></td></tr>
  <tr><td><asp:HyperLink id="lnkComputerStatImage" runat="server" NavigateUrl="ComputerStat.aspx">&#9656;</asp:HyperLink></td>
      <td><asp:HyperLink id="lnkComputerStat" runat="server" NavigateUrl="ComputerStat.aspx">计算机统计</asp:HyperLink></td></tr>
  <tr><td><asp:HyperLink id="lnkSoftwareImage" runat="server" NavigateUrl="SoftwareStat.aspx">&#9656;</asp:HyperLink></td>
      <td><asp:HyperLink id="lnkSoftware" runat="server" NavigateUrl="SoftwareStat.aspx">软件统计</asp:HyperLink></td></tr>
  <tr><td><asp:HyperLink id="Hyperlink1" runat="server" NavigateUrl="DepartmentalSoftwareStat.aspx">&#9656;</asp:HyperLink></td>
      <td><asp:HyperLink id="Hyperlink2" runat="server" NavigateUrl="DepartmentalSoftwareStat.aspx">部门软件许可证统计</asp:HyperLink></td></tr>
  <tr><td><asp:HyperLink id="lnkLicenseAvailabilityImage" runat="server" NavigateUrl="LicenseAvailability.aspx">&#9656;</asp:HyperLink></td>
      <td><asp:HyperLink id="lnkLicenseAvailability" runat="server" NavigateUrl="LicenseAvailability.aspx">软件许可证使用情况</asp:HyperLink></td></tr>
  <tr><td><asp:HyperLink id="lnkPeripheralListImage" runat="server" NavigateUrl="Peripheral_List.aspx">&#9656;</asp:HyperLink></td>
      <td><asp:HyperLink id="lnkPeripheralList" runat="server" NavigateUrl="Peripheral_List.aspx">外设清单</asp:HyperLink></td></tr>
  <tr><td><asp:HyperLink id="lblPeripheralsImage" runat="server" NavigateUrl="PeripheralUsage.aspx">&#9656;</asp:HyperLink></td>
      <td><asp:HyperLink id="lblPeripherals" runat="server" NavigateUrl="PeripheralUsage.aspx">外设统计</asp:HyperLink></td></tr>
  <tr><td><asp:HyperLink id="HyperLink3" runat="server" NavigateUrl="MAItemStat.aspx">&#9656;</asp:HyperLink></td>
      <td><asp:HyperLink id="HyperLink4" runat="server" NavigateUrl="MAItemStat.aspx">保养合约项目</asp:HyperLink></td></tr>
  <tr><td><asp:HyperLink id="lnkJobStatImage" runat="server" NavigateUrl="JobStat.aspx">&#9656;</asp:HyperLink></td>
      <td><asp:HyperLink id="lnkJobStat" runat="server" NavigateUrl="JobStat.aspx">服务记录统计</asp:HyperLink></td></tr>
</table>
</form>
</body>
</html>
