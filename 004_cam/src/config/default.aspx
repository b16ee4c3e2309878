<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SysConfig.aspx.vb" Inherits="cam.SysConfig" %>
<html>
<head>
<title>系统设定</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> &gt; 系统设定</p>
<h3>系统设定</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>

<h4>用户证</h4>
<table cellpadding="3">
  <tr><td>已授权计算机数量</td><td><asp:Label id="lblAuthorized" runat="server" /></td></tr>
  <tr><td>已使用数量</td><td><asp:Label id="lblUsed" runat="server" /></td></tr>
  <tr><td>用量</td><td><asp:Label id="lblLicenseStatus" runat="server" /></td></tr>
  <tr id="trLicense" runat="server"><td colspan="2">
    <a href="Licenses.aspx">用户证清单</a> |
    <a href="EditLicense.aspx" onclick="return openPopup(this.href, 460, 220)">新增用户证</a> |
    <a href="GetLicense.aspx" onclick="return openPopup(this.href, 460, 320)">申请用户证</a></td></tr>
</table>

<h4>设定</h4>
<table cellpadding="3">
  <tr id="trConfig" runat="server"><td colspan="2"><a href="Config.aspx">电邮设定</a></td></tr>
  <tr id="trBuildHTA" runat="server"><td colspan="2"><a href="../scanner/HTABuilder.aspx">建立扫瞄程序</a></td></tr>
  <tr><td>如扫瞄的计算机名称不存在, 用计算机序号为索引</td><td>
    <asp:RadioButtonList id="rdoComputerLookup" runat="server" AutoPostBack="True" RepeatDirection="Horizontal" RepeatLayout="Flow">
      <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr><td>计算机列表的预设观看形式</td><td>
    <asp:RadioButtonList id="rdoDefaultView" runat="server" AutoPostBack="True" RepeatDirection="Horizontal" RepeatLayout="Flow">
      <asp:ListItem Value="Classic">列表</asp:ListItem><asp:ListItem Value="Console">控制台</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr id="trOverwriteSerialNo" runat="server" visible="false"><td>如扫瞄的计算机序号与档案的计算机序号不同，用扫瞄的计算机序号取代档案的计算机序号</td><td>
    <asp:RadioButtonList id="rdoOverwriteSerialNo" runat="server" AutoPostBack="True" RepeatDirection="Horizontal" RepeatLayout="Flow">
      <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr id="trOS2Software" runat="server" visible="false"><td>计算机操作系统计入软件目录</td><td>
    <asp:RadioButtonList id="rdoOS2Software" runat="server" AutoPostBack="True" RepeatDirection="Horizontal" RepeatLayout="Flow">
      <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr id="trShowOwnerName" runat="server" visible="false"><td>在计算机搜寻的时候, 显示的使用者为所有人</td><td>
    <asp:RadioButtonList id="rdoComputerShowOwnerName" runat="server" AutoPostBack="True" RepeatDirection="Horizontal" RepeatLayout="Flow">
      <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr id="trHidePatch" runat="server" visible="false"><td>在计算机纪录隐藏 Windows 安全更新及修补程序</td><td>
    <asp:RadioButtonList id="rdoHidePatch" runat="server" AutoPostBack="True" RepeatDirection="Horizontal" RepeatLayout="Flow">
      <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr id="trShowFootNote" runat="server" visible="false"><td>在列计算机纪录的时候, 显示以下的脚注</td><td>
    <asp:RadioButtonList id="rdoShowComputerFootNote" runat="server" AutoPostBack="True" RepeatDirection="Horizontal" RepeatLayout="Flow">
      <asp:ListItem Value="True">是</asp:ListItem><asp:ListItem Value="False">否</asp:ListItem></asp:RadioButtonList></td></tr>
  <tr id="trFootNote" runat="server" visible="false"><td>计算机纪录脚注</td><td>
    <asp:TextBox id="txtFootNote" runat="server" AutoPostBack="True" MaxLength="255" /></td></tr>
</table>

<h4>IP 过滤 (可提交扫瞄结果的地址)</h4>
<table id="tblAction" runat="server" cellpadding="2">
  <tr id="trNew" runat="server"><td><a href="IPEdit.aspx" onclick="return openPopup(this.href, 420, 300)">新增IP过滤记录</a></td></tr>
  <tr id="trDel" runat="server"><td><asp:LinkButton id="cmdDelete" runat="server" Text="删除所选IP过滤记录" OnClientClick="return checkDelete('dgIP')" /></td></tr>
</table>
<asp:DataGrid id="dgIP" runat="server" AutoGenerateColumns="False" CellPadding="3" BorderWidth="1">
  <HeaderStyle BackColor="#DDDDDD" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn>
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:HyperLinkColumn HeaderText="IP地址" DataTextField="IP" DataNavigateUrlField="IP" DataNavigateUrlFormatString="javascript:void(openPopup('IPEdit.aspx?ip={0}', 420, 300))" />
    <asp:BoundColumn HeaderText="子网掩码" DataField="Mask" />
  </Columns>
</asp:DataGrid>
<asp:CheckBox id="chkReload" runat="server" style="display:none" />
</form>
</body>
</html>
