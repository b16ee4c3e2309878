<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Group.aspx.vb" Inherits="cam.Software.GroupEdit" %>
<html>
<head>
<title>软件群组</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="catPopupDone(); toggleCAL()">
<form id="Form1" method="post" runat="server">
<h3>软件群组</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2" width="100%">
  <tr><td nowrap>群组名称</td>
    <td><asp:TextBox id="txtName" runat="server" MaxLength="50" />
      <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtName"
          ErrorMessage="请输入群组名称" Display="Dynamic" /></td></tr>
  <tr><td></td><td><asp:CheckBox id="chkAuthorized" runat="server" Text="允许使用 (授权)" /></td></tr>
  <tr><td nowrap>许可证数量</td>
    <td><asp:TextBox id="txtCAL" runat="server" MaxLength="5">0</asp:TextBox>
      <asp:RequiredFieldValidator id="rfvCAL" runat="server" ControlToValidate="txtCAL"
          ErrorMessage="请输入许可证数量 (0 = 没限制)" Display="Dynamic" />
      <asp:CompareValidator id="CompareValidator1" runat="server" ControlToValidate="txtCAL" Operator="DataTypeCheck"
          Type="Integer" ErrorMessage="许可证数量必须是整数" Display="Dynamic" />
      <asp:RangeValidator id="RangeValidator1" runat="server" ControlToValidate="txtCAL" Type="Integer"
          MinimumValue="0" MaximumValue="32767" ErrorMessage="许可证数量必须是零或正整数" Display="Dynamic" /></td></tr>
  <tr><td></td>
    <td><asp:Button id="cmdSave" runat="server" Text="贮存" /> <input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
<span style="display:none">
  <asp:Label id="lblGroupID" runat="server">0</asp:Label>
  <asp:Label id="lblName" runat="server" />
  <asp:Label id="lblCAL" runat="server" />
  <asp:CheckBox id="chkApproved" runat="server" />
  <asp:CheckBox id="chkClose" runat="server" />
</span>
</form>
</body>
</html>
