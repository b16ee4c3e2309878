<%@ Page Language="vb" AutoEventWireup="false" Codebehind="IPRange.aspx.vb" Inherits="cam.Sites.IPRange" %>
<html>
<head>
<title>地点IP范围</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> | <a href="Edit.aspx">地点</a></p>
<h3>地点IP范围 - <asp:Label id="lblSite" runat="server" /></h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<p><a href='Edit.aspx?SiteID=<%= Server.UrlEncode(lblSiteID.Text) %>'>修改地点</a><asp:Label id="lblSepAdd" runat="server"> | </asp:Label><asp:HyperLink
    id="lnkAdd" runat="server" NavigateUrl="javascript:void(openPopup('IPRangeEdit.aspx?SiteID=' + encodeURIComponent(catValue('lblSiteID')), 460, 260))">新增IP范围</asp:HyperLink><asp:Label
    id="lblSepDel" runat="server"> | </asp:Label><asp:LinkButton id="cmdDelete" runat="server">删除所选IP范围</asp:LinkButton></p>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="SiteID"
    CellPadding="3" BorderWidth="1" GridLines="Both">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn HeaderText="选择">
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:BoundColumn HeaderText="IP地址" DataField="IP" />
    <asp:BoundColumn HeaderText="子网掩码" DataField="Mask" />
  </Columns>
</asp:DataGrid>
<span style="display:none">
  <asp:Label id="lblSiteID" runat="server">0</asp:Label>
  <asp:CheckBox id="chkReload" runat="server" />
</span>
</form>
</body>
</html>
