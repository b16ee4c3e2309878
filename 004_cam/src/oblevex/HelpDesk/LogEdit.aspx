<%@ Page Language="vb" AutoEventWireup="false" Codebehind="LogEdit.aspx.vb" Inherits="cam.HelpDesk.LogEdit" %>
<html>
<head>
<title>工作记录</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../../scripts/cam.js"></script>
</head>
<body onload="popupDone()">
<form id="Form1" method="post" runat="server">
<h3>工作记录</h3>
<div id="divError" runat="server" visible="false" style="color:red"><asp:Label id="lblErrorMsg" runat="server" /></div>
<table cellpadding="3" width="100%">
  <tr><td width="110"><asp:Label id="lblDate" runat="server" Text="日期" /></td><td>
    <asp:TextBox id="txtDate" runat="server" />
    <asp:RequiredFieldValidator id="rfvDate" runat="server" ControlToValidate="txtDate" Display="Dynamic" ErrorMessage="日期未输入" /></td></tr>
  <tr><td>状态 <asp:HyperLink id="lnkNew" runat="server" Text="新增" NavigateUrl="javascript:void(openPopup('statusedit.aspx', 420, 220))" /></td><td>
    <asp:DropDownList id="cboStatus" runat="server" DataValueField="StatusID" DataTextField="Status" /></td></tr>
  <tr><td>开始时间</td><td><asp:DropDownList id="cboFromHour" runat="server" /> : <asp:DropDownList id="cboFromMinute" runat="server" /></td></tr>
  <tr><td>完成时间</td><td><asp:DropDownList id="cboToHour" runat="server" /> : <asp:DropDownList id="cboToMinute" runat="server" /></td></tr>
  <tr><td>明細</td><td><asp:TextBox id="txtDescription" runat="server" TextMode="MultiLine" Rows="5" /></td></tr>
  <tr><td></td><td><asp:Button id="cmdSave" runat="server" Text="储存" />
    <input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
<div style="display:none">
  <asp:Label id="lblJobID" runat="server" Text="0" /><asp:Label id="lblLogID" runat="server" Text="0" />
  <asp:CheckBox id="chkClose" runat="server" /><asp:TextBox id="txtStatusID" runat="server" />
  <asp:Label id="lblStatus" runat="server" /><asp:Label id="lblDescription" runat="server" />
  <asp:Label id="lblStart" runat="server" /><asp:Label id="lblEnd" runat="server" />
</div>
</form>
</body>
</html>
