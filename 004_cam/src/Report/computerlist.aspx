<%@ Page Language="vb" AutoEventWireup="false" Codebehind="computerlist.aspx.vb" Inherits="cam.Report.ComputerList" %>
<html>
<head>
<title>计算机清单</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> | <a href="Home.aspx">报表</a> |
  <asp:HyperLink id="lnkExport" runat="server" NavigateUrl="javascript:window.print()">打印</asp:HyperLink></p>
<h3>计算机清单</h3>
<table cellpadding="2">
  <tr><td>计算机类型</td><td><asp:DropDownList id="cboMachineType" runat="server" AutoPostBack="True" DataTextField="TypeName" DataValueField="TypeID" /></td>
      <td>状态</td><td><asp:DropDownList id="cboStatus" runat="server" AutoPostBack="True" DataTextField="Status" DataValueField="StatusID" /></td></tr>
  <tr><td>部门</td><td><asp:DropDownList id="cboDepts" runat="server" AutoPostBack="True" DataTextField="DeptName" DataValueField="DeptID" /></td>
      <td>地点</td><td><asp:DropDownList id="cboSites" runat="server" AutoPostBack="True" DataTextField="SiteName" DataValueField="SiteID" /></td></tr>
  <tr><td>最后扫瞄</td><td><asp:DropDownList id="cboLastScan" runat="server" AutoPostBack="True">
        <asp:ListItem Value="0">< 全部 ></asp:ListItem>
        <asp:ListItem Value="1">0 - 7 天</asp:ListItem>
        <asp:ListItem Value="2">8 - 14 天</asp:ListItem>
        <asp:ListItem Value="3">15 - 30 天</asp:ListItem>
        <asp:ListItem Value="4">30 天以上</asp:ListItem>
        <asp:ListItem Value="5">从未扫瞄</asp:ListItem>
      </asp:DropDownList></td><td></td><td></td></tr>
</table>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="ComputerID" AllowSorting="True"
    CellPadding="3" BorderWidth="1" GridLines="Both">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" Wrap="False" />
  <Columns>
    <asp:HyperLinkColumn HeaderText="计算机名称" SortExpression="ComputerName" DataTextField="ComputerName"
        DataNavigateUrlField="ComputerID" DataNavigateUrlFormatString="../Computer/computers.aspx?ComputerID={0}" />
    <asp:BoundColumn DataField="TypeName" HeaderText="类型" SortExpression="TypeName" />
    <asp:BoundColumn DataField="Status" HeaderText="状态" SortExpression="Status" />
    <asp:BoundColumn DataField="DeptName" HeaderText="部门" SortExpression="DeptName" />
    <asp:BoundColumn DataField="SiteName" HeaderText="地点" SortExpression="SiteName" />
    <asp:BoundColumn DataField="UserName" HeaderText="用户" SortExpression="UserName" />
    <asp:BoundColumn DataField="Owner" HeaderText="所有人" SortExpression="Owner" />
    <asp:BoundColumn DataField="Model" HeaderText="型号" SortExpression="Model" />
    <asp:BoundColumn DataField="SerialNo" HeaderText="序号" SortExpression="SerialNo" />
    <asp:BoundColumn DataField="AssetNo" HeaderText="资产编号" SortExpression="AssetNo" />
    <asp:BoundColumn DataField="OS" HeaderText="操作系统" SortExpression="OS" />
    <asp:BoundColumn DataField="Language" HeaderText="语言" SortExpression="Language" />
    <asp:BoundColumn DataField="Memory" HeaderText="内存" SortExpression="Memory" />
    <asp:BoundColumn DataField="CPU" HeaderText="CPU" SortExpression="CPU" />
    <asp:BoundColumn DataField="IP" HeaderText="IP" SortExpression="IP" />
    <asp:TemplateColumn HeaderText="网卡"><ItemTemplate></ItemTemplate></asp:TemplateColumn>
    <asp:BoundColumn DataField="BIOSVersion" HeaderText="BIOS 版本" SortExpression="BIOSVersion" />
    <asp:BoundColumn DataField="BIOSDate" HeaderText="BIOS 日期" SortExpression="BIOSDate" DataFormatString="{0:yyyy-MM-dd}" />
    <asp:BoundColumn DataField="Vendor" HeaderText="供应商" SortExpression="Vendor" />
    <asp:BoundColumn DataField="PurchaseDate" HeaderText="购买日期" SortExpression="PurchaseDate" DataFormatString="{0:yyyy-MM-dd}" />
    <asp:BoundColumn DataField="PONo" HeaderText="订单编号" SortExpression="PONo" />
    <asp:BoundColumn DataField="InvoiceNo" HeaderText="发票编号" SortExpression="InvoiceNo" />
    <asp:BoundColumn DataField="SIName" HeaderText="保养商" SortExpression="SIName" />
    <asp:BoundColumn DataField="MAStartDate" HeaderText="保养开始" SortExpression="MAStartDate" DataFormatString="{0:yyyy-MM-dd}" />
    <asp:BoundColumn DataField="MAExpiryDate" HeaderText="保养到期" SortExpression="MAExpiryDate" DataFormatString="{0:yyyy-MM-dd}" />
    <asp:BoundColumn DataField="MANo" HeaderText="保养合约编号" SortExpression="MANo" />
    <asp:BoundColumn DataField="MailTo" HeaderText="电邮" SortExpression="MailTo" />
    <asp:BoundColumn DataField="Cc" HeaderText="副本" SortExpression="Cc" />
    <asp:BoundColumn DataField="Remarks" HeaderText="备注" SortExpression="Remarks" />
  </Columns>
</asp:DataGrid>
<span style="display:none"><asp:Label id="lblSort" runat="server">ComputerName</asp:Label></span>
</form>
</body>
</html>
