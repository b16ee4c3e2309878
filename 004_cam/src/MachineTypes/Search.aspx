<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Search.aspx.vb" Inherits="cam.MachineTypes.Search" %>
<html>
<head>
<title>计算机类型</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> |
  <asp:HyperLink id="lnkSites" runat="server" NavigateUrl="../Sites/Edit.aspx">地点</asp:HyperLink> |
  <asp:HyperLink id="lnkDepartments" runat="server" NavigateUrl="../Departments/Search.aspx">部门</asp:HyperLink></p>
<h3>计算机类型</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table id="tblAction" runat="server" cellpadding="2">
  <tr id="trNew" runat="server"><td><a href="#" onclick="return openPopup('Edit.aspx', 420, 220)">新增计算机类型</a></td></tr>
  <tr id="trDel" runat="server"><td><asp:LinkButton id="cmdDelete" runat="server">删除所选计算机类型</asp:LinkButton></td></tr>
</table>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="TypeID" AllowSorting="True"
    CellPadding="3" BorderWidth="1" GridLines="Both">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn HeaderText="选择">
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:HyperLinkColumn HeaderText="计算机类型" SortExpression="TypeName" DataTextField="TypeName"
        DataNavigateUrlField="TypeID" DataNavigateUrlFormatString="javascript:void(openPopup('Edit.aspx?TypeID={0}', 420, 220))" />
    <asp:HyperLinkColumn HeaderText="计算机数量" SortExpression="ComputerCount" DataTextField="ComputerCount"
        DataNavigateUrlField="TypeID" DataNavigateUrlFormatString="../Computer/search.aspx?TypeID={0}" />
  </Columns>
</asp:DataGrid>
<span style="display:none">
  <asp:Label id="lblSort" runat="server">TypeName</asp:Label>
  <asp:CheckBox id="chkDesc" runat="server" />
  <asp:CheckBox id="chkReload" runat="server" />
</span>
</form>
</body>
</html>
