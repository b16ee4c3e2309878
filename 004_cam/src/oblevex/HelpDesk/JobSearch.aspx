<%@ Page Language="vb" AutoEventWireup="false" Codebehind="JobSearch.aspx.vb" Inherits="oblevex.HelpDesk.JobSearch" %>
<html>
<head>
<title>搜寻服务记录</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3>搜寻服务记录</h3>
<div id="divError" runat="server" visible="false" style="color:red"><asp:Label id="lblErrorMsg" runat="server" /></div>
<table cellpadding="3" width="100%">
  <tr><td width="110">计算机名称</td><td><asp:TextBox id="txtComputer" runat="server" /></td></tr>
  <tr><td>日期由 (yyyy-mm-dd)</td><td><asp:TextBox id="txtFrom" runat="server" /></td></tr>
  <tr><td>日期至 (yyyy-mm-dd)</td><td><asp:TextBox id="txtTo" runat="server" /></td></tr>
  <tr><td>疑难问题</td><td><asp:DropDownList id="cboProblem" runat="server" DataValueField="SubCatID" DataTextField="SubCatName" /></td></tr>
  <tr><td>解决方案</td><td><asp:DropDownList id="cboSolution" runat="server" DataValueField="SubCatID" DataTextField="SubCatName" /></td></tr>
  <tr><td>服务供货商</td><td><asp:DropDownList id="cboSI" runat="server" DataValueField="SID" DataTextField="SIName" /></td></tr>
  <tr><td>严重系数</td><td>
    <asp:DropDownList id="cboSeverity" runat="server">
      <asp:ListItem Value="0" Text="< 全部 >" /><asp:ListItem Value="1">1 (最高)</asp:ListItem><asp:ListItem Value="2">2</asp:ListItem>
      <asp:ListItem Value="3">3</asp:ListItem><asp:ListItem Value="4">4</asp:ListItem><asp:ListItem Value="5">5 (最低)</asp:ListItem>
    </asp:DropDownList></td></tr>
  <tr><td>优先系数</td><td>
    <asp:DropDownList id="cboPriority" runat="server">
      <asp:ListItem Value="0" Text="< 全部 >" /><asp:ListItem Value="1">1 (最高)</asp:ListItem><asp:ListItem Value="2">2</asp:ListItem>
      <asp:ListItem Value="3">3</asp:ListItem><asp:ListItem Value="4">4</asp:ListItem><asp:ListItem Value="5">5 (最低)</asp:ListItem>
    </asp:DropDownList></td></tr>
  <tr><td>状态</td><td><asp:DropDownList id="cboStatus" runat="server" DataValueField="StatusID" DataTextField="Status" /></td></tr>
  <tr><td></td><td><input type="button" id="cmdSearch" value="搜寻" onclick="hdSearch()">
    <input type="button" value="关闭" onclick="window.close()"></td></tr>
</table>
</form>
</body>
</html>
