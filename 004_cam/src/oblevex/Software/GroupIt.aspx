<%@ Page Language="vb" AutoEventWireup="false" Codebehind="GroupIt.aspx.vb" Inherits="oblevex.Software.GroupIt" %>
<html>
<head>
<title>软件群组</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../../scripts/cam.js"></script>
</head>
<body onload="catPopupDone(); toggleTR()">
<form id="Form1" method="post" runat="server">
<h3>以所选软件形成软件群组</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2" width="100%">
  <tr><td nowrap>软件群组</td>
    <td><asp:DropDownList id="cboGroups" runat="server" DataTextField="GroupName" DataValueField="GroupID" /></td></tr>
  <tr id="trGroupName"><td nowrap>新群组名称</td><td><asp:TextBox id="txtGroupName" runat="server" MaxLength="50" /></td></tr>
  <tr id="trGroupApproved"><td></td><td><asp:CheckBox id="chkApproved" runat="server" Text="允许使用 (授权)" /></td></tr>
  <tr id="trGroupCAL"><td nowrap>许可证数量</td><td><asp:TextBox id="txtCAL" runat="server" MaxLength="5">0</asp:TextBox></td></tr>
  <tr><td></td>
    <td><asp:Button id="cmdSave" runat="server" Text="贮存" /> <input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
<span style="display:none">
  <asp:Label id="lblID" runat="server" />
  <asp:CheckBox id="chkClose" runat="server" />
</span>
</form>
</body>
</html>
