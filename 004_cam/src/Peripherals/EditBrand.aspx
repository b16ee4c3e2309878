<%@ Page Language="vb" AutoEventWireup="false" Codebehind="EditBrand.aspx.vb" Inherits="cam.Peripherals.EditBrand" %>
<html>
<head>
<title>外设品牌</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="catPopupDone('txtBrandID')">
<form id="Form1" method="post" runat="server">
<h3>外设品牌</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2" width="100%">
  <tr><td nowrap>品牌名称</td>
    <td><asp:TextBox id="txtName" runat="server" MaxLength="50" />
      <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtName"
          ErrorMessage="请输入品牌名称" Display="Dynamic" /></td></tr>
  <tr><td></td>
    <td><asp:Button id="cmdSave" runat="server" Text="贮存" /> <input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
<span style="display:none">
  <asp:TextBox id="txtBrandID" runat="server">0</asp:TextBox>
  <asp:Label id="lblName" runat="server" />
  <asp:CheckBox id="chkClose" runat="server" />
  <asp:CheckBox id="chkReload" runat="server" />
</span>
</form>
</body>
</html>
