<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Edit.aspx.vb" Inherits="cam.Computer.Edit" %>
<html>
<head>
<title>计算机记录</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="popupDone()">
<form id="Form1" method="post" runat="server">
<h3><asp:Label id="lblCaption" runat="server">新增计算机</asp:Label>
  <asp:HyperLink id="lnkComputerName" runat="server" NavigateUrl="computers.aspx?ComputerID=" Target="_blank" />
  <asp:Label id="lblMachineType" runat="server" /></h3>
<div style="display:none"><asp:Label id="lblComputerID" runat="server" Text="0" /><asp:CheckBox id="chkClose" runat="server" /></div>
<div id="divError" runat="server"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2" width="100%">
  <tr><td width="25%">计算机名称 *</td><td><asp:TextBox id="txtComputerName" runat="server" />
    <asp:RequiredFieldValidator id="rfvComputerName" runat="server" ControlToValidate="txtComputerName" ErrorMessage="请输入计算机名称" Display="Dynamic" /></td></tr>
  <tr><td>计算机类型</td><td><asp:DropDownList id="cboTypeID" runat="server" DataTextField="TypeName" DataValueField="TypeID" /></td></tr>
  <tr><td>状态</td><td><asp:DropDownList id="cboStatus" runat="server" DataTextField="Status" DataValueField="StatusID" /></td></tr>
  <tr><td>部门</td><td><asp:DropDownList id="cboDeptID" runat="server" DataTextField="DeptName" DataValueField="DeptID" /></td></tr>
  <tr><td>地点</td><td><asp:DropDownList id="cboSiteID" runat="server" DataTextField="SiteName" DataValueField="SiteID" /></td></tr>
  <tr><td>最后登入者</td><td><asp:TextBox id="txtUserName" runat="server" /></td></tr>
  <tr><td>所有人</td><td><asp:TextBox id="txtOwner" runat="server" /></td></tr>
  <tr><td>IP地址</td><td><asp:TextBox id="txtIP" runat="server" /></td></tr>
  <tr><td>制造商</td><td><asp:TextBox id="txtMake" runat="server" /></td></tr>
  <tr><td>型号</td><td><asp:TextBox id="txtModel" runat="server" /></td></tr>
  <tr><td>序号</td><td><asp:TextBox id="txtSerialNo" runat="server" /></td></tr>
  <tr><td>内存</td><td><asp:TextBox id="txtMemory" runat="server" /></td></tr>
  <tr><td>操作系统</td><td><asp:TextBox id="txtOS" runat="server" /></td></tr>
  <tr><td>版本</td><td><asp:TextBox id="txtVersion" runat="server" /></td></tr>
  <tr><td>Build</td><td><asp:TextBox id="txtBuild" runat="server" /></td></tr>
  <tr><td>Service Pack</td><td><asp:TextBox id="txtServicePack" runat="server" /></td></tr>
  <tr><td>语言</td><td><asp:TextBox id="txtLanguage" runat="server" /></td></tr>
  <tr><td>BIOS日期 (yyyy-mm-dd)</td><td><asp:TextBox id="txtBIOSDate" runat="server" /></td></tr>
  <tr><td>BIOS版本</td><td><asp:TextBox id="txtBIOSVersion" runat="server" /></td></tr>
  <tr><td>资产编号</td><td><asp:TextBox id="txtAssetNo" runat="server" /></td></tr>
  <tr><td>锁售商</td><td><asp:TextBox id="txtVendor" runat="server" /></td></tr>
  <tr><td>订货单编号</td><td><asp:TextBox id="txtPO" runat="server" /></td></tr>
  <tr><td>发票编号</td><td><asp:TextBox id="txtInvoiceNo" runat="server" /></td></tr>
  <tr><td>发票日期 (yyyy-mm-dd)</td><td><asp:TextBox id="txtPurchaseDate" runat="server" /></td></tr>
  <tr><td>服务供货商</td><td><asp:DropDownList id="cboMAVendor" runat="server" DataTextField="SIName" DataValueField="SID" /></td></tr>
  <tr><td>保修合约开始日期</td><td><asp:TextBox id="txtMAStart" runat="server" /></td></tr>
  <tr><td>保修合约终止日期</td><td><asp:TextBox id="txtMAExpiry" runat="server" /></td></tr>
  <tr><td>保修合约编号</td><td><asp:TextBox id="txtMANo" runat="server" /></td></tr>
  <tr><td>收信人</td><td><asp:TextBox id="txtMailTo" runat="server" /></td></tr>
  <tr><td>副本</td><td><asp:TextBox id="txtCc" runat="server" /></td></tr>
  <tr><td>备注</td><td><asp:TextBox id="txtRemark" runat="server" TextMode="MultiLine" Rows="4" /></td></tr>
</table>
<p><asp:Button id="cmdSave" runat="server" Text="储存" />
  <input type="button" id="cmdClose" runat="server" value="关闭" onclick="window.close()"></p>
</form>
</body>
</html>
