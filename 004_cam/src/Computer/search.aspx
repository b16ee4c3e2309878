<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" Codebehind="Search.aspx.vb" Inherits="cam.Computer.Search" %>
<html>
<head>
<title>计算机</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> &gt; 计算机</p>
<table cellpadding="4" width="100%">
<tr>
<td valign="top" width="160">
  <table cellpadding="2" width="100%">
    <tr id="trAdd" runat="server"><td><a href="#" onclick="return openPopup('edit.aspx', 640, 600);">新增计算机</a></td></tr>
    <tr id="trDel" runat="server"><td><asp:LinkButton id="cmdDelete" runat="server">删除计算机</asp:LinkButton></td></tr>
    <tr id="trBulk" runat="server"><td><a href="#" onclick="return compBulkEdit();">集体修改</a></td></tr>
    <tr id="trAcc" runat="server"><td><a href="#" onclick="return compAddPeripheral();">新增外设</a></td></tr>
    <tr id="trScan" runat="server"><td><a href="#" onclick="return compScan('../scanner/scan.aspx');">扫瞄计算机</a></td></tr>
    <tr id="trSchedule" runat="server"><td><a href="#" onclick="return compScan('../scanner/schedule.aspx');">执行时间表</a></td></tr>
    <tr id="trImport" runat="server"><td><a href="../ImportFile.aspx">导入扫瞄档案</a></td></tr>
    <tr id="trConsoleView" runat="server"><td><a href="console.htm">控制台</a></td></tr>
    <tr><td><a href="#" onclick="return openPopup('AdvanceSearch.aspx', 480, 560);">进阶搜寻</a></td></tr>
  </table>
  <p>
    <asp:Image id="imgGreenBall" runat="server" ImageUrl="../images/green-ball.gif" /> 15 - 30 日未扫瞄<br>
    <asp:Image id="imgYellowBall" runat="server" ImageUrl="../images/yellow-ball.gif" /> 31 - 60 日未扫瞄<br>
    <asp:Image id="imgRedBall" runat="server" ImageUrl="../images/red-ball.gif" /> 60 日以上未扫瞄
  </p>
