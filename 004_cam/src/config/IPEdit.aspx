<%@ Page Language="vb" AutoEventWireup="false" Codebehind="IPEdit.aspx.vb" Inherits="cam.IPEdit" %>
<html>
<head>
<title>IP过滤记录</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="popupDone()">
<form id="Form1" method="post" runat="server">
<h3>IP过滤记录</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2">
  <tr><td>IP地址</td>
    <td width="60"><asp:TextBox id="txtIP1" runat="server" MaxLength="3" />
      <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtIP1" ErrorMessage="*" Display="Dynamic" />
      <asp:RangeValidator id="RangeValidator1" runat="server" ControlToValidate="txtIP1" Type="Integer" MinimumValue="0" MaximumValue="255" ErrorMessage="0-255" Display="Dynamic" /></td>
    <td width="60"><asp:TextBox id="txtIP2" runat="server" MaxLength="3" />
      <asp:RequiredFieldValidator id="RequiredFieldValidator2" runat="server" ControlToValidate="txtIP2" ErrorMessage="*" Display="Dynamic" />
      <asp:RangeValidator id="RangeValidator2" runat="server" ControlToValidate="txtIP2" Type="Integer" MinimumValue="0" MaximumValue="255" ErrorMessage="0-255" Display="Dynamic" /></td>
    <td width="60"><asp:TextBox id="txtIP3" runat="server" MaxLength="3" />
      <asp:RequiredFieldValidator id="RequiredFieldValidator3" runat="server" ControlToValidate="txtIP3" ErrorMessage="*" Display="Dynamic" />
      <asp:RangeValidator id="RangeValidator3" runat="server" ControlToValidate="txtIP3" Type="Integer" MinimumValue="0" MaximumValue="255" ErrorMessage="0-255" Display="Dynamic" /></td>
    <td width="60"><asp:TextBox id="txtIP4" runat="server" MaxLength="3" />
      <asp:RequiredFieldValidator id="RequiredFieldValidator4" runat="server" ControlToValidate="txtIP4" ErrorMessage="*" Display="Dynamic" />
      <asp:RangeValidator id="RangeValidator4" runat="server" ControlToValidate="txtIP4" Type="Integer" MinimumValue="0" MaximumValue="255" ErrorMessage="0-255" Display="Dynamic" /></td>
  </tr>
  <tr><td>子网掩码</td>
    <td><asp:DropDownList id="cboMask1" runat="server"><asp:ListItem Value="255">255</asp:ListItem><asp:ListItem Value="254">254</asp:ListItem><asp:ListItem Value="252">252</asp:ListItem><asp:ListItem Value="248">248</asp:ListItem><asp:ListItem Value="240">240</asp:ListItem><asp:ListItem Value="224">224</asp:ListItem><asp:ListItem Value="192">192</asp:ListItem><asp:ListItem Value="128">128</asp:ListItem><asp:ListItem Value="0">0</asp:ListItem></asp:DropDownList></td>
    <td><asp:DropDownList id="cboMask2" runat="server"><asp:ListItem Value="255">255</asp:ListItem><asp:ListItem Value="254">254</asp:ListItem><asp:ListItem Value="252">252</asp:ListItem><asp:ListItem Value="248">248</asp:ListItem><asp:ListItem Value="240">240</asp:ListItem><asp:ListItem Value="224">224</asp:ListItem><asp:ListItem Value="192">192</asp:ListItem><asp:ListItem Value="128">128</asp:ListItem><asp:ListItem Value="0">0</asp:ListItem></asp:DropDownList></td>
    <td><asp:DropDownList id="cboMask3" runat="server"><asp:ListItem Value="255">255</asp:ListItem><asp:ListItem Value="254">254</asp:ListItem><asp:ListItem Value="252">252</asp:ListItem><asp:ListItem Value="248">248</asp:ListItem><asp:ListItem Value="240">240</asp:ListItem><asp:ListItem Value="224">224</asp:ListItem><asp:ListItem Value="192">192</asp:ListItem><asp:ListItem Value="128">128</asp:ListItem><asp:ListItem Value="0">0</asp:ListItem></asp:DropDownList></td>
    <td><asp:DropDownList id="cboMask4" runat="server"><asp:ListItem Value="255">255</asp:ListItem><asp:ListItem Value="254">254</asp:ListItem><asp:ListItem Value="252">252</asp:ListItem><asp:ListItem Value="248">248</asp:ListItem><asp:ListItem Value="240">240</asp:ListItem><asp:ListItem Value="224">224</asp:ListItem><asp:ListItem Value="192">192</asp:ListItem><asp:ListItem Value="128">128</asp:ListItem><asp:ListItem Value="0">0</asp:ListItem></asp:DropDownList></td>
  </tr>
  <tr><td></td><td colspan="4"><asp:Button id="cmdSave" runat="server" Text="储存" /> <input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
<div style="display:none">
  <asp:Label id="lblIP" runat="server" />
  <asp:Label id="lblMask" runat="server" />
  <asp:CheckBox id="chkClose" runat="server" />
</div>
</form>
</body>
</html>
