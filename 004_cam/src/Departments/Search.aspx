<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Search.aspx.vb" Inherits="cam.Departments.Search" %>
<html>
<head>
<title>部门</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style>.icon img { width: 14px; height: 14px; background-color: #77aa77; border: 0; }</style>
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> | <a href="../MachineTypes/Search.aspx">计算机类型</a> | <a href="../Sites/Edit.aspx">地点</a></p>
<h3>部门</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table id="tblAction" runat="server" cellpadding="2">
  <tr id="trNew" runat="server"><td><a href="#" onclick="return openPopup('Edit.aspx', 420, 220)">新增部门</a></td></tr>
  <tr id="trDel" runat="server"><td><asp:LinkButton id="cmdDelete" runat="server">删除所选部门</asp:LinkButton></td></tr>
</table>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="DeptID" AllowSorting="True"
    CellPadding="3" BorderWidth="1" GridLines="Both">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn HeaderText="选择">
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:HyperLinkColumn HeaderText="许可证" ItemStyle-CssClass="icon" DataNavigateUrlField="DeptID"
        DataNavigateUrlFormatString="DeptCAL.aspx?id={0}" />
    <asp:HyperLinkColumn HeaderText="部门名称" SortExpression="DeptName" DataTextField="DeptName"
        DataNavigateUrlField="DeptID" DataNavigateUrlFormatString="javascript:void(openPopup('Edit.aspx?DeptID={0}', 420, 220))" />
    <asp:HyperLinkColumn HeaderText="计算机数量" SortExpression="ComputerCount" DataTextField="ComputerCount"
        DataNavigateUrlField="DeptID" DataNavigateUrlFormatString="../Computer/search.aspx?DeptID={0}" />
    <asp:BoundColumn HeaderText="许可证分配项目" SortExpression="CAL" DataField="CAL" />
  </Columns>
</asp:DataGrid>
<span style="display:none">
  <asp:Label id="lblSort" runat="server">DeptName</asp:Label>
  <asp:CheckBox id="chkDesc" runat="server" />
  <asp:CheckBox id="chkReload" runat="server" />
</span>
</form>
</body>
</html>
