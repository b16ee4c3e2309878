<%@ Page Language="vb" AutoEventWireup="false" Codebehind="FindLog.aspx.vb" Inherits="cam.Computer.FindLog" %>
<html>
<head>
<title>搜寻扫瞄日志</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> &gt; <a href="log.aspx">扫瞄日志</a> &gt; 搜寻日志</p>
<p>搜寻 <input type="text" id="txtFind" onkeydown="if(event.keyCode==13){return compFindLog();}"> <input type="button" value="搜寻" onclick="compFindLog()"></p>
<div style="display:none"><asp:Label id="lblSort" runat="server" Text="LogTime" /><asp:CheckBox id="chkDesc" runat="server" /></div>
<div id="divError" runat="server"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<p>"<asp:Label id="lblFindText" runat="server" />": 发现 <asp:Label id="lblRowCount" runat="server" Text="0" /> 个纪录.
  每页 <asp:DropDownList id="cboPageSize" runat="server" AutoPostBack="True">
    <asp:ListItem Value="10">10</asp:ListItem>
    <asp:ListItem Value="20" Selected="True">20</asp:ListItem>
    <asp:ListItem Value="50">50</asp:ListItem>
    <asp:ListItem Value="100">100</asp:ListItem>
  </asp:DropDownList> 个纪录</p>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" AllowSorting="True" CellPadding="3" Width="100%">
  <HeaderStyle BackColor="#dddddd" Font-Bold="True" />
  <PagerStyle Mode="NumericPages" />
  <Columns>
    <asp:HyperLinkColumn HeaderText="计算机名称" DataTextField="ComputerName" DataNavigateUrlField="ComputerName" DataNavigateUrlFormatString="log.aspx?name={0}" SortExpression="ComputerName" />
    <asp:BoundColumn HeaderText="时间" DataField="LogTime" DataFormatString="{0:yyyy-MM-dd HH:mm}" SortExpression="LogTime" />
    <asp:BoundColumn HeaderText="项目" DataField="Description" SortExpression="Description" />
    <asp:BoundColumn HeaderText="旧值" DataField="OldValue" SortExpression="OldValue" />
    <asp:BoundColumn HeaderText="新值" DataField="NewValue" SortExpression="NewValue" />
  </Columns>
</asp:DataGrid>
</form>
</body>
</html>
