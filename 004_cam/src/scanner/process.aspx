<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Process.aspx.vb" Inherits="cam.Process" ValidateRequest="false" EnableViewState="false" %>
<html>
<head>
<title>计算机扫瞄结果</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3>计算机扫瞄结果</h3>
<table cellpadding="3" border="1" style="border-collapse:collapse">
  <tr><td>计算机名称</td><td><asp:Label id="lblComputerName" runat="server" /></td>
      <td>最后登入者</td><td><asp:Label id="lblUserName" runat="server" /></td></tr>
  <tr><td>计算机类型</td><td><asp:Label id="lblMachineType" runat="server" /></td>
      <td>IP地址</td><td><asp:Label id="lblIP" runat="server" /></td></tr>
  <tr><td>制造商</td><td><asp:Label id="lblMake" runat="server" /></td>
      <td>型号</td><td><asp:Label id="lblModel" runat="server" /></td></tr>
  <tr><td>序号</td><td><asp:Label id="lblSerialNo" runat="server" /></td>
      <td>内存</td><td><asp:Label id="lblMemory" runat="server" /></td></tr>
  <tr><td>操作系统</td><td><asp:Label id="lblOS" runat="server" /></td>
      <td>版本</td><td><asp:Label id="lblVersion" runat="server" /> <asp:Label id="lblBuild" runat="server" /> <asp:Label id="lblServicePack" runat="server" /></td></tr>
  <tr><td>语言</td><td><asp:Label id="lblLanguage" runat="server" /></td>
      <td>BIOS</td><td><asp:Label id="lblBIOSVersion" runat="server" /> <asp:Label id="lblBIOSDate" runat="server" /></td></tr>
</table>

<h4>处理器</h4>
<asp:DataList id="dlCPUs" runat="server">
  <ItemTemplate><%# Container.DataItem("Description") %></ItemTemplate>
</asp:DataList>

<h4>网络卡</h4>
<asp:DataList id="dlNIC" runat="server">
  <ItemTemplate><%# Container.DataItem("NICName") %> (<%# Container.DataItem("MAC") %>)</ItemTemplate>
</asp:DataList>

<h4>硬磁盘</h4>
<asp:DataGrid id="dgDisks" runat="server" AutoGenerateColumns="False" CellPadding="3">
  <HeaderStyle BackColor="IndianRed" ForeColor="White" Font-Bold="True" />
  <Columns>
    <asp:BoundColumn DataField="DeviceID" HeaderText="装置" />
    <asp:BoundColumn DataField="DiskModel" HeaderText="型号" />
    <asp:BoundColumn DataField="DiskInterface" HeaderText="介面" />
    <asp:BoundColumn DataField="DiskSize" HeaderText="容量 (bytes)" />
  </Columns>
</asp:DataGrid>

<h4>磁盘分割</h4>
<asp:DataGrid id="dgPartitions" runat="server" AutoGenerateColumns="False" CellPadding="3">
  <HeaderStyle BackColor="IndianRed" ForeColor="White" Font-Bold="True" />
  <Columns>
    <asp:BoundColumn DataField="PartitionDeviceID" HeaderText="分割" />
    <asp:BoundColumn DataField="DiskDeviceID" HeaderText="硬磁盘" />
    <asp:BoundColumn DataField="FileSystem" HeaderText="档案系统" />
    <asp:BoundColumn DataField="PartitionDrive" HeaderText="磁盘" />
    <asp:BoundColumn DataField="PartitionSize" HeaderText="容量 (bytes)" />
  </Columns>
</asp:DataGrid>

<h4>磁盘</h4>
<asp:DataGrid id="dgDrives" runat="server" AutoGenerateColumns="False" CellPadding="3">
  <HeaderStyle BackColor="IndianRed" ForeColor="White" Font-Bold="True" />
  <Columns>
    <asp:BoundColumn DataField="Drive" HeaderText="磁盘" />
    <asp:BoundColumn DataField="DriveType" HeaderText="类型" />
    <asp:BoundColumn DataField="TotalSpace" HeaderText="总容量" />
    <asp:BoundColumn DataField="FreeSpace" HeaderText="可用空间" />
  </Columns>
</asp:DataGrid>

<h4>软件 (红色 = 不允许软件)</h4>
<asp:DataGrid id="dgSoftware" runat="server" AutoGenerateColumns="False" CellPadding="3">
  <HeaderStyle BackColor="IndianRed" ForeColor="White" Font-Bold="True" />
  <Columns>
    <asp:BoundColumn DataField="Description" HeaderText="软件" />
    <asp:BoundColumn DataField="Version" HeaderText="版本" />
    <asp:BoundColumn DataField="Authorized" HeaderText="允许" />
  </Columns>
</asp:DataGrid>

<asp:CheckBox id="chkClose" runat="server" Checked="True" style="display:none" />
</form>
<script>
// A scan run from the HTA closes its result window; a manual scan (scan.aspx posts CloseFlag) keeps it open.
if (document.getElementById('chkClose').checked) window.close();
</script>
</body>
</html>
