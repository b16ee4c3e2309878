<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Edit.aspx.vb" Inherits="cam.MachineTypes.Edit" %>
<html>
<head>
<title>计算机类型</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="catPopupDone()">
<form id="Form1" method="post" runat="server">
<h3>计算机类型</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2" width="100%">
  <tr><td nowrap>计算机类型名称</td>
    <td><asp:TextBox id="txtName" runat="server" MaxLength="50" />
      <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtName"
          ErrorMessage="请输入计算机类型名称" Display="Dynamic" /></td></tr>
  <tr><td></td>
    <td><asp:Button id="cmdSave" runat="server" Text="贮存" /> <input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
<span style="display:none">
  <asp:Label id="lblTypeID" runat="server">0</asp:Label>
  <asp:Label id="lblName" runat="server" />
  <asp:CheckBox id="chkClose" runat="server" />
</span>
</form>
</body>
</html>
