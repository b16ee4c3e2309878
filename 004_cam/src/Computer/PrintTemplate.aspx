<%@ Page Language="vb" AutoEventWireup="false" Codebehind="PrintTemplate.aspx.vb" Inherits="cam.Computer.PrintTemplate" %>
<html>
<head>
<title>计算机记录</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style media="print">.noprint { display:none }</style>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p class="noprint"><input type="button" value="列印" onclick="window.print()"> <input type="button" value="关闭" onclick="window.close()"></p>
<div style="display:none"><asp:Label id="lblComputerID" runat="server" Text="0" /></div>
<div id="divError" runat="server"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<h2><asp:Label id="Label1" runat="server">计算机记录</asp:Label> <asp:Label id="lblComputerName" runat="server" /></h2>
<table cellpadding="3" border="1" style="border-collapse:collapse" width="100%">
  <tr><td>计算机类型</td><td><asp:Label id="lblMachineType" runat="server" /></td><td>状态</td><td><asp:Label id="lblStatus" runat="server" /></td></tr>
  <tr><td>部门</td><td><asp:Label id="lblDeptName" runat="server" /></td><td>地点</td><td><asp:Label id="lblSite" runat="server" /></td></tr>
  <tr><td>最后登入者</td><td><asp:Label id="lblUserName" runat="server" /></td><td>所有人</td><td><asp:Label id="lblOwner" runat="server" /></td></tr>
  <tr><td>制造商及型号</td><td><asp:Label id="lblMakeModel" runat="server" /></td><td>序号</td><td><asp:Label id="lblSerialNo" runat="server" /></td></tr>
  <tr><td>内存</td><td><asp:Label id="lblMemory" runat="server" /></td><td>IP地址</td><td><asp:Label id="lblIP" runat="server" /></td></tr>
  <tr><td>操作系统</td><td><asp:Label id="lblSystem" runat="server" /></td><td>语言</td><td><asp:Label id="lblLanguage" runat="server" /></td></tr>
  <tr><td>BIOS日期</td><td><asp:Label id="lblBIOSDate" runat="server" /></td><td>BIOS版本</td><td><asp:Label id="lblBIOSVersion" runat="server" /></td></tr>
  <tr><td>资产编号</td><td><asp:Label id="lblAssetNo" runat="server" /></td><td>订货单编号</td><td><asp:Label id="lblPONo" runat="server" /></td></tr>
  <tr><td>锁售商</td><td><asp:Label id="lblVendor" runat="server" /></td><td>发票编号</td><td><asp:Label id="lblInvoiceNo" runat="server" /></td></tr>
  <tr><td>发票日期</td><td><asp:Label id="lblPurchaseDate" runat="server" /></td><td>服务供货商</td><td><asp:Label id="lblMAVendor" runat="server" /></td></tr>
  <tr><td>保修合约开始日期</td><td><asp:Label id="lblMAStart" runat="server" /></td><td>保修合约终止日期</td><td><asp:Label id="lblMAExpiry" runat="server" /></td></tr>
  <tr><td>保修合约编号</td><td><asp:Label id="lblMANo" runat="server" /></td><td>最後扫瞄</td><td><asp:Label id="lblLastScan" runat="server" /></td></tr>
  <tr><td>收信人</td><td><asp:Label id="lblMailTo" runat="server" /></td><td>副本</td><td><asp:Label id="lblCc" runat="server" /></td></tr>
  <tr><td>备注</td><td colspan="3"><asp:Label id="lblRemark" runat="server" /></td></tr>
</table>
<h3>处理器</h3>
<asp:DataList id="dlCPUs" runat="server"><ItemTemplate><%# DataBinder.Eval(Container.DataItem, "Description") %></ItemTemplate></asp:DataList>
<h3>网络卡</h3>
<asp:DataList id="dsNIC" runat="server"><ItemTemplate><%# DataBinder.Eval(Container.DataItem, "NICName") %></ItemTemplate></asp:DataList>
<h3>磁盘驱动器</h3>
<asp:DataGrid id="dgDrives" runat="server" AutoGenerateColumns="False" CellPadding="3">
  <HeaderStyle Font-Bold="True" />
  <Columns>
    <asp:BoundColumn HeaderText="磁盘" DataField="Drive" />
    <asp:BoundColumn HeaderText="类别" DataField="DriveType" />
    <asp:BoundColumn HeaderText="总容量" DataField="TotalSpace" />
    <asp:BoundColumn HeaderText="可用容量" DataField="AvailableSpace" />
  </Columns>
</asp:DataGrid>
<h3>外设</h3>
<asp:DataGrid id="dgPeripherals" runat="server" AutoGenerateColumns="False" CellPadding="3">
  <HeaderStyle Font-Bold="True" />
  <Columns>
    <asp:BoundColumn HeaderText="外设" DataField="Description" />
    <asp:BoundColumn HeaderText="序号" DataField="SerialNo" />
    <asp:BoundColumn HeaderText="资产编号" DataField="AssetNo" />
    <asp:BoundColumn HeaderText="发票编号" DataField="InvoiceNo" />
    <asp:BoundColumn HeaderText="服务供货商" DataField="SIName" />
    <asp:BoundColumn HeaderText="保修合约终止日期" DataField="MAExpiryDate" DataFormatString="{0:yyyy-MM-dd}" />
  </Columns>
</asp:DataGrid>
<h3>软件</h3>
<asp:DataGrid id="dgSoftware" runat="server" AutoGenerateColumns="False" CellPadding="3">
  <HeaderStyle Font-Bold="True" />
  <Columns>
    <asp:BoundColumn HeaderText="软件" DataField="Description" />
    <asp:BoundColumn HeaderText="版本" DataField="Version" />
    <asp:BoundColumn HeaderText="已授权" DataField="Approved" />
  </Columns>
</asp:DataGrid>
<table id="tblFootNote" runat="server" Visible="False" width="100%"><tr><td><asp:Label id="lblSysRemark" runat="server" /></td></tr></table>
</form>
</body>
</html>
