<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ComputerStat.aspx.vb" Inherits="cam.Report.ComputerStat" %>
<html>
<head>
<title>计算机统计</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style>.header { color: white; font-weight: bold; }</style>
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> | <a href="Home.aspx">报表</a> |
  <asp:HyperLink id="lnkExport" runat="server" NavigateUrl="javascript:window.print()">打印</asp:HyperLink></p>
<h3>计算机统计</h3>
<table cellpadding="2">
  <tr><td>行</td><td><asp:DropDownList id="cboRowFields" runat="server" AutoPostBack="True">
        <asp:ListItem Value="1">部门</asp:ListItem>
        <asp:ListItem Value="2">地点</asp:ListItem>
        <asp:ListItem Value="3">状态</asp:ListItem>
        <asp:ListItem Value="5">型号</asp:ListItem>
        <asp:ListItem Value="6">操作系统</asp:ListItem>
        <asp:ListItem Value="7">内存</asp:ListItem>
        <asp:ListItem Value="8">语言</asp:ListItem>
        <asp:ListItem Value="9">CPU</asp:ListItem>
      </asp:DropDownList></td>
      <td>列</td><td><asp:DropDownList id="cboColumnField" runat="server" AutoPostBack="True">
        <asp:ListItem Value="1">部门</asp:ListItem>
        <asp:ListItem Value="2">地点</asp:ListItem>
        <asp:ListItem Value="3">状态</asp:ListItem>
        <asp:ListItem Value="4" Selected="True">计算机类型</asp:ListItem>
      </asp:DropDownList></td></tr>
  <tr><td>部门</td><td><asp:DropDownList id="cboDepts" runat="server" AutoPostBack="True" DataTextField="DeptName" DataValueField="DeptID" /></td>
      <td>地点</td><td><asp:DropDownList id="cboSites" runat="server" AutoPostBack="True" DataTextField="SiteName" DataValueField="SiteID" /></td></tr>
  <tr><td>计算机类型</td><td><asp:DropDownList id="cboMachineType" runat="server" AutoPostBack="True" DataTextField="TypeName" DataValueField="TypeID" /></td>
      <td>状态</td><td><asp:DropDownList id="cboStatus" runat="server" AutoPostBack="True" DataTextField="Status" DataValueField="StatusID" /></td></tr>
  <tr><td>最后扫瞄</td><td><asp:DropDownList id="cboLastScan" runat="server" AutoPostBack="True">
        <asp:ListItem Value="0">< 全部 ></asp:ListItem>
        <asp:ListItem Value="1">0 - 7 天</asp:ListItem>
        <asp:ListItem Value="2">8 - 14 天</asp:ListItem>
        <asp:ListItem Value="3">15 - 30 天</asp:ListItem>
        <asp:ListItem Value="4">30 天以上</asp:ListItem>
        <asp:ListItem Value="5">从未扫瞄</asp:ListItem>
      </asp:DropDownList></td><td></td><td></td></tr>
</table>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table id="tblResult" runat="server" cellpadding="3" cellspacing="1" bgcolor="gray"></table>
</form>
</body>
</html>
