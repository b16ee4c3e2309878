<%@ Page Language="vb" AutoEventWireup="false" Codebehind="JobLog.aspx.vb" Inherits="cam.HelpDesk.JobLog" %>
<html>
<head>
<title>服务记录</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3>服务记录 <asp:Label id="lblJobID" runat="server" /></h3>
<p>
  <asp:HyperLink id="lnkEdit" runat="server" Text="编辑服务记录" NavigateUrl="javascript:void(hdOpenWithId('JobEdit.aspx?JobID=', 'lblJobID', 640, 680))" />
  <asp:HyperLink id="lnkPrint" runat="server" Text="列印" NavigateUrl="javascript:window.print()" />
  <asp:HyperLink id="lnkClose" runat="server" Text="关闭" NavigateUrl="javascript:window.close()" />
</p>
<div id="divError" runat="server" visible="false" style="color:red"><asp:Label id="lblErrorMsg" runat="server" /></div>
<div style="display:none"><asp:CheckBox id="chkReload" runat="server" /></div>
<table cellpadding="3" border="1" style="border-collapse:collapse" width="100%">
  <tr><td width="20%">计算机名称</td><td width="30%"><asp:Label id="lblComputerName" runat="server" /></td>
      <td width="20%">计算机类型</td><td><asp:Label id="lblMachineType" runat="server" /></td></tr>
  <tr><td>地点</td><td><asp:Label id="lblSite" runat="server" /></td>
      <td>部门</td><td><asp:Label id="lblDeptName" runat="server" /></td></tr>
  <tr><td>地址</td><td colspan="3"><asp:Label id="lblAddress" runat="server" /></td></tr>
  <tr><td>型号</td><td><asp:Label id="lblModel" runat="server" /></td>
      <td>序号</td><td><asp:Label id="lblSerialNo" runat="server" /></td></tr>
  <tr><td>操作系统</td><td><asp:Label id="lblOS" runat="server" /></td>
      <td>内存</td><td><asp:Label id="lblMemory" runat="server" /></td></tr>
  <tr><td>BIOS 版本</td><td><asp:Label id="lblBIOSVersion" runat="server" /></td>
      <td>BIOS 日期</td><td><asp:Label id="lblBIOSDate" runat="server" /></td></tr>
  <tr><td>疑难问题</td><td><asp:Label id="lblProblem" runat="server" /></td>
      <td>状态</td><td><asp:Label id="lblStatus" runat="server" /></td></tr>
  <tr><td>问题明細</td><td colspan="3"><asp:Label id="lblDescription" runat="server" /></td></tr>
  <tr><td>严重系数</td><td><asp:Label id="lblSeverity" runat="server" /></td>
      <td>优先系数</td><td><asp:Label id="lblPriority" runat="server" /></td></tr>
  <tr><td>服务供货商</td><td><asp:Label id="lblSI" runat="server" /></td>
      <td>参考编号</td><td><asp:Label id="lblRefNo" runat="server" /></td></tr>
  <tr><td>联络人</td><td><asp:Label id="lblContact" runat="server" /></td>
      <td>联络人电话</td><td><asp:Label id="lblContactPhone" runat="server" /></td></tr>
  <tr><td>使用者</td><td><asp:Label id="lblUserName" runat="server" /></td>
      <td>使用者电话</td><td><asp:Label id="lblUserPhone" runat="server" /></td></tr>
  <tr><td>负责人</td><td><asp:Label id="lblResponsible" runat="server" /></td>
      <td>使用者备注</td><td><asp:Label id="lblUserNote" runat="server" /></td></tr>
</table>

<h4>工作记录</h4>
<p><asp:HyperLink id="lnkAddActivity" runat="server" Text="新增工作记录" NavigateUrl="javascript:void(hdOpenWithId('LogEdit.aspx?JobID=', 'lblJobID', 520, 440))" />
  <asp:LinkButton id="cmdDeleteActivity" runat="server" Text="删除所选工作记录" /></p>
<asp:DataGrid id="dgActivities" runat="server" AutoGenerateColumns="False" DataKeyField="LogID" CellPadding="3" Width="100%">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn ItemStyle-Width="24">
      <HeaderTemplate><input type="checkbox" id="selectAllLog" onclick="selectAll(this)"></HeaderTemplate>
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate></asp:TemplateColumn>
    <asp:HyperLinkColumn HeaderText="日期" DataTextField="JobDate" DataTextFormatString="{0:yyyy-MM-dd}" DataNavigateUrlField="LogID"
      DataNavigateUrlFormatString="javascript:void(openPopup('LogEdit.aspx?LogID={0}&amp;JobID=' + hdText('lblJobID'), 520, 440))" />
    <asp:BoundColumn HeaderText="状态" DataField="Status" />
    <asp:BoundColumn HeaderText="开始时间" DataField="StartTime" DataFormatString="{0:HH:mm}" />
    <asp:BoundColumn HeaderText="完成时间" DataField="EndTime" DataFormatString="{0:HH:mm}" />
    <asp:BoundColumn HeaderText="明細" DataField="Description" />
  </Columns>
</asp:DataGrid>

<h4>解决方案</h4>
<p><asp:HyperLink id="lnkAddSolution" runat="server" Text="新增解决方案" NavigateUrl="javascript:void(hdOpenWithId('AddSolution.aspx?JobID=', 'lblJobID', 460, 520))" />
  <asp:LinkButton id="cmdDeleteSolution" runat="server" Text="删除所选解决方案" /></p>
<asp:DataGrid id="dgSolutions" runat="server" AutoGenerateColumns="False" DataKeyField="SubCatID" CellPadding="3" Width="100%">
  <HeaderStyle BackColor="#E0E0E0" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn ItemStyle-Width="24">
      <HeaderTemplate><input type="checkbox" id="selectAllSolutions" onclick="selectAll(this)"></HeaderTemplate>
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate></asp:TemplateColumn>
    <asp:BoundColumn HeaderText="解决方案" DataField="SubCatName" />
  </Columns>
</asp:DataGrid>
</form>
</body>
</html>
