<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Edit.aspx.vb" Inherits="cam.Software.Edit" %>
<html>
<head>
<title>软件</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="catPopupDone(); toggleCAL()">
<form id="Form1" method="post" runat="server">
<h3>软件</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2" width="100%">
  <tr><td nowrap>软件名称</td>
    <td><asp:TextBox id="txtName" runat="server" MaxLength="100" />
      <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtName"
          ErrorMessage="请输入软件名称" Display="Dynamic" /></td></tr>
  <tr><td nowrap>版本</td><td><asp:TextBox id="txtVersion" runat="server" MaxLength="100" /></td></tr>
  <tr><td nowrap>软件群组</td>
    <td><asp:DropDownList id="cboGroup" runat="server" DataTextField="GroupName" DataValueField="GroupID" /></td></tr>
  <tr><td></td><td><asp:CheckBox id="chkAuthorized" runat="server" Text="允许使用 (授权)" /></td></tr>
  <tr><td nowrap>许可证数量</td>
    <td><asp:TextBox id="txtCAL" runat="server" MaxLength="5" />
      <asp:RequiredFieldValidator id="RequiredFieldValidator2" runat="server" ControlToValidate="txtCAL"
          ErrorMessage="请输入许可证数量 (0 = 没限制)" Display="Dynamic" />
      <asp:RangeValidator id="RangeValidator1" runat="server" ControlToValidate="txtCAL" Type="Integer"
          MinimumValue="0" MaximumValue="32767" ErrorMessage="许可证数量必须是零或正整数" Display="Dynamic" /></td></tr>
  <tr><td></td><td><asp:CheckBox id="chkShownOnComputer" runat="server" Text="在计算机纪录中显示" /></td></tr>
  <tr><td></td>
    <td><asp:Button id="cmdSave" runat="server" Text="贮存" /> <input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
<span style="display:none">
  <asp:Label id="lblSoftwareID" runat="server">0</asp:Label>
  <asp:Label id="lblName" runat="server" />
  <asp:Label id="lblVersion" runat="server" />
  <asp:Label id="lblCAL" runat="server" />
  <asp:Label id="lblGroup" runat="server" />
  <asp:CheckBox id="chkApproved" runat="server" />
  <asp:CheckBox id="chkClose" runat="server" />
</span>
</form>
</body>
</html>
