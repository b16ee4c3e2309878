<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Search.aspx.vb" Inherits="cam.Software.Search" %>
<html>
<head>
<title>软件</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style>.icon img { width: 14px; height: 14px; background-color: #77aa77; border: 0; }</style>
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> | <a href="Search.aspx">软件</a> | <a href="../oblevex/Software/GroupSearch.aspx">软件组</a></p>
<h3>软件</h3>
<table cellpadding="2">
  <tr><td>软件名称</td>
    <td><asp:TextBox id="txtDescription" runat="server" /></td>
    <td><asp:Button id="cmdSearch" runat="server" Text="搜寻" /></td>
    <td><a href="#" onclick="return openPopup('../oblevex/Software/AdvanceSearch.aspx', 420, 240)">进阶搜寻</a></td>
    <td>每页</td>
    <td><asp:DropDownList id="cboPageSize" runat="server" AutoPostBack="True">
      <asp:ListItem Value="10">10</asp:ListItem>
      <asp:ListItem Value="20" Selected="True">20</asp:ListItem>
      <asp:ListItem Value="50">50</asp:ListItem>
      <asp:ListItem Value="100">100</asp:ListItem>
    </asp:DropDownList></td></tr>
</table>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2">
  <tr id="trDelete" runat="server"><td><asp:LinkButton id="cmdDelete" runat="server">删除所选软件</asp:LinkButton></td></tr>
  <tr id="trAuthorize" runat="server"><td><asp:LinkButton id="cmdAuthorized" runat="server">允许所选软件</asp:LinkButton></td></tr>
  <tr id="trDeauthorize" runat="server"><td><asp:LinkButton id="cmdDeauthorize" runat="server">不允许所选软件</asp:LinkButton></td></tr>
  <tr id="trGroup" runat="server"><td><a href="#" onclick="return groupSoftware()">以所选软件形成软件群组</a></td></tr>
  <tr id="trUngroup" runat="server"><td><asp:LinkButton id="cmdUngroup" runat="server" OnClientClick="return checkSelect('dgItems')">分离所选软件的群组</asp:LinkButton></td></tr>
  <tr id="trShowOnComputer" runat="server"><td><asp:LinkButton id="cmdShowOnComputer" runat="server">所选软件在计算机纪录中显示</asp:LinkButton></td></tr>
  <tr id="trHideOnComputer" runat="server"><td><asp:LinkButton id="cmdHideOnComputer" runat="server">所选软件在计算机纪录中隐藏</asp:LinkButton></td></tr>
</table>
<p><asp:Label id="lblResult" runat="server" /></p>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="SoftwareID" AllowSorting="True"
    PageSize="20" CellPadding="3" BorderWidth="1" GridLines="Both">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
  <PagerStyle Mode="NumericPages" />
  <Columns>
    <asp:TemplateColumn HeaderText="选择">
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" sid='<%# DataBinder.Eval(Container.DataItem, "SoftwareID") %>' />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:BoundColumn HeaderText="编号" SortExpression="Software.SoftwareID" DataField="SoftwareID" />
    <asp:HyperLinkColumn HeaderText="群组" ItemStyle-CssClass="icon" DataNavigateUrlField="GroupID"
        DataNavigateUrlFormatString="Search.aspx?GroupID={0}" />
    <asp:HyperLinkColumn HeaderText="许可证" ItemStyle-CssClass="icon" DataNavigateUrlField="SoftwareID"
        DataNavigateUrlFormatString="javascript:void(deptCal({0}))" />
    <asp:HyperLinkColumn HeaderText="软件名称" SortExpression="Description" DataTextField="Description"
        DataNavigateUrlField="SoftwareID" DataNavigateUrlFormatString="javascript:void(edit({0}))" />
    <asp:BoundColumn HeaderText="版本" SortExpression="Version" DataField="Version" />
    <asp:TemplateColumn HeaderText="授权" SortExpression="Software.Approved" ItemStyle-CssClass="icon">
      <ItemTemplate>
        <asp:Image id="imgApproved" runat="server" ImageUrl="../images/approved.gif" AlternateText="已授权" ToolTip="已授权" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:HyperLinkColumn HeaderText="许可证数量" SortExpression="CALValue" DataTextField="CALValue"
        DataNavigateUrlField="SoftwareID" DataNavigateUrlFormatString="javascript:void(deptCal({0}))" />
    <asp:HyperLinkColumn HeaderText="已安装" SortExpression="ComputerCount" DataTextField="ComputerCount"
        DataNavigateUrlField="SoftwareID" DataNavigateUrlFormatString="../Computer/search.aspx?SoftwareID={0}" />
    <asp:BoundColumn HeaderText="可用许可证" SortExpression="Available" DataField="Available" />
    <asp:BoundColumn DataField="GroupID" Visible="False" />
    <asp:BoundColumn HeaderText="群组名称" SortExpression="GroupName" DataField="GroupName" />
    <asp:BoundColumn DataField="SoftwareID" Visible="False" />
    <asp:BoundColumn DataField="IsApproved" Visible="False" />
    <asp:BoundColumn DataField="ShowOnComputer" Visible="False" />
    <asp:TemplateColumn HeaderText="在计算机纪录显示" SortExpression="ShowOnComputer" ItemStyle-CssClass="icon">
      <ItemTemplate>
        <asp:Image id="imgShown" runat="server" ImageUrl="../images/shown.gif" AlternateText="显示" ToolTip="在计算机纪录中显示" />
      </ItemTemplate>
    </asp:TemplateColumn>
  </Columns>
</asp:DataGrid>
<span style="display:none">
  <asp:Label id="lblSort" runat="server">Description</asp:Label>
  <asp:Label id="lblSoftwareID" runat="server">0</asp:Label>
  <asp:Label id="lblGroupID" runat="server">0</asp:Label>
  <asp:TextBox id="txtOption" runat="server">0</asp:TextBox>
  <asp:CheckBox id="chkDesc" runat="server" />
  <asp:CheckBox id="chkReload" runat="server" />
  <asp:CheckBox id="chkFind" runat="server" />
</span>
</form>
</body>
</html>
