<%@ Page Language="vb" AutoEventWireup="false" Codebehind="BulkEdit.aspx.vb" Inherits="cam.Computer.BulkEdit" %>
<html>
<head>
<title>集体修改计算机记录</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3>集体修改所选计算机</h3>
<div id="divError" runat="server"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<p>修改 <asp:DropDownList id="cboUpdateWhat" runat="server" AutoPostBack="True">
  <asp:ListItem Value="0">资产资料</asp:ListItem>
  <asp:ListItem Value="1">部门</asp:ListItem>
  <asp:ListItem Value="2">电邮地址</asp:ListItem>
  <asp:ListItem Value="3">保修合约</asp:ListItem>
  <asp:ListItem Value="4">状态</asp:ListItem>
  <asp:ListItem Value="5">地点</asp:ListItem>
  <asp:ListItem Value="6">计算机类型</asp:ListItem>
</asp:DropDownList></p>
<table id="tblAssetInfo" runat="server" cellpadding="2" width="100%">
  <tr><td width="35%">锁售商</td><td><asp:TextBox id="txtVendor" runat="server" /></td></tr>
  <tr><td>发票日期 (yyyy-mm-dd)</td><td><asp:TextBox id="txtPODate" runat="server" /></td></tr>
  <tr><td>订货单编号</td><td><asp:TextBox id="txtPO" runat="server" /></td></tr>
  <tr><td>发票编号</td><td><asp:TextBox id="txtInvoiceNo" runat="server" /></td></tr>
</table>
<table id="tblDept" runat="server" cellpadding="2" width="100%">
  <tr><td width="35%">部门</td><td><asp:DropDownList id="cboDepartment" runat="server" DataTextField="DeptName" DataValueField="DeptID" /></td></tr>
</table>
<table id="tblEmail" runat="server" cellpadding="2" width="100%">
  <tr><td width="35%">收信人</td><td><asp:TextBox id="txtEmail" runat="server" /></td></tr>
  <tr><td>副本</td><td><asp:TextBox id="txtCc" runat="server" /></td></tr>
</table>
<table id="tblMA" runat="server" cellpadding="2" width="100%">
  <tr><td width="35%">服务供货商</td><td><asp:DropDownList id="cboSI" runat="server" DataTextField="SIName" DataValueField="SID" /></td></tr>
  <tr><td>保修合约开始日期</td><td><asp:TextBox id="txtMAStartDate" runat="server" /></td></tr>
  <tr><td>保修合约终止日期</td><td><asp:TextBox id="txtMAExpiryDate" runat="server" /></td></tr>
  <tr><td>保修合约编号</td><td><asp:TextBox id="txtMANo" runat="server" /></td></tr>
</table>
<table id="tblStatus" runat="server" cellpadding="2" width="100%">
  <tr><td width="35%">状态</td><td><asp:DropDownList id="cboStatus" runat="server" DataTextField="Status" DataValueField="StatusID" /></td></tr>
</table>
<table id="tblSite" runat="server" cellpadding="2" width="100%">
  <tr><td width="35%">地点</td><td><asp:DropDownList id="cboSite" runat="server" DataTextField="SiteName" DataValueField="SiteID" /></td></tr>
</table>
<table id="tblType" runat="server" cellpadding="2" width="100%">
  <tr><td width="35%">计算机类型</td><td><asp:DropDownList id="cboType" runat="server" DataTextField="TypeName" DataValueField="TypeID" /></td></tr>
</table>
<div style="display:none"><asp:CheckBox id="chkClose" runat="server" /></div>
<p><asp:Button id="cmdSave" runat="server" Text="储存" /> <input type="button" id="cmdClose" runat="server" value="关闭" onclick="window.close()"></p>
</form>
</body>
</html>
