<%@ Page Language="vb" AutoEventWireup="false" Codebehind="JobStat.aspx.vb" Inherits="cam.Report.JobStat" %>
<html>
<head>
<title>服务记录统计</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style>.header { color: white; font-weight: bold; }</style>
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> | <a href="Home.aspx">报表</a> |
  <asp:HyperLink id="lnkExport" runat="server" NavigateUrl="javascript:window.print()">打印</asp:HyperLink></p>
<h3>服务记录统计</h3>
<table cellpadding="2">
  <tr><td>行</td><td><asp:DropDownList id="cboRowFields" runat="server" AutoPostBack="True">
        <asp:ListItem Value="1">服务供货商</asp:ListItem>
        <asp:ListItem Value="2">型号</asp:ListItem>
        <asp:ListItem Value="3">BIOS</asp:ListItem>
        <asp:ListItem Value="4">内存</asp:ListItem>
        <asp:ListItem Value="5">计算机类型</asp:ListItem>
        <asp:ListItem Value="6">用户</asp:ListItem>
        <asp:ListItem Value="7">部门</asp:ListItem>
        <asp:ListItem Value="8">地点</asp:ListItem>
        <asp:ListItem Value="9">操作系统</asp:ListItem>
        <asp:ListItem Value="10">计算机名称</asp:ListItem>
        <asp:ListItem Value="11" Selected="True">问题类别</asp:ListItem>
        <asp:ListItem Value="12">问题</asp:ListItem>
        <asp:ListItem Value="13">严重程度</asp:ListItem>
        <asp:ListItem Value="14">优先次序</asp:ListItem>
      </asp:DropDownList></td>
      <td>列</td><td><asp:DropDownList id="cboColumnField" runat="server" AutoPostBack="True">
        <asp:ListItem Value="0">月份</asp:ListItem>
        <asp:ListItem Value="1">服务供货商</asp:ListItem>
        <asp:ListItem Value="11">问题类别</asp:ListItem>
        <asp:ListItem Value="12">问题</asp:ListItem>
        <asp:ListItem Value="13">严重程度</asp:ListItem>
        <asp:ListItem Value="14">优先次序</asp:ListItem>
        <asp:ListItem Value="15" Selected="True">状态</asp:ListItem>
        <asp:ListItem Value="21">解决方案类别</asp:ListItem>
        <asp:ListItem Value="22">解决方案</asp:ListItem>
      </asp:DropDownList></td></tr>
  <tr><td>问题</td><td><asp:DropDownList id="cboProblem" runat="server" AutoPostBack="True" DataTextField="SubCatName" DataValueField="SubCatID" /></td>
      <td>服务供货商</td><td><asp:DropDownList id="cboSI" runat="server" AutoPostBack="True" DataTextField="SIName" DataValueField="SID" /></td></tr>
  <tr><td>状态</td><td><asp:DropDownList id="cboStatus" runat="server" AutoPostBack="True" DataTextField="Status" DataValueField="StatusID" /></td>
      <td>严重程度</td><td><asp:DropDownList id="cboSeverity" runat="server" AutoPostBack="True">
        <asp:ListItem Value="0">< 全部 ></asp:ListItem>
        <asp:ListItem Value="1">1</asp:ListItem>
        <asp:ListItem Value="2">2</asp:ListItem>
        <asp:ListItem Value="3">3</asp:ListItem>
        <asp:ListItem Value="4">4</asp:ListItem>
        <asp:ListItem Value="5">5</asp:ListItem>
      </asp:DropDownList></td></tr>
  <tr><td>优先次序</td><td><asp:DropDownList id="cboPriority" runat="server" AutoPostBack="True">
        <asp:ListItem Value="0">< 全部 ></asp:ListItem>
        <asp:ListItem Value="1">1</asp:ListItem>
        <asp:ListItem Value="2">2</asp:ListItem>
        <asp:ListItem Value="3">3</asp:ListItem>
        <asp:ListItem Value="4">4</asp:ListItem>
        <asp:ListItem Value="5">5</asp:ListItem>
      </asp:DropDownList></td><td></td><td></td></tr>
  <tr><td>日期由 (月/日/年)</td><td><asp:TextBox id="txtFrom" runat="server" /></td>
      <td>至</td><td><asp:TextBox id="txtTo" runat="server" /></td></tr>
  <tr><td></td><td></td><td></td><td><asp:Button id="cmdSubmit" runat="server" Text="统计" /></td></tr>
</table>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table id="tblResult" runat="server" cellpadding="3" cellspacing="1" bgcolor="gray"></table>
</form>
</body>
</html>
