<%@ Page Language="vb" AutoEventWireup="false" Codebehind="AdvanceSearch.aspx.vb" Inherits="cam.Computer.AdvanceSearch" %>
<html>
<head>
<title>进阶搜寻</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3>进阶搜寻计算机</h3>
<div id="divError" runat="server"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2" width="100%">
  <tr><td width="35%">计算机名称</td><td><asp:TextBox id="txtComputerName" runat="server" /></td></tr>
  <tr><td>使用者</td><td><asp:TextBox id="txtUserName" runat="server" /></td></tr>
  <tr><td>部门</td><td><asp:DropDownList id="cboDeptID" runat="server" DataTextField="DeptName" DataValueField="DeptID" /></td></tr>
  <tr><td>地点</td><td><asp:DropDownList id="cboSiteID" runat="server" DataTextField="SiteName" DataValueField="SiteID" /></td></tr>
  <tr><td>计算机类型</td><td><asp:DropDownList id="cboTypeID" runat="server" DataTextField="TypeName" DataValueField="TypeID" /></td></tr>
  <tr><td>状态</td><td><asp:DropDownList id="cboStatus" runat="server" DataTextField="Status" DataValueField="StatusID" /></td></tr>
  <tr><td>IP地址</td><td><asp:TextBox id="txtIP" runat="server" /></td></tr>
  <tr><td>型号</td><td><asp:TextBox id="txtModel" runat="server" /></td></tr>
  <tr><td>操作系统</td><td><asp:TextBox id="txtOS" runat="server" /></td></tr>
  <tr><td>序号</td><td><asp:TextBox id="txtSerialNo" runat="server" /></td></tr>
  <tr><td>资产编号</td><td><asp:TextBox id="txtAssetNo" runat="server" /></td></tr>
  <tr><td>锁售商</td><td><asp:TextBox id="txtVendor" runat="server" /></td></tr>
  <tr><td>发票日期 (或以前)</td><td><asp:TextBox id="txtPODate" runat="server" /></td></tr>
  <tr><td>发票编号</td><td><asp:TextBox id="txtInvoiceNo" runat="server" /></td></tr>
  <tr><td>订货单编号</td><td><asp:TextBox id="txtPO" runat="server" /></td></tr>
  <tr><td>服务供货商</td><td><asp:DropDownList id="cboSI" runat="server" DataTextField="SIName" DataValueField="SID" /></td></tr>
  <tr><td>保修合约终止日期 (或以前)</td><td><asp:TextBox id="txtMAExpiryDate" runat="server" /></td></tr>
  <tr><td>保修合约编号</td><td><asp:TextBox id="txtMANo" runat="server" /></td></tr>
</table>
<p><input type="button" value="搜寻" onclick="compAdvSearch()"> <input type="button" value="关闭" onclick="window.close()"></p>
</form>
</body>
</html>
