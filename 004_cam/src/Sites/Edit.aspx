<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Edit.aspx.vb" Inherits="cam.Sites.Edit" %>
<html>
<head>
<title>地点</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body onload="if (window.opener) catPopupDone()">
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> | <a href="Edit.aspx">新增地点</a></p>
<h3>地点</h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<table cellpadding="2">
  <tr><td nowrap>地点名称</td>
    <td><asp:TextBox id="txtName" runat="server" MaxLength="50" />
      <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtName"
          ErrorMessage="请输入地点名称" Display="Dynamic" /></td></tr>
  <tr><td nowrap>地址</td><td><asp:TextBox id="txtAddress" runat="server" MaxLength="255" /></td></tr>
  <tr><td></td>
    <td><asp:Button id="cmdSave" runat="server" Text="贮存" />
      <% If lblSiteID.Text <> "0" Then %><a href="IPRange.aspx?SiteID=<%= Server.UrlEncode(lblSiteID.Text) %>">IP范围</a><% End If %></td></tr>
</table>
<h4>地点列表</h4>
<asp:Repeater id="rptSites" runat="server" DataSourceID="dsSites" EnableViewState="False">
  <HeaderTemplate><table cellpadding="3" border="1" style="border-collapse:collapse">
    <tr style="background-color:#E0E0E0;font-weight:bold"><td>地点名称</td><td>地址</td><td>IP范围</td></tr></HeaderTemplate>
  <ItemTemplate><tr>
    <td><a href='Edit.aspx?SiteID=<%# Eval("SiteID") %>'><%# Server.HtmlEncode(CStr(Eval("SiteName"))) %></a></td>
    <td><%# Server.HtmlEncode(Convert.ToString(Eval("Address"))) %></td>
    <td><a href='IPRange.aspx?SiteID=<%# Eval("SiteID") %>'>IP范围</a></td></tr></ItemTemplate>
  <FooterTemplate></table></FooterTemplate>
</asp:Repeater>
<asp:SqlDataSource id="dsSites" runat="server" ConnectionString="<%$ AppSettings:dsn %>"
    ProviderName="System.Data.SqlClient" SelectCommand="SELECT SiteID, SiteName, Address FROM Sites ORDER BY SiteName" />
<span style="display:none">
  <asp:Label id="lblSiteID" runat="server">0</asp:Label>
  <asp:Label id="lblName" runat="server" />
  <asp:CheckBox id="chkClose" runat="server" />
</span>
</form>
</body>
</html>
