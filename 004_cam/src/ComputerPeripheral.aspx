<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ComputerPeripheral.aspx.vb" Inherits="cam.ComputerPeripheral" %>
<html>
<head>
<title>计算机外设</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="scripts/cam.js"></script>
</head>
<body onload="popupDone()">
<form id="Form1" method="post" runat="server">
<h3>计算机外设</h3>
<div style="display:none">
  <asp:Label id="lblComputerID" runat="server" Text="0" /><asp:Label id="lblComputerPeripheralID" runat="server" Text="0" />
  <asp:TextBox id="txtPeripheralID" runat="server" /><asp:CheckBox id="chkClose" runat="server" />
  <asp:Label id="lblPeripheral" runat="server" /><asp:Label id="lblSerialNo" runat="server" /><asp:Label id="lblVendor" runat="server" />
  <asp:Label id="lblInvoiceNo" runat="server" /><asp:Label id="lblPurchaseDate" runat="server" /><asp:Label id="lblAssetNo" runat="server" />
  <asp:Label id="lblPONo" runat="server" />
</div>
<div id="divError" runat="server"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2" width="100%">
  <tr><td width="30%">外设 *</td><td><asp:DropDownList id="cboPeripherals" runat="server" DataTextField="Description" DataValueField="PeripheralID" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator3" runat="server" ControlToValidate="cboPeripherals" ErrorMessage="请选择外设" Display="Dynamic" />
    <asp:HyperLink id="lnkAddPeripherals" runat="server" NavigateUrl="javascript:openPopup('Peripherals/Edit.aspx', 480, 320)">新增外设种类</asp:HyperLink></td></tr>
  <tr><td>序号</td><td><asp:TextBox id="txtSerialNo" runat="server" /></td></tr>
  <tr><td>资产编号</td><td><asp:TextBox id="txtAssetNo" runat="server" /></td></tr>
  <tr><td>锁售商</td><td><asp:TextBox id="txtVendor" runat="server" /></td></tr>
  <tr><td>订货单编号</td><td><asp:TextBox id="txtPO" runat="server" /></td></tr>
  <tr><td>发票编号</td><td><asp:TextBox id="txtInvoiceNo" runat="server" /></td></tr>
  <tr><td>发票日期 (yyyy-mm-dd)</td><td><asp:TextBox id="txtPurchaseDate" runat="server" />
    <asp:CompareValidator id="cpvDate" runat="server" ControlToValidate="txtPurchaseDate" Operator="DataTypeCheck" Type="Date" ErrorMessage="日期格式错误" Display="Dynamic" /></td></tr>
  <tr><td>服务供货商</td><td><asp:DropDownList id="cboMAVendor" runat="server" DataTextField="SIName" DataValueField="SID" /></td></tr>
  <tr><td>保修合约开始日期</td><td><asp:TextBox id="txtMAStart" runat="server" /></td></tr>
  <tr><td>保修合约终止日期</td><td><asp:TextBox id="txtMAExpiry" runat="server" /></td></tr>
  <tr><td>保修合约编号</td><td><asp:TextBox id="txtMANo" runat="server" /></td></tr>
</table>
<p><asp:Button id="cmdSave" runat="server" Text="储存" /> <input type="button" id="cmdClose" runat="server" value="关闭" onclick="window.close()"></p>
</form>
</body>
</html>
