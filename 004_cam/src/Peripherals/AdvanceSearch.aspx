<%@ Page Language="vb" AutoEventWireup="false" Codebehind="AdvanceSearch.aspx.vb" Inherits="cam.Peripherals.AdvanceSearch" %>
<html>
<head>
<title>搜寻外设</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
<script>
// Writes the filter into the peripheral list that opened this page and reloads it.
function peripheralSearch() {
  var o = window.opener;
  if (!o || o.closed || !o.document.getElementById('txtCatID')) { alert('请从外设页面开启搜寻'); return false; }
  var d = o.document;
  d.getElementById('txtBrandID').value = document.getElementById('cboBrandID').value;
  d.getElementById('txtCatID').value = document.getElementById('cboCatID').value;
  d.getElementById('txtDescription').value = document.getElementById('txtDescription').value;
  d.getElementById('chkReload').checked = true;
  d.forms[0].submit();
  window.close();
  return false;
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server" onsubmit="return peripheralSearch()">
<h3>搜寻外设</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2" width="100%">
  <tr><td nowrap>品牌</td><td><asp:DropDownList id="cboBrandID" runat="server" DataTextField="Brand" DataValueField="BrandID" /></td></tr>
  <tr><td nowrap>种类</td><td><asp:DropDownList id="cboCatID" runat="server" DataTextField="Category" DataValueField="CatID" /></td></tr>
  <tr><td nowrap>内容</td><td><asp:TextBox id="txtDescription" runat="server" /></td></tr>
  <tr><td></td>
    <td><input type="button" value="搜寻" onclick="peripheralSearch()"> <input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
</form>
</body>
</html>
