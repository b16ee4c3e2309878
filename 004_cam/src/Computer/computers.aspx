<%@ Page Language="vb" AutoEventWireup="false" EnableEventValidation="false" Codebehind="Computers.aspx.vb" Inherits="cam.Computer.Computers" %>
<html>
<head>
<title>计算机</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script src="../scripts/cam.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="../default.aspx">主页</a> &gt; <a href="search.aspx">计算机</a> &gt; 计算机记录 |
  计算机名称 <asp:TextBox id="txtFind" runat="server" /> <asp:LinkButton id="cmdFind" runat="server">寻找</asp:LinkButton></p>
<div style="display:none"><asp:Label id="lblComputerID" runat="server" Text="0" /><asp:CheckBox id="chkReload" runat="server" /><asp:CheckBox id="chkShowAllSoftware" runat="server" /></div>
<div id="divError" runat="server"><asp:Label id="lblErrorMsg" runat="server" ForeColor="Red" /></div>
<div id="divWelcome" runat="server"><p>请输入计算机名称，或在<a href="search.aspx">计算机列表</a>选择计算机。</p></div>
<div id="divContent" runat="server" Visible="False">
<h2><asp:Label id="lblComputerName" runat="server" /></h2>
<p>
  <asp:HyperLink id="lnkService" runat="server" NavigateUrl="javascript:compServiceCall()">报修</asp:HyperLink><asp:Label id="lblSep1" runat="server"> | </asp:Label>
  <asp:HyperLink id="lnkEdit" runat="server" NavigateUrl="javascript:compEdit()">修改</asp:HyperLink><asp:Label id="lblSep2" runat="server"> | </asp:Label>
  <asp:HyperLink id="lnkScan" runat="server" NavigateUrl="javascript:compScanThis('../scanner/scan.aspx')">扫瞄</asp:HyperLink><asp:Label id="lblSep3" runat="server"> | </asp:Label>
  <asp:HyperLink id="lnkSchedule" runat="server" NavigateUrl="javascript:compScanThis('../scanner/schedule.aspx')">执行时间表</asp:HyperLink><asp:Label id="lblSep4" runat="server"> | </asp:Label>
  <asp:HyperLink id="lnkLog" runat="server" NavigateUrl="javascript:compLog()">扫瞄日志</asp:HyperLink> |
  <asp:HyperLink id="lnkPrint" runat="server" NavigateUrl="javascript:compPrint()">列印</asp:HyperLink> |
  <asp:HyperLink id="lnkRefresh" runat="server" NavigateUrl="javascript:compRefresh()">更新</asp:HyperLink>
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
  <tr><td>保修合约编号</td><td><asp:Label id="lblMANo" runat="server" /></td><td>收信人 / 副本</td><td><asp:Label id="lblMailTo" runat="server" /> <asp:Label id="lblCc" runat="server" /></td></tr>
  <tr><td>备注</td><td colspan="3"><asp:Label id="lblRemark" runat="server" /></td></tr>
</table>
<p>
  <input type="button" id="cmdEditComputer" runat="server" value="修改计算机" onclick="compEdit()">
  <asp:Button id="cmdDeleteComputer" runat="server" Text="删除计算机" />
</p>

<h3>处理器</h3>
<asp:DataList id="dlCPUs" runat="server">
  <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "Description") %></ItemTemplate>
</asp:DataList>

<h3>网络卡</h3>
<asp:DataList id="dsNIC" runat="server">
  <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "NICName") %> <%# DataBinder.Eval(Container.DataItem, "MAC") %></ItemTemplate>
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

<h3><a name="drives"></a>磁盘驱动器</h3>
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
<asp:Button id="cmdDeleteDrives" runat="server" Text="删除磁盘驱动器" />

<h3><a name="peripherals"></a>外设</h3>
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
    <asp:BoundColumn HeaderText="订货单编号" DataField="PONo" />
    <asp:BoundColumn HeaderText="发票编号" DataField="InvoiceNo" />
    <asp:BoundColumn HeaderText="发票日期" DataField="PurchaseDate" DataFormatString="{0:yyyy-MM-dd}" />
    <asp:BoundColumn HeaderText="服务供货商" DataField="SIName" />
    <asp:BoundColumn HeaderText="保修合约编号" DataField="MANo" />
    <asp:BoundColumn HeaderText="保修合约终止日期" DataField="MAExpiryDate" DataFormatString="{0:yyyy-MM-dd}" />
  </Columns>
</asp:DataGrid>
<input type="button" id="cmdAddPeripheral" runat="server" value="新增外设" onclick="compAddPeripheralTo()">
<asp:Button id="cmdDeletePeripherals" runat="server" Text="删除外设" />

<h3><a name="software"></a>软件</h3>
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
<asp:Button id="cmdAuthorize" runat="server" Text="授权" />
<asp:Button id="cmdDeauthorize" runat="server" Text="禁止" />
<asp:Button id="cmdRemoveSoftware" runat="server" Text="删除软件" />
<asp:Button id="cmdShowAll" runat="server" Text="显示所有软件" />
</div>
</form>
</body>
</html>
