<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" Codebehind="read.aspx.vb" Inherits="cam.Computer.Read" %>
<html>
<head>
<title>计算机记录</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<div style="display:none"><asp:Label id="lblComputerID" runat="server" Text="0" /><asp:CheckBox id="chkReload" runat="server" /><asp:CheckBox id="chkShowAllSoftware" runat="server" /></div>
<div id="divError" runat="server"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<h2><asp:Label id="lblComputerName" runat="server" /></h2>
<p>
  <asp:HyperLink id="lnkEdit" runat="server" NavigateUrl="edit.aspx?ComputerID=">修改</asp:HyperLink> |
  <asp:HyperLink id="lnkLog" runat="server" NavigateUrl="javascript:compLog()">扫瞄日志</asp:HyperLink> |
  <asp:HyperLink id="lnkPrint" runat="server" NavigateUrl="javascript:compPrint()">列印</asp:HyperLink> |
  <asp:HyperLink id="lnkClose" runat="server" NavigateUrl="javascript:window.close()">关闭</asp:HyperLink>
</p>
<table cellpadding="3" border="1" style="border-collapse:collapse">
  <tr><td>计算机类型</td><td><asp:Label id="lblMachineType" runat="server" /></td><td>状态</td><td><asp:Label id="lblStatus" runat="server" /></td></tr>
  <tr><td>部门</td><td><asp:Label id="lblDeptName" runat="server" /></td><td>地点</td><td><asp:Label id="lblSite" runat="server" /></td></tr>
  <tr><td>最后登入者</td><td><asp:Label id="lblUserName" runat="server" /></td><td>所有人</td><td><asp:Label id="lblOwner" runat="server" /></td></tr>
  <tr><td>制造商及型号</td><td><asp:Label id="lblMakeModel" runat="server" /></td><td>序号</td><td><asp:Label id="lblSerialNo" runat="server" /></td></tr>
  <tr><td>内存</td><td><asp:Label id="lblMemory" runat="server" /></td><td>IP地址</td><td><asp:Label id="lblIP" runat="server" /></td></tr>
  <tr><td>操作系统</td><td><asp:Label id="lblSystem" runat="server" /></td><td>语言</td><td><asp:Label id="lblLanguage" runat="server" /></td></tr>
  <tr><td>BIOS日期</td><td><asp:Label id="lblBIOSDate" runat="server" /></td><td>BIOS版本</td><td><asp:Label id="lblBIOSVersion" runat="server" /></td></tr>
  <tr><td>资产编号</td><td><asp:Label id="lblAssetNo" runat="server" /></td><td>订货单编号</td><td><asp:Label id="lblPONo" runat="server" /></td></tr>
  <tr><td>锁售商</td><td><asp:Label id="lblVendor" runat="server" /></td><td>发票编号</td><td><asp:Label id="lblInvoiceNo" runat="server" /></td></tr>
  <tr><td>发票日期</td><td><asp:Label id="lblPurchaseDate" runat="server" /></td><td>服务供货商</td><td><asp:Label id="lblMAVendor" runat="server" /></td></tr>
  <tr><td>保修合约开始日期</td><td><asp:Label id="lblMAStart" runat="server" /></td><td>保修合约终止日期</td><td><asp:Label id="lblMAExpiry" runat="server" /></td></tr>
  <tr><td>保修合约编号</td><td><asp:Label id="lblMANo" runat="server" /></td><td>最後扫瞄</td><td><asp:Label id="lblLastScan" runat="server" /></td></tr>
  <tr><td>收信人</td><td><asp:Label id="lblMailTo" runat="server" /></td><td>副本</td><td><asp:Label id="lblCc" runat="server" /></td></tr>
  <tr><td>备注</td><td colspan="3"><asp:Label id="lblRemark" runat="server" /></td></tr>
</table>

<h3>处理器</h3>
<asp:DataList id="dlCPUs" runat="server" DataKeyField="CPUID">
  <ItemTemplate>
    <asp:Label id="lblCPU" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "Description") %>' />
    <asp:ImageButton id="cmdDeleteCPU" runat="server" CommandName="Delete" ImageUrl="../images/delete.gif" AlternateText="删除" />
  </ItemTemplate>
</asp:DataList>

<h3>网络卡</h3>
<asp:DataList id="dsNIC" runat="server">
  <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "NICName") %></ItemTemplate>
</asp:DataList>

<h3>硬磁盘</h3>
<asp:Repeater id="rptDisks" runat="server">
  <HeaderTemplate><table cellpadding="3" border="1" style="border-collapse:collapse" width="100%"></HeaderTemplate>
  <ItemTemplate>
    <tr><td width="30%"><%# DataBinder.Eval(Container.DataItem, "Model") %> (<%# DataBinder.Eval(Container.DataItem, "Interface") %>)
      <%# DataBinder.Eval(Container.DataItem, "Capacity", "{0:0.#}") %> <%# DataBinder.Eval(Container.DataItem, "Unit") %></td>
    <td><table cellpadding="2" border="1" width="100%" style="border-collapse:collapse"><tr>
      <asp:Repeater id="rptPartition" runat="server" DataSource='<%# BindPartitions(Container.DataItem("DiskID")) %>' OnItemDataBound="rptPartition_DataBound">
        <ItemTemplate>
          <td id="tdPartition" runat="server" bgcolor="#ddeeff"><%# DataBinder.Eval(Container.DataItem, "Drive") %>: <%# DataBinder.Eval(Container.DataItem, "FileSystem") %>
            <%# DataBinder.Eval(Container.DataItem, "Capacity", "{0:0.#}") %> <%# DataBinder.Eval(Container.DataItem, "Unit") %></td>
        </ItemTemplate>
      </asp:Repeater>
    </tr></table></td></tr>
  </ItemTemplate>
  <FooterTemplate></table></FooterTemplate>
