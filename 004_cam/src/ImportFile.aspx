<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ImportFile.aspx.vb" Inherits="cam.ImportFile" %>
<html>
<head>
<title>导入扫瞄档案</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="Form1" method="post" enctype="multipart/form-data" runat="server">
<h3>导入扫瞄档案</h3>
<p><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></p>
<div id="divImport" runat="server">
  <p>扫瞄档案: <input type="file" id="txtFile" runat="server" size="50">
  <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtFile" ErrorMessage="请选择扫瞄档案" Display="Dynamic" /></p>
  <p><asp:Button id="cmdImport" runat="server" Text="导入" /></p>
  <p>档案格式: [COMPUTER] (computername=, serialno=, machinetype= ...), [CPU], [NIC], [DRIVES], [PERIPHERALS], [SOFTWARE]。</p>
</div>
<div id="divDecision" runat="server" visible="false">
  <table cellpadding="3" border="1" style="border-collapse:collapse">
    <tr><th></th><th>本来的计算机记录</th><th>导入的计算机记录</th></tr>
    <tr><td>计算机名称</td><td><asp:Label id="lblOrgComputerName" runat="server" /></td><td><asp:Label id="lblNewComputerName" runat="server" /></td></tr>
    <tr><td>序号</td><td><asp:Label id="lblOrgSerialNo" runat="server" /></td><td><asp:Label id="lblNewSerialNo" runat="server" /></td></tr>
  </table>
  <asp:Label id="lblOrgComputerID" runat="server" Text="0" style="display:none" />
  <asp:Label id="lblNewComputerID" runat="server" Text="0" style="display:none" />
  <asp:RadioButtonList id="rdoChoice" runat="server">
    <asp:ListItem Value="0" Selected="True">保留两个记录 (导入的计算机已重新命名)</asp:ListItem>
    <asp:ListItem Value="1">以导入的资料更新本来的计算机记录</asp:ListItem>
  </asp:RadioButtonList>
  <asp:Button id="cmdProcess" runat="server" Text="确定" CausesValidation="False" />
</div>
</form>
</body>
</html>
