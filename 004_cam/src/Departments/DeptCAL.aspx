<%@ Page Language="vb" AutoEventWireup="false" Codebehind="DeptCAL.aspx.vb" Inherits="cam.Departments.DeptCAL" %>
<html>
<head>
<title>部门软件许可证分配</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="reloadThrough('cmdReload')">
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> | <a href="Search.aspx">部门</a></p>
<h3>部门软件许可证分配 - <asp:Label id="lblDeptName" runat="server" /></h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<p>有许可证数量的软件及软件群组 (群组名称以 ** 结尾)。 <asp:LinkButton id="cmdReload" runat="server">重新整理</asp:LinkButton></p>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="SoftwareID"
    CellPadding="3" BorderWidth="1" GridLines="Both">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
  <Columns>
    <asp:HyperLinkColumn HeaderText="软件" DataTextField="Description" />
    <asp:BoundColumn HeaderText="版本" DataField="Version" />
    <asp:BoundColumn HeaderText="许可证数量" DataField="Licensed" />
    <asp:HyperLinkColumn HeaderText="已分配其他部门" DataTextField="Allocated" />
    <asp:TemplateColumn HeaderText="可分配" />
    <asp:TemplateColumn HeaderText="本部门许可证">
      <ItemTemplate>
        <asp:TextBox id="txtCAL" runat="server" Columns="5" Text='<%# DataBinder.Eval(Container.DataItem, "CAL") %>' />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="已安装">
      <ItemTemplate>
        <asp:HyperLink id="lnkInstalled" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "Installed") %>'
            NavigateUrl='<%# "../Computer/search.aspx?DeptID=" & lblID.Text & If(CStr(DataBinder.Eval(Container.DataItem, "IsGroup")) = "True", "&GroupID=", "&SoftwareID=") & DataBinder.Eval(Container.DataItem, "SoftwareID") %>' />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:BoundColumn DataField="CAL" Visible="False" />
    <asp:BoundColumn DataField="IsGroup" Visible="False" />
  </Columns>
</asp:DataGrid>
<p><asp:Button id="cmdSave" runat="server" Text="贮存" /></p>
<span style="display:none">
  <asp:Label id="lblID" runat="server" />
  <asp:CheckBox id="chkReload" runat="server" />
</span>
</form>
</body>
</html>
