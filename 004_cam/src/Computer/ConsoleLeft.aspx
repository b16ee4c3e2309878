<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ConsoleLeft.aspx.vb" Inherits="cam.Computer.ConsoleLeft" %>
<html>
<head>
<title>计算机</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="Form1" method="post" runat="server">
<asp:DataList id="dlSites" runat="server">
  <ItemTemplate>
    <b><%# Server.HtmlEncode(DataBinder.Eval(Container.DataItem, "Site").ToString()) %></b>
    <asp:Repeater id="rptDepts" runat="server" DataSource='<%# BindDepts(CInt(Container.DataItem("SiteID"))) %>'>
      <ItemTemplate>
        <div style="margin-left:12px"><%# Server.HtmlEncode(DataBinder.Eval(Container.DataItem, "DeptName").ToString()) %>
        <asp:Repeater id="rptComputers" runat="server" DataSource='<%# BindGrid(CInt(Container.DataItem("SiteID")), CInt(Container.DataItem("DeptID"))) %>'>
          <ItemTemplate>
            <div style="margin-left:12px"><a href='computers.aspx?ComputerID=<%# DataBinder.Eval(Container.DataItem, "ComputerID") %>' target="main"><%# Server.HtmlEncode(DataBinder.Eval(Container.DataItem, "ComputerName").ToString()) %></a></div>
          </ItemTemplate>
        </asp:Repeater>
        </div>
      </ItemTemplate>
    </asp:Repeater>
  </ItemTemplate>
</asp:DataList>
</form>
</body>
</html>