</td>
<td valign="top">
  <table cellpadding="2">
    <tr>
      <td>计算机名称</td><td><asp:TextBox id="txtComputerName" runat="server" /></td>
      <td>使用者</td><td><asp:TextBox id="txtUserName" runat="server" /></td>
      <td>IP地址</td><td><asp:TextBox id="txtIP" runat="server" /></td>
      <td><input type="submit" id="cmdGo" value="搜寻" onclick="return compFind();"></td>
    </tr>
  </table>
  <div style="display:none">
    <asp:TextBox id="txtOS" runat="server" /><asp:TextBox id="txtSerialNo" runat="server" /><asp:TextBox id="txtModel" runat="server" />
    <asp:TextBox id="txtAssetNo" runat="server" /><asp:TextBox id="txtVendor" runat="server" /><asp:TextBox id="txtPODate" runat="server" />
    <asp:TextBox id="txtInvoiceNo" runat="server" /><asp:TextBox id="txtPO" runat="server" /><asp:TextBox id="txtMAVendor" runat="server" />
    <asp:TextBox id="txtMAExpiryDate" runat="server" /><asp:TextBox id="txtMANo" runat="server" />
    <asp:TextBox id="txtDeptID" runat="server" Text="0" /><asp:TextBox id="txtSiteID" runat="server" Text="0" />
    <asp:TextBox id="txtTypeID" runat="server" Text="0" /><asp:TextBox id="txtStatusID" runat="server" Text="0" />
    <asp:Label id="lblSoftwareID" runat="server" /><asp:Label id="lblSoftwareGroupID" runat="server" /><asp:Label id="lblPeripheralID" runat="server" />
    <asp:Label id="lblCPU" runat="server" /><asp:Label id="lblRAM" runat="server" /><asp:Label id="lblLanguage" runat="server" />
    <asp:Label id="lblMakeModel" runat="server" /><asp:Label id="lblLastScan" runat="server" Text="0" />
    <asp:Label id="lblSort" runat="server" Text="ComputerName" />
    <asp:CheckBox id="chkReload" runat="server" /><asp:CheckBox id="chkNotInstalled" runat="server" />
    <asp:CheckBox id="chkUpdate" runat="server" /><asp:CheckBox id="chkDesc" runat="server" /><asp:CheckBox id="chkDeptCal" runat="server" />
    <asp:TextBox id="txtUpdateWhat" runat="server" />
    <asp:TextBox id="txtDeptID4Update" runat="server" /><asp:TextBox id="txtSiteID4Update" runat="server" />
    <asp:TextBox id="txtTypeID4Update" runat="server" /><asp:TextBox id="txtStatusID4Update" runat="server" />
    <asp:TextBox id="txtVendor4Update" runat="server" /><asp:TextBox id="txtPODate4Update" runat="server" />
    <asp:TextBox id="txtPO4Update" runat="server" /><asp:TextBox id="txtInvoiceNo4Update" runat="server" />
    <asp:TextBox id="txtMAVendor4Update" runat="server" /><asp:TextBox id="txtMAStartDate4Update" runat="server" />
    <asp:TextBox id="txtMAExpiryDate4Update" runat="server" /><asp:TextBox id="txtMANo4Update" runat="server" />
    <asp:TextBox id="txtEmail" runat="server" /><asp:TextBox id="txtCc" runat="server" />
  </div>
  <div id="divError" runat="server"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
  <p><asp:Label id="lblResult" runat="server" />
    每页 <asp:DropDownList id="cboPageSize" runat="server" AutoPostBack="True">
      <asp:ListItem Value="5">5</asp:ListItem>
      <asp:ListItem Value="10">10</asp:ListItem>
      <asp:ListItem Value="20" Selected="True">20</asp:ListItem>
      <asp:ListItem Value="50">50</asp:ListItem>
      <asp:ListItem Value="100">100</asp:ListItem>
    </asp:DropDownList> 个纪录</p>
  <asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="ComputerID" AllowSorting="True"
      CellPadding="3" BorderWidth="1" GridLines="Both" Width="100%">
    <HeaderStyle BackColor="#dddddd" Font-Bold="True" />
    <PagerStyle Mode="NumericPages" />
    <Columns>
      <asp:TemplateColumn>
        <HeaderTemplate><input type="checkbox" id="selectAll" onclick="selectAll(this)"></HeaderTemplate>
        <ItemTemplate>
          <asp:CheckBox id="chkSelect" runat="server" /><input type="hidden" value='<%# DataBinder.Eval(Container.DataItem, "ComputerID") %>' title='<%# Server.HtmlEncode(DataBinder.Eval(Container.DataItem, "ComputerName").ToString()) %>'>
        </ItemTemplate>
      </asp:TemplateColumn>
      <asp:TemplateColumn>
        <ItemTemplate>
          <asp:HyperLink id="lnkRead" runat="server" Text="详情" NavigateUrl='<%# "javascript:compRead(" & DataBinder.Eval(Container.DataItem, "ComputerID") & ")" %>' />
        </ItemTemplate>
      </asp:TemplateColumn>
      <asp:HyperLinkColumn Text="报修" DataNavigateUrlField="ComputerID" DataNavigateUrlFormatString="javascript:compServiceCall({0})" />
      <asp:HyperLinkColumn HeaderText="计算机名称" DataTextField="ComputerName" DataNavigateUrlField="ComputerID" DataNavigateUrlFormatString="computers.aspx?ComputerID={0}" SortExpression="ComputerName" />
      <asp:BoundColumn HeaderText="类型" DataField="TypeName" SortExpression="TypeName" />
      <asp:BoundColumn HeaderText="使用者" DataField="UserName" SortExpression="UserName" />
      <asp:BoundColumn HeaderText="部门" DataField="DeptName" SortExpression="DeptName" />
      <asp:BoundColumn HeaderText="地点" DataField="SiteName" SortExpression="SiteName" />
      <asp:BoundColumn HeaderText="操作系统" DataField="OS" SortExpression="OS" />
      <asp:BoundColumn HeaderText="状态" DataField="Status" SortExpression="Status" />
      <asp:BoundColumn HeaderText="IP地址" DataField="IP" SortExpression="IP" />
      <asp:BoundColumn DataField="ComputerID" Visible="False" />
      <asp:BoundColumn HeaderText="最後扫瞄" DataField="LastScan" SortExpression="LastScan" DataFormatString="{0:yyyy-MM-dd HH:mm}" />
      <asp:TemplateColumn>
        <ItemTemplate><asp:Image id="imgBall" runat="server" Visible="False" /></ItemTemplate>
      </asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
</td>
</tr>
</table>
</form>
</body>
</html>
