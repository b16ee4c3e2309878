<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Edit.aspx.vb" Inherits="cam.Peripherals.Edit" %>
<html>
<head>
<title>外设</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="catPopupDone('txtPeripheralID')">
<form id="Form1" method="post" runat="server">
<h3>外设</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2" width="100%">
  <tr><td nowrap>品牌</td>
    <td><asp:DropDownList id="cboBrands" runat="server" DataTextField="Brand" DataValueField="BrandID" />
      <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="cboBrands"
          ErrorMessage="请选择品牌" Display="Dynamic" /></td>
    <td nowrap><asp:HyperLink id="lnkNewBrand" runat="server" NavigateUrl="javascript:void(openPopup('EditBrand.aspx', 420, 220))">新增品牌</asp:HyperLink></td></tr>
  <tr><td nowrap>内容</td>
    <td><asp:TextBox id="txtDescription" runat="server" MaxLength="255" />
      <asp:RequiredFieldValidator id="RequiredFieldValidator2" runat="server" ControlToValidate="txtDescription"
          ErrorMessage="请输入外设内容" Display="Dynamic" /></td><td></td></tr>
  <tr><td nowrap>种类</td>
    <td><asp:DropDownList id="cboCats" runat="server" DataTextField="Category" DataValueField="CatID" />
      <asp:RequiredFieldValidator id="RequiredFieldValidator3" runat="server" ControlToValidate="cboCats"
          ErrorMessage="请选择种类" Display="Dynamic" /></td>
    <td nowrap><asp:HyperLink id="lnkNewCat" runat="server" NavigateUrl="javascript:void(openPopup('EditCat.aspx', 420, 220))">新增种类</asp:HyperLink></td></tr>
  <tr><td></td>
    <td colspan="2"><asp:Button id="cmdSave" runat="server" Text="贮存" /> <input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
<span style="display:none">
  <asp:TextBox id="txtPeripheralID" runat="server">0</asp:TextBox>
  <asp:TextBox id="txtBrandID" runat="server" />
  <asp:TextBox id="txtCatID" runat="server" />
  <asp:Label id="lblName" runat="server" />
  <asp:CheckBox id="chkClose" runat="server" />
</span>
</form>
</body>
</html>
