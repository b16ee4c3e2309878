<%@ Page Language="vb" AutoEventWireup="false" Codebehind="GroupSearch.aspx.vb" Inherits="oblevex.Software.GroupSearch" %>
<html>
<head>
<title>软件群组</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style>.icon img { width: 14px; height: 14px; background-color: #77aa77; border: 0; }</style>
<script src="../../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../../default.aspx">主页</a> | <a href="../../Software/Search.aspx">软件</a> | <a href="GroupSearch.aspx">软件组</a></p>
<h3>软件群组</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table id="tblAction" runat="server" cellpadding="2">
  <tr id="trAddNew" runat="server"><td><a href="#" onclick="return openPopup('../../Software/Group.aspx', 460, 300)">新增软件群组</a></td></tr>
  <tr id="trDelete" runat="server"><td><asp:LinkButton id="cmdDelete" runat="server">删除所选软件群组</asp:LinkButton></td></tr>
  <tr id="trAuthorize" runat="server"><td><asp:LinkButton id="cmdAuthorized" runat="server">允许所选软件群组</asp:LinkButton></td></tr>
  <tr id="trDeauthorize" runat="server"><td><asp:LinkButton id="cmdDeauthorize" runat="server">不允许所选软件群组</asp:LinkButton></td></tr>
</table>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="GroupID" AllowSorting="True"
    PageSize="20" CellPadding="3" BorderWidth="1" GridLines="Both">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
  <PagerStyle Mode="NumericPages" />
  <Columns>
    <asp:TemplateColumn HeaderText="选择">
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:HyperLinkColumn HeaderText="许可证" ItemStyle-CssClass="icon" DataNavigateUrlField="GroupID"
        DataNavigateUrlFormatString="javascript:void(openPopup('../../Software/DeptCAL4SoftwareGroup.aspx?id={0}', 520, 480))" />
    <asp:HyperLinkColumn HeaderText="群组名称" SortExpression="GroupName" DataTextField="GroupName" DataNavigateUrlField="GroupID"
        DataNavigateUrlFormatString="javascript:void(openPopup('../../Software/Group.aspx?GroupID={0}', 460, 300))" />
    <asp:TemplateColumn HeaderText="授权" SortExpression="Approved" ItemStyle-CssClass="icon">
      <ItemTemplate>
        <asp:Image id="imgApproved" runat="server" ImageUrl="../../images/approved.gif" AlternateText="已授权" ToolTip="已授权" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:HyperLinkColumn HeaderText="许可证数量" SortExpression="CALValue" DataTextField="CALValue" DataNavigateUrlField="GroupID"
        DataNavigateUrlFormatString="javascript:void(openPopup('../../Software/DeptCAL4SoftwareGroup.aspx?id={0}', 520, 480))" />
    <asp:HyperLinkColumn HeaderText="软件数量" SortExpression="MemberCount" DataTextField="MemberCount" DataNavigateUrlField="GroupID"
        DataNavigateUrlFormatString="../../Software/Search.aspx?GroupID={0}" />
    <asp:BoundColumn HeaderText="可用许可证" SortExpression="Available" DataField="Available" />
    <asp:HyperLinkColumn HeaderText="已安装" SortExpression="ComputerCount" DataTextField="ComputerCount" DataNavigateUrlField="GroupID"
        DataNavigateUrlFormatString="../../Computer/search.aspx?GroupID={0}" />
    <asp:BoundColumn DataField="IsApproved" Visible="False" />
  </Columns>
</asp:DataGrid>
<span style="display:none">
  <asp:Label id="lblSort" runat="server">GroupName</asp:Label>
  <asp:CheckBox id="chkDesc" runat="server" />
  <asp:CheckBox id="chkReload" runat="server" />
</span>
</form>
</body>
</html>
