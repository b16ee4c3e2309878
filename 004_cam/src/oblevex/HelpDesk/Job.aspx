<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Job.aspx.vb" Inherits="cam.HelpDesk.Job" %>
<html>
<head>
<title>服务记录</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3>服务记录</h3>
<p><a href="../../default.aspx">主页</a></p>
<div id="divError" runat="server" visible="false" style="color:red"><asp:Label id="lblErrorMsg" runat="server" /></div>
<table cellpadding="3">
  <tr id="trNew" runat="server"><td><a href="javascript:void(openPopup('JobEdit.aspx', 640, 680))">新增服务记录</a></td></tr>
  <tr><td>
    <a href="javascript:void(openPopup('JobSearch.aspx', 460, 420))">搜寻</a> |
    <a href="javascript:hdFilter('999')">未完成的服务记录</a> |
    <a href="javascript:hdFilter('')">全部服务记录</a>
  </td></tr>
</table>
<div style="display:none">
  <asp:CheckBox id="chkReload" runat="server" />
  <asp:CheckBox id="chkDesc" runat="server" Checked="True" />
  <asp:Label id="lblSort" runat="server" Text="CreateOn" />
</div>
<div id="divFilter" style="display:none">
  <asp:TextBox id="txtFrom" runat="server" /><asp:TextBox id="txtTo" runat="server" />
  <asp:TextBox id="txtComputer" runat="server" /><asp:TextBox id="txtProblem" runat="server" />
  <asp:TextBox id="txtSolution" runat="server" /><asp:TextBox id="txtSI" runat="server" />
  <asp:TextBox id="txtSeverity" runat="server" /><asp:TextBox id="txtPriority" runat="server" />
  <asp:TextBox id="txtStatus" runat="server" /><asp:TextBox id="txtProblemCat" runat="server" />
  <asp:TextBox id="txtSolutionCat" runat="server" /><asp:TextBox id="txtPeriod" runat="server" />
  <asp:TextBox id="txtDepartment" runat="server" /><asp:TextBox id="txtUserName" runat="server" />
  <asp:TextBox id="txtBIOS" runat="server" /><asp:TextBox id="txtMachineType" runat="server" />
  <asp:TextBox id="txtModel" runat="server" /><asp:TextBox id="txtOS" runat="server" />
  <asp:TextBox id="txtMemory" runat="server" /><asp:TextBox id="txtSite" runat="server" />
</div>
<p><asp:Label id="lblResult" runat="server" /> &nbsp; 每页
  <asp:DropDownList id="cboPageSize" runat="server" AutoPostBack="True">
    <asp:ListItem>10</asp:ListItem>
    <asp:ListItem Selected="True">20</asp:ListItem>
    <asp:ListItem>50</asp:ListItem>
    <asp:ListItem>100</asp:ListItem>
  </asp:DropDownList> 个纪录</p>
<asp:DataGrid id="dgItems" runat="server" AutoGenerateColumns="False" DataKeyField="JobID" AllowSorting="True" CellPadding="3" Width="100%">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
  <PagerStyle Mode="NumericPages" />
  <Columns>
    <asp:TemplateColumn><ItemTemplate>
      <asp:HyperLink runat="server" Text="记录" NavigateUrl='<%# "LogEdit.aspx?JobID=" & Eval("JobID") %>' onclick="return openPopup(this.href, 520, 440)" />
    </ItemTemplate></asp:TemplateColumn>
    <asp:TemplateColumn><ItemTemplate>
      <asp:HyperLink runat="server" Text="方案" NavigateUrl='<%# "AddSolution.aspx?JobID=" & Eval("JobID") %>' onclick="return openPopup(this.href, 460, 520)" />
    </ItemTemplate></asp:TemplateColumn>
    <asp:TemplateColumn><ItemTemplate>
      <asp:HyperLink runat="server" Text="编辑" NavigateUrl='<%# "JobEdit.aspx?JobID=" & Eval("JobID") %>' onclick="return openPopup(this.href, 640, 680)" />
    </ItemTemplate></asp:TemplateColumn>
    <asp:HyperLinkColumn HeaderText="编号" DataTextField="JobID" SortExpression="JobID" DataNavigateUrlField="JobID"
      DataNavigateUrlFormatString="javascript:void(openPopup('JobLog.aspx?JobID={0}', 780, 680))" />
    <asp:BoundColumn HeaderText="参考编号" DataField="RefNo" SortExpression="RefNo" />
    <asp:BoundColumn HeaderText="日期" DataField="CreateOn" SortExpression="CreateOn" DataFormatString="{0:yyyy-MM-dd HH:mm}" />
    <asp:BoundColumn HeaderText="计算机名称" DataField="ComputerName" SortExpression="ComputerName" />
    <asp:BoundColumn HeaderText="疑难问题" DataField="SubCatName" SortExpression="SubCatName" />
    <asp:BoundColumn HeaderText="问题明細" DataField="Symptom" />
    <asp:BoundColumn HeaderText="严重系数" DataField="Severity" SortExpression="Severity" />
    <asp:BoundColumn HeaderText="优先系数" DataField="Priority" SortExpression="Priority" />
    <asp:BoundColumn HeaderText="服务供货商" DataField="SIName" SortExpression="SIName" />
    <asp:BoundColumn HeaderText="状态" DataField="Status" SortExpression="Status" />
    <asp:BoundColumn HeaderText="负责人" DataField="Responsible" SortExpression="Responsible" />
    <asp:TemplateColumn HeaderText="解决方案"><ItemTemplate>
      <asp:DataGrid id="dgSolution" runat="server" AutoGenerateColumns="False" ShowHeader="False" BorderWidth="0"
        DataSource='<%# GetSolutionDS(Eval("JobID")) %>'>
        <Columns><asp:BoundColumn DataField="SubCatName" /></Columns>
      </asp:DataGrid>
    </ItemTemplate></asp:TemplateColumn>
  </Columns>
</asp:DataGrid>
</form>
</body>
</html>
