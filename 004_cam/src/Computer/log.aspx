<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Log.aspx.vb" Inherits="cam.Computer.Log" %>
<html>
<head>
<title>扫瞄日志</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> &gt; 扫瞄日志</p>
<div style="display:none"><asp:CheckBox id="chkReload" runat="server" /></div>
<div id="divError" runat="server"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2">
  <tr><td>计算机名称</td><td><asp:DropDownList id="cboName" runat="server" DataTextField="ComputerName" DataValueField="ComputerName" /></td></tr>
  <tr><td>由</td><td><asp:DropDownList id="cboFromYear" runat="server" /> 年 <asp:DropDownList id="cboFromMonth" runat="server" /> 月</td></tr>
  <tr><td>至</td><td><asp:DropDownList id="cboToYear" runat="server" /> 年 <asp:DropDownList id="cboToMonth" runat="server" /> 月</td></tr>
  <tr><td></td><td><asp:Button id="cmdFind" runat="server" Text="显示日志" />
    <input type="button" id="cmdClearLog" runat="server" value="清除日志" onclick="openPopup('../FendaVia/ClearLog.aspx?type=0', 460, 360)"></td></tr>
  <tr><td>搜寻所有日志</td><td><asp:TextBox id="txtFind" runat="server" onkeydown="if(event.keyCode==13){return compFindLog();}" />
    <input type="button" value="搜寻" onclick="compFindLog()"></td></tr>
</table>
<table width="100%" cellpadding="4">
  <tr id="trLog" runat="server">
    <td valign="top" width="40%">
      <asp:DataGrid id="dgLog" runat="server" AutoGenerateColumns="False" DataKeyField="LogID" CellPadding="3" Width="100%">
        <HeaderStyle BackColor="#dddddd" Font-Bold="True" />
        <SelectedItemStyle BackColor="#ffffcc" />
        <Columns>
          <asp:ButtonColumn HeaderText="日期" ButtonType="LinkButton" CommandName="Select" DataTextField="LogTime" DataTextFormatString="{0:yyyy-MM-dd}" />
          <asp:BoundColumn HeaderText="时间" DataField="LogTime" DataFormatString="{0:HH:mm:ss}" />
          <asp:BoundColumn HeaderText="执行者" DataField="LogBy" />
          <asp:BoundColumn HeaderText="类别" DataField="Status" />
        </Columns>
      </asp:DataGrid>
    </td>
    <td valign="top">
      <asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" CellPadding="3" Width="100%">
        <HeaderStyle BackColor="#dddddd" Font-Bold="True" />
        <Columns>
          <asp:BoundColumn HeaderText="项目" DataField="Description" />
          <asp:BoundColumn HeaderText="旧值" DataField="OldValue" />
          <asp:BoundColumn HeaderText="新值" DataField="NewValue" />
        </Columns>
      </asp:DataGrid>
    </td>
  </tr>
</table>
</form>
</body>
</html>