</asp:Repeater>

<h3>磁盘驱动器</h3>
<asp:DataGrid id="dgDrives" runat="server" AutoGenerateColumns="False" DataKeyField="Drive" CellPadding="3">
  <HeaderStyle BackColor="#dddddd" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn>
      <HeaderTemplate><input type="checkbox" id="selectAllDrives" onclick="selectAll(this)"></HeaderTemplate>
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:BoundColumn HeaderText="磁盘" DataField="Drive" />
    <asp:BoundColumn HeaderText="类别" DataField="DriveType" />
    <asp:BoundColumn HeaderText="总容量" DataField="TotalSpace" />
    <asp:BoundColumn HeaderText="可用容量" DataField="AvailableSpace" />
  </Columns>
</asp:DataGrid>
<asp:LinkButton id="cmdDeleteDrive" runat="server">删除磁盘驱动器</asp:LinkButton>

<h3>外设</h3>
<asp:DataGrid id="dgPeripherals" runat="server" AutoGenerateColumns="False" DataKeyField="ComputerPeripheralID" CellPadding="3">
  <HeaderStyle BackColor="#dddddd" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn>
      <HeaderTemplate><input type="checkbox" id="selectAllPeripherals" onclick="selectAll(this)"></HeaderTemplate>
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:HyperLinkColumn HeaderText="外设" DataTextField="Description" DataNavigateUrlField="ComputerPeripheralID" DataNavigateUrlFormatString="javascript:compEditPeripheral({0})" />
    <asp:BoundColumn HeaderText="序号" DataField="SerialNo" />
    <asp:BoundColumn HeaderText="资产编号" DataField="AssetNo" />
    <asp:BoundColumn HeaderText="锁售商" DataField="Vendor" />
    <asp:BoundColumn HeaderText="发票编号" DataField="InvoiceNo" />
    <asp:BoundColumn HeaderText="发票日期" DataField="PurchaseDate" DataFormatString="{0:yyyy-MM-dd}" />
    <asp:BoundColumn HeaderText="服务供货商" DataField="SIName" />
    <asp:BoundColumn HeaderText="保修合约终止日期" DataField="MAExpiryDate" DataFormatString="{0:yyyy-MM-dd}" />
  </Columns>
</asp:DataGrid>
<asp:HyperLink id="lnkAddPeripheral" runat="server" NavigateUrl="javascript:compAddPeripheralTo()">新增外设</asp:HyperLink>
<asp:LinkButton id="cmdDeletePeripheral" runat="server">删除外设</asp:LinkButton>
<asp:DropDownList id="cboComputers" runat="server" DataTextField="ComputerName" DataValueField="ComputerID" />
<asp:LinkButton id="cmdMoveAccessory" runat="server">转移外设</asp:LinkButton>

<h3>软件</h3>
<asp:DataGrid id="dgSoftware" runat="server" AutoGenerateColumns="False" DataKeyField="SoftwareID" CellPadding="3">
  <HeaderStyle BackColor="#dddddd" Font-Bold="True" />
  <Columns>
    <asp:TemplateColumn>
      <HeaderTemplate><input type="checkbox" id="selectAllSoftware" onclick="selectAll(this)"></HeaderTemplate>
      <ItemTemplate>
        <asp:CheckBox id="chkSelect" runat="server" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:HyperLinkColumn HeaderText="软件" DataTextField="Description" DataNavigateUrlField="SoftwareID" DataNavigateUrlFormatString="javascript:compSoftware({0})" />
    <asp:BoundColumn HeaderText="版本" DataField="Version" />
    <asp:TemplateColumn HeaderText="授权">
      <ItemTemplate>
        <asp:Image id="imgApproved" runat="server" ImageUrl="../images/check.gif" AlternateText="已授权" />
      </ItemTemplate>
    </asp:TemplateColumn>
    <asp:BoundColumn HeaderText="已授权" DataField="Approved" />
  </Columns>
</asp:DataGrid>
<asp:LinkButton id="cmdAuthorize" runat="server">授权</asp:LinkButton>
<asp:LinkButton id="cmdDeauthorize" runat="server">禁止</asp:LinkButton>
<asp:LinkButton id="cmdShowAllSoftware" runat="server">显示所有软件</asp:LinkButton>

<table id="tblFootNote" runat="server" Visible="False" width="100%"><tr><td><asp:Label id="lblSysRemark" runat="server" /></td></tr></table>
</form>
</body>
</html>
