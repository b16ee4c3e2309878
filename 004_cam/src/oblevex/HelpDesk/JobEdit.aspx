<%@ Page Language="vb" AutoEventWireup="false" Codebehind="JobEdit.aspx.vb" Inherits="cam.HelpDesk.JobEdit" %>
<html>
<head>
<title>服务记录</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../../scripts/cam.js"></script>
</head>
<body onload="popupDone()">
<form id="Form1" method="post" runat="server">
<h3><asp:Label id="lblCaption" runat="server" Text="新增服务记录" /></h3>
<div id="divError" runat="server" visible="false" style="color:red"><asp:Label id="lblErrorMsg" runat="server" /></div>
<table cellpadding="3" width="100%">
  <tr><td width="130">计算机名称</td><td>
    <asp:DropDownList id="cboComputer" runat="server" AutoPostBack="True" DataValueField="ComputerID" DataTextField="ComputerName" /></td></tr>
  <tr id="trAccessory" runat="server"><td>外设</td><td>
    <asp:DropDownList id="cboAccessory" runat="server" DataTextField="Accessory" /></td></tr>
  <tr><td>疑难问题 <asp:HyperLink id="lnkAddProblem" runat="server" Text="新增"
      NavigateUrl="javascript:void(openPopup('ProblemSubCatEdit.aspx', 420, 260))" /></td><td>
    <asp:DropDownList id="cboProblem" runat="server" DataValueField="SubCatID" DataTextField="SubCatName" /></td></tr>
  <tr><td>问题明細</td><td><asp:TextBox id="txtDescription" runat="server" TextMode="MultiLine" Rows="4" /></td></tr>
  <tr><td>严重系数</td><td>
    <asp:DropDownList id="cboSeverity" runat="server">
      <asp:ListItem Value="1">1 (最高)</asp:ListItem><asp:ListItem Value="2">2</asp:ListItem><asp:ListItem Value="3">3</asp:ListItem>
      <asp:ListItem Value="4">4</asp:ListItem><asp:ListItem Value="5">5 (最低)</asp:ListItem>
    </asp:DropDownList></td></tr>
  <tr><td>优先系数</td><td>
    <asp:DropDownList id="cboPriority" runat="server">
      <asp:ListItem Value="1">1 (最高)</asp:ListItem><asp:ListItem Value="2">2</asp:ListItem><asp:ListItem Value="3">3</asp:ListItem>
      <asp:ListItem Value="4">4</asp:ListItem><asp:ListItem Value="5">5 (最低)</asp:ListItem>
    </asp:DropDownList></td></tr>
  <tr><td>服务供货商 <asp:HyperLink id="lnkAddSI" runat="server" Text="新增"
      NavigateUrl="javascript:void(openPopup('SIEdit.aspx', 460, 320))" /></td><td>
    <asp:DropDownList id="cboSI" runat="server" DataValueField="SID" DataTextField="SIName" /></td></tr>
  <tr><td>状态 <asp:HyperLink id="lnkAddStatus" runat="server" Text="新增"
      NavigateUrl="javascript:void(openPopup('statusedit.aspx', 420, 220))" /></td><td>
    <asp:DropDownList id="cboStatus" runat="server" DataValueField="StatusID" DataTextField="Status" /></td></tr>
  <tr><td>联络人</td><td><asp:TextBox id="txtContact" runat="server" MaxLength="50" /></td></tr>
  <tr><td>联络人电话</td><td><asp:TextBox id="txtContactPhone" runat="server" MaxLength="20" /></td></tr>
  <tr><td>使用者</td><td><asp:TextBox id="txtUser" runat="server" MaxLength="50" /></td></tr>
  <tr><td>使用者电话</td><td><asp:TextBox id="txtUserPhone" runat="server" MaxLength="20" /></td></tr>
  <tr><td>地址</td><td><asp:TextBox id="txtAddress" runat="server" MaxLength="255" /></td></tr>
  <tr><td>参考编号</td><td><asp:TextBox id="txtRefNo" runat="server" MaxLength="50" /></td></tr>
  <tr><td>负责人</td><td><asp:TextBox id="txtResponsible" runat="server" MaxLength="255" /></td></tr>
  <tr><td>使用者备注</td><td><asp:TextBox id="txtUserNote" runat="server" ReadOnly="True" /></td></tr>
  <tr><td></td><td><asp:CheckBox id="chkSendMail" runat="server" Text="以电邮通知服务供货商" /></td></tr>
  <tr><td></td><td><asp:Button id="cmdSave" runat="server" Text="储存" />
    <input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
<div style="display:none">
  <asp:Label id="lblJobID" runat="server" Text="0" /><asp:Label id="lblSID" runat="server" />
  <asp:CheckBox id="chkClose" runat="server" />
  <asp:TextBox id="txtStatusID" runat="server" /><asp:TextBox id="txtSID" runat="server" /><asp:TextBox id="txtSubCatID" runat="server" />
  <asp:Label id="lblProblem" runat="server" /><asp:Label id="lblDescription" runat="server" /><asp:Label id="lblContact" runat="server" />
  <asp:Label id="lblContactPhone" runat="server" /><asp:Label id="lblUser" runat="server" /><asp:Label id="lblUserPhone" runat="server" />
  <asp:Label id="lblPriority" runat="server" /><asp:Label id="lblSeverity" runat="server" /><asp:Label id="lblSI" runat="server" />
  <asp:Label id="lblStatus" runat="server" /><asp:Label id="lblAddress" runat="server" /><asp:Label id="lblRefNo" runat="server" />
  <asp:Label id="lblResponsible" runat="server" />
</div>
</form>
</body>
</html>
