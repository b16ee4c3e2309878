<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Log.aspx.vb" Inherits="cam.FendaVia.Log" %>
<html>
<head>
<title>系统日志</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> &gt; 系统日志</p>
<h3>系统日志</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2" width="600">
  <tr><td width="20%">关键字</td><td colspan="3"><asp:TextBox id="txtKeyword" runat="server" /></td></tr>
  <tr><td>类别</td><td><asp:DropDownList id="cboCats" runat="server" DataTextField="CatName" DataValueField="CatID" /></td>
      <td width="20%">用户</td><td><asp:TextBox id="txtUserName" runat="server" /></td></tr>
  <tr><td>由 (yyyy-mm-dd)</td><td><asp:TextBox id="txtFrom" runat="server" MaxLength="10" />
        <asp:HyperLink id="lnkFrom" runat="server" NavigateUrl="#" Text="今天" onclick="document.getElementById('txtFrom').value = camToday(); return false" /></td>
      <td>至</td><td><asp:TextBox id="txtTo" runat="server" MaxLength="10" />
        <asp:HyperLink id="lnkTo" runat="server" NavigateUrl="#" Text="今天" onclick="document.getElementById('txtTo').value = camToday(); return false" /></td></tr>
  <tr><td>每页显示</td><td><asp:DropDownList id="cboPageSize" runat="server">
        <asp:ListItem Value="20">20</asp:ListItem><asp:ListItem Value="50">50</asp:ListItem><asp:ListItem Value="100">100</asp:ListItem><asp:ListItem Value="500">500</asp:ListItem></asp:DropDownList></td>
      <td colspan="2"><asp:Button id="cmdFind" runat="server" Text="搜寻" />
        <input id="cmdClearLog" runat="server" type="button" value="清除日志" onclick="openPopup('ClearLog.aspx?type=1', 420, 340)"></td></tr>
</table>
<br>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" CellPadding="3" BorderWidth="1" Width="100%">
  <HeaderStyle BackColor="#DDDDDD" Font-Bold="True" />
  <PagerStyle Mode="NumericPages" />
  <Columns>
    <asp:BoundColumn HeaderText="日期" DataField="LogDate" DataFormatString="{0:yyyy-MM-dd}" ItemStyle-Wrap="False" />
    <asp:BoundColumn HeaderText="时间" DataField="LogTime" DataFormatString="{0:HH:mm:ss}" />
    <asp:BoundColumn HeaderText="用户" DataField="UserName" />
    <asp:BoundColumn HeaderText="类别" DataField="CatName" ItemStyle-Wrap="False" />
    <asp:BoundColumn HeaderText="详情" DataField="Details" />
  </Columns>
</asp:DataGrid>
<asp:CheckBox id="chkReload" runat="server" style="display:none" />
</form>
</body>
</html>
