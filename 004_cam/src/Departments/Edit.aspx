<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Edit.aspx.vb" Inherits="cam.Departments.Edit" %>
<html>
<head>
<title>部门</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="catPopupDone()">
<form id="Form1" method="post" runat="server">
<h3>部门</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2" width="100%">
  <tr><td nowrap>部门名称</td>
    <td><asp:TextBox id="txtName" runat="server" MaxLength="100" />
      <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtName"
          ErrorMessage="请输入部门名称" Display="Dynamic" /></td></tr>
  <tr><td></td>
    <td><asp:Button id="cmdSave" runat="server" Text="贮存" />
      <input id="cmdClose" type="button" runat="server" value="关闭" onclick="window.close()"></td></tr>
</table>
<span style="display:none">
  <asp:Label id="lblDeptID" runat="server">0</asp:Label>
  <asp:Label id="lblName" runat="server" />
  <asp:CheckBox id="chkClose" runat="server" />
</span>
</form>
</body>
</html>
