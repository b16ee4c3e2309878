Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Computer

''' <summary>
''' The Read page shows one computer's record and related lists, and lets the user authorize
''' software, delete drives, peripherals or CPUs, and move peripherals. Each Bind method queries
''' through objHelp and fills one control. Each action handler checks permission, changes the
''' database, rebinds the affected list and writes a system log entry.
''' </summary>
Public Class Read

    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Column 0 of this grid holds the row checkbox at Controls(1) and column 1 holds the
    ''' description hyperlink at Controls(0). DataKeys carries ComputerPeripheralID values, which
    ''' become the IN lists for delete and move.
    ''' </summary>
    Protected WithEvents dgPeripherals As System.Web.UI.WebControls.DataGrid
    Protected WithEvents cmdDeleteDrive As System.Web.UI.WebControls.LinkButton
    Protected WithEvents cmdShowAllSoftware As System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' A new Helper is created on every Page_Load. All queries and log writes go through it except
    ''' BindPeripherals, so nothing that uses it can run before Page_Load.
    ''' </summary>
    Private objHelp As Helper
    ''' <summary>
    ''' Read from REMOTE_USER on every request and passed to each AddSysLog call, so it is empty for
    ''' anonymous access.
    ''' </summary>
    Private UserName As String
    ''' <summary>
    ''' Holds the target computers for moving peripherals. Its values are ComputerIDs parsed with
    ''' Integer.Parse, and the placeholder row added by BindComputers carries 0.
    ''' </summary>
    Protected WithEvents cboComputers As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cmdMoveAccessory As System.Web.UI.WebControls.LinkButton
    Protected WithEvents cmdDeauthorize As System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' DataKeys of this grid are drive values that DeleteDriveClick treats as text and quotes,
    ''' unlike the numeric keys of the other grids.
    ''' </summary>
    Protected WithEvents dgDrives As System.Web.UI.WebControls.DataGrid
    Protected WithEvents cmdAuthorize As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblLastScan As System.Web.UI.WebControls.Label
    Protected WithEvents lnkLog As System.Web.UI.WebControls.HyperLink
    ''' <summary>
    ''' Holds the ComputerID taken from the query string. Every Bind query and delete concatenates
    ''' this label's Text, so it must hold a number before any of them run.
    ''' </summary>
    Protected WithEvents lblComputerID As System.Web.UI.WebControls.Label
    Protected WithEvents lnkPrint As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lnkAddPeripheral As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblLanguage As System.Web.UI.WebControls.Label
    Protected WithEvents lnkEdit As System.Web.UI.WebControls.HyperLink
    Protected WithEvents cmdDeletePeripheral As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblSerialNo As System.Web.UI.WebControls.Label
    Protected WithEvents lblVendor As System.Web.UI.WebControls.Label
    Protected WithEvents dlCPUs As System.Web.UI.WebControls.DataList
    Protected WithEvents dgSoftware As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblInvoiceNo As System.Web.UI.WebControls.Label
    Protected WithEvents dsNIC As System.Web.UI.WebControls.DataList
    Protected WithEvents tblFootNote As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents lblSysRemark As System.Web.UI.WebControls.Label
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents lblAssetNo As System.Web.UI.WebControls.Label
    Protected WithEvents lblPurchaseDate As System.Web.UI.WebControls.Label
    Protected WithEvents lblSystem As System.Web.UI.WebControls.Label
    Protected WithEvents lblCc As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' When unchecked, BindSoftware limits the list to rows with ShowOnComputer = 1. Only
    ''' cmdShowAllSoftware_Click sets it here.
    ''' </summary>
    Protected WithEvents chkShowAllSoftware As System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' On a postback where this is checked, Page_Load rebinds the peripheral grid and then clears
    ''' it so the reload happens once.
    ''' </summary>
    Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblPONo As System.Web.UI.WebControls.Label
    Protected WithEvents lblOwner As System.Web.UI.WebControls.Label
    Protected WithEvents lblMailTo As System.Web.UI.WebControls.Label
    Protected WithEvents lblUserName As System.Web.UI.WebControls.Label
    Protected WithEvents lblMAExpiry As System.Web.UI.WebControls.Label
    Protected WithEvents lblMAVendor As System.Web.UI.WebControls.Label
    Protected WithEvents lblMANo As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lnkClose As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblRemark As System.Web.UI.WebControls.Label
    Protected WithEvents lblMAStart As System.Web.UI.WebControls.Label
    Protected WithEvents rptDisks As System.Web.UI.WebControls.Repeater
    Protected WithEvents lblComputerName As System.Web.UI.WebControls.Label
    Protected WithEvents lblDeptName As System.Web.UI.WebControls.Label
    Protected WithEvents lblMachineType As System.Web.UI.WebControls.Label
    Protected WithEvents lblMemory As System.Web.UI.WebControls.Label
    Protected WithEvents lblStatus As System.Web.UI.WebControls.Label
    Protected WithEvents lblSite As System.Web.UI.WebControls.Label
    Protected WithEvents lblMakeModel As System.Web.UI.WebControls.Label
    Protected WithEvents lblIP As System.Web.UI.WebControls.Label
    Protected WithEvents lblBIOSDate As System.Web.UI.WebControls.Label
    Protected WithEvents lblBIOSVersion As System.Web.UI.WebControls.Label

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'Required by the Web Form Designer
        InitializeComponent()
    End Sub

#End Region

    Private Sub AddAttributes()

        ' Each onclick returns the client function's result, so a false return cancels the
        ' postback and the server Click handler never runs.
        cmdDeleteDrive.Attributes.Add( _
            "onclick", "return checkDelete('dgDrives', '删除');")

        cmdDeletePeripheral.Attributes.Add( _
            "onclick", "return checkDelete('dgPeripherals', '删除');")


        ' Authorize and deauthorize share the same client check. The server side tells them apart
        ' by which handler fires.
        cmdAuthorize.Attributes.Add( _
            "onclick", "return checkAuthorize();")
        cmdDeauthorize.Attributes.Add( _
            "onclick", "return checkAuthorize();")
        cmdMoveAccessory.Attributes.Add( _
            "onclick", "return moveAcc();")

    End Sub

    ''' <summary>
    ''' Gathers the checked software rows into a comma-separated SoftwareID list and their names,
    ''' calls AuthorizeSoftware, and rebinds the grid only on success. It logs the outcome with the
    ''' names and any error text either way. With no rows checked it does nothing and logs nothing.
    ''' </summary>
    Private Sub AuthorizeClick(ByVal IsAuthorized As Boolean)
        Dim objCheckBox As CheckBox
        Dim objDataGridItem As DataGridItem
        Dim iID As Integer
        Dim objHyperLink As HyperLink
        Dim sID As String
        Dim sPath As String
        Dim sMsg As String
        Dim sSoftware As String
        Dim ErrMsg As String = ""
        Dim LogCategory As SysLogCategory

        ' Clears earlier messages so that only errors from this action stay visible.
        lblErrorMsg.Text = ""
        divError.Visible = False

        For Each objDataGridItem In dgSoftware.Items

            ' These casts depend on the control positions inside the grid's template columns.
            ' Reordering the columns or their controls in the markup breaks them.
            objCheckBox = objDataGridItem.Cells(0).Controls(1)
            objHyperLink = objDataGridItem.Cells(1).Controls(0)
            iID = dgSoftware.DataKeys(objDataGridItem.ItemIndex)

            If objCheckBox.Checked Then
                ' sID starts as Nothing, which VB concatenation treats as empty. For example,
                ' checking IDs 5 and 9 gives "5,9," and the trailing comma is cut below.
                sID &= iID & ","
                sSoftware += objHyperLink.Text & vbCrLf
            End If

        Next

        ' VB compares Nothing equal to "", so an untouched sID also skips the whole branch.
        If sID <> "" Then

            sID = sID.Substring(0, sID.Length - 1)

            sMsg = ""
            If IsAuthorized Then
                sMsg &= "授权"
            Else
                sMsg &= "禁止"
            End If

            sMsg &= "以下软件在计算机'" & lblComputerName.Text & "' "

            ' AuthorizeSoftware reaches no Return when it catches an exception, so it yields
            ' False. The failure branch then logs with category Error and appends the ErrMsg it
            ' filled.
            If AuthorizeSoftware(sID, IsAuthorized, ErrMsg) Then
                sMsg &= "成功。"
                LogCategory = SysLogCategory.Modification
                ' Rebinding reloads the Approved column, which dgSoftware_ItemDataBound uses to
                ' recolor the rows.
                BindSoftware()
            Else
                sMsg &= "失败。"
                LogCategory = SysLogCategory.Error
            End If

            sMsg &= vbCrLf & vbCrLf
            sMsg &= sSoftware
            sMsg &= vbCrLf & vbCrLf
            If ErrMsg <> "" Then
                sMsg &= ErrMsg
            End If

            ' The log entry is written for both success and failure. LogCategory records which one
            ' happened.
            objHelp.AddSysLog(sMsg, LogCategory, UserName)

        End If

    End Sub

    ''' <summary>
    ''' Sets the Approved flag on the Software rows themselves, not on ComputerSoftware, so the
    ''' change applies to that software wherever it is listed. The result is whatever
    ''' objHelp.Execute returns. On an exception it yields False and ErrMsg, passed ByRef, receives
    ''' the message and stack trace.
    ''' </summary>
    Private Function AuthorizeSoftware(ByVal ID As String, ByVal IsAuthorized As Boolean, ByRef ErrMsg As String) As Boolean
        Dim sSQL As String

        Try

            sSQL = "UPDATE Software SET "
            If IsAuthorized Then
                sSQL &= "Approved = 1 "
            Else
                sSQL &= "Approved = 0 "
            End If
            sSQL &= "WHERE SoftwareID IN (" & ID & ")"

            Return objHelp.Execute(sSQL)

        Catch ex As Exception

            ' The caller's log gets the full detail, while the page label shows only the message.
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True

        End Try

    End Function


    ''' <summary>
    ''' Loads one Computers row with its lookup names. Status and machine type use INNER JOINs, so a
    ''' computer missing either match returns no row and the labels keep their markup text.
    ''' Department, site and maintenance vendor are LEFT joins and may be null.
    ''' </summary>
    Private Sub BindComputer()

        Dim sSQL As String
        Dim ds As DataSet
        Dim strToken() As String
        Dim sMsg As String
        Dim ErrMsg As String
        Dim index As Integer

        Try

            '''''''''''''''''''''''''''''''''''''''' BindComputer ''''''''''''''''''''''''''''''''''''''
            sSQL = "select Computers.*, DeptName, SiteName, TypeName, Status, SIName "
            sSQL &= "from Computers INNER JOIN "
            sSQL &= "ComputerStatuses ON Computers.StatusID = ComputerStatuses.StatusID INNER JOIN "
            sSQL &= "MachineTypes ON Computers.TypeID = MachineTypes.TypeID LEFT OUTER JOIN "
            sSQL &= "Depts ON Computers.DeptID = Depts.DeptID LEFT OUTER JOIN "
            sSQL &= "Sites ON Computers.SiteID = Sites.SiteID LEFT OUTER JOIN "
            sSQL &= "SI ON Computers.MAVendor = SI.SID "
            ' Relies on Page_Load having stored a numeric ID in lblComputerID before calling this.
            sSQL &= "where ComputerID = " & lblComputerID.Text

            ds = objHelp.GetDataSet(sSQL)

            Dim objDataTable As DataTable
            Dim objDataRow As DataRow

            objDataTable = ds.Tables(0)

            ' With no matching row nothing is assigned, and the other Bind calls still run against
            ' the same ID.
            If objDataTable.Rows.Count > 0 Then
                objDataRow = objDataTable.Rows(0)

                ' Each column is assigned only when it is not DBNull, because assigning DBNull to
                ' Text would throw.
                If Not objDataRow.IsNull("TypeName") Then lblMachineType.Text = objDataRow("TypeName")
                If Not objDataRow.IsNull("ComputerName") Then lblComputerName.Text = objDataRow("ComputerName")
                If Not objDataRow.IsNull("UserName") Then lblUserName.Text = objDataRow("UserName")

                If Not objDataRow.IsNull("DeptName") Then lblDeptName.Text = objDataRow("DeptName")

                If Not objDataRow.IsNull("SiteName") Then lblSite.Text = objDataRow("SiteName")

                If Not objDataRow.IsNull("SerialNo") Then lblSerialNo.Text = objDataRow("SerialNo")

                If Not objDataRow.IsNull("Memory") Then lblMemory.Text = objDataRow("Memory")

                If Not objDataRow.IsNull("MailTo") Then lblMailTo.Text = objDataRow("MailTo")
                If Not objDataRow.IsNull("Cc") Then lblCc.Text = objDataRow("Cc")
                If Not objDataRow.IsNull("Language") Then lblLanguage.Text = objDataRow("Language")

                If Not objDataRow.IsNull("Status") Then lblStatus.Text = objDataRow("Status")

                If Not objDataRow.IsNull("AssetNo") Then lblAssetNo.Text = objDataRow("AssetNo")

                If Not objDataRow.IsNull("Owner") Then lblOwner.Text = objDataRow("Owner")

                If Not objDataRow.IsNull("PurchaseDate") Then
                    ' The "D" format gives the long date pattern of the server's current culture.
                    ' The same applies to the maintenance dates below.
                    lblPurchaseDate.Text = Format(objDataRow("PurchaseDate"), "D")
                End If

                If Not objDataRow.IsNull("InvoiceNo") Then lblInvoiceNo.Text = objDataRow("InvoiceNo")

                If Not objDataRow.IsNull("Vendor") Then lblVendor.Text = objDataRow("Vendor")

                If Not objDataRow.IsNull("MAStartDate") Then
                    lblMAStart.Text = Format(objDataRow("MAStartDate"), "D")
                End If
                If Not objDataRow.IsNull("MAExpiryDate") Then
                    lblMAExpiry.Text = Format(objDataRow("MAExpiryDate"), "D")
                End If
                If Not objDataRow.IsNull("MANo") Then lblMANo.Text = objDataRow("MANo")
                If Not objDataRow.IsNull("SIName") Then lblMAVendor.Text = objDataRow("SIName")
                If Not objDataRow.IsNull("PONo") Then lblPONo.Text = objDataRow("PONo")
                ' Remarks are HTML-encoded before the carriage returns become <BR>, so stored
                ' markup shows as text. "a\r\nb" becomes "a<BR>\nb", and the line feed left behind
                ' does not affect the rendering.
                If Not objDataRow.IsNull("Remarks") Then lblRemark.Text = Server.HtmlEncode(Convert.ToString(objDataRow("Remarks"))).Replace(vbCr, "<BR>")

                If Not objDataRow.IsNull("BIOSDate") Then lblBIOSDate.Text = Convert.ToDateTime(objDataRow("BIOSDate")).ToString("D")
                If Not objDataRow.IsNull("BIOSVersion") Then lblBIOSVersion.Text = objDataRow("BIOSVersion")

                ' Make gets a trailing space and Model is appended, and the Trim removes stray
                ' spaces. Make "X" with a null Model shows "X", and a null Make with Model "Y"
                ' shows "Y" after any text already in the label.
                If Not objDataRow.IsNull("Make") Then lblMakeModel.Text = objDataRow("Make") & " "
                If Not objDataRow.IsNull("Model") Then lblMakeModel.Text &= objDataRow("Model")
                lblMakeModel.Text = lblMakeModel.Text.Trim

                ' The system text is built as OS, then " Build " plus Build, then the service
                ' pack, trimming after each step. "W", "10", "SP1" gives "W Build 10 SP1".
                If Not objDataRow.IsNull("OS") Then lblSystem.Text = objDataRow("OS")
                If Not objDataRow.IsNull("Build") Then
                    lblSystem.Text &= " Build " & objDataRow("Build")
                    lblSystem.Text = lblSystem.Text.Trim
                End If
                If Not objDataRow.IsNull("ServicePack") Then
                    lblSystem.Text &= " " & objDataRow("ServicePack")
                    lblSystem.Text = lblSystem.Text.Trim
                End If

                If Not objDataRow.IsNull("IP") Then
                    ' The IP column holds space-separated addresses, and each one gets its own
                    ' line. "A B" renders as "A<br>B<br>". Consecutive spaces produce empty tokens
                    ' and therefore extra <br> tags.
                    strToken = Split(objDataRow("IP"), " ")
                    For index = LBound(strToken) To UBound(strToken)
                        lblIP.Text &= strToken(index).Trim & "<br>"
                    Next
                End If

                objDataRow = Nothing
            End If

            objDataTable = Nothing
            '''''''''''''''''''''''''''''''''''''''' BindComputer ''''''''''''''''''''''''''''''''''''''

        Catch ex As Exception

            ' The failure is logged with its stack trace and only the message is shown. Page_Load
            ' goes on calling the remaining Bind methods.
            sMsg = "读取计算机记录失败。"
            sMsg &= vbCrLf & vbCrLf & (ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True

        End Try

    End Sub

    ''' <summary>
    ''' Fills the move-target list with every other computer plus a placeholder row whose ID is 0.
    ''' The UNION also removes duplicate ID and name pairs, and ORDER BY sorts the placeholder among
    ''' the names by its text.
    ''' </summary>
    Private Sub BindComputers()
        Dim sSQL As String
        Dim ds As DataSet
        Dim sMsg As String

        Try

            '''''''''''''''''''''''''''''''''''''''' BindComputers ''''''''''''''''''''''''''''''''''''''
            sSQL = "select ComputerID, ComputerName from Computers "
            ' Excluding the current computer keeps it out of the move targets.
            sSQL &= "where ComputerID <> " & lblComputerID.Text
            sSQL &= " UNION "
            sSQL &= "SELECT 0, N'< 选择计算机 >' "
            sSQL &= "order by ComputerName"
            ds = objHelp.GetDataSet(sSQL)
            cboComputers.DataSource = ds
            cboComputers.DataBind()
            '''''''''''''''''''''''''''''''''''''''' BindComputers ''''''''''''''''''''''''''''''''''''''

        Catch ex As Exception

            sMsg = "读取计算机记录失败。"
            sMsg &= vbCrLf & vbCrLf & (ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True

        End Try

    End Sub

    Private Sub BindCPU()
        Dim ds As DataSet
        Dim sMsg As String
        Dim sSQL As String

        Try

            ' CPUs are bound as they are stored. Deletion happens per item through
            ' dlCPUs_DeleteCommand, keyed by the list's DataKeys.
            sSQL = "select * from CPUs where ComputerID = " & lblComputerID.Text

            ds = objHelp.GetDataSet(sSQL)
            dlCPUs.DataSource = ds
            dlCPUs.DataBind()

        Catch ex As Exception

            sMsg = "读取处理器列表在计算机" & lblComputerName.Text & "失败。"
            sMsg &= vbCrLf & vbCrLf & (ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True

        End Try

    End Sub

    ''' <summary>
    ''' Binds the disk repeater with each capacity scaled to MB or GB. When the partitions on a disk
    ''' add up to more than the disk's recorded Capacity, that sum is shown instead. The divisor is
    ''' always chosen from the disk's own Capacity.
    ''' </summary>
    Private Sub BindDisks()
        Dim sSQL As String
        Dim ds As DataSet
        Dim sMsg As String

        Try

            sSQL = "select DiskID, Model, Interface, "
            sSQL &= "CASE "
            sSQL &= "WHEN (SELECT SUM(Capacity) FROM Partitions WHERE DiskID = Disks.DiskID) > Capacity THEN "
            ' Example: a Capacity of 500*1024^3 bytes with smaller partitions shows 500 GB. A
            ' Capacity of 536870912 is below 1 GiB, so it shows 512 MB.
            sSQL &= "(SELECT SUM(Capacity) FROM Partitions WHERE DiskID = Disks.DiskID) / (CASE WHEN Capacity < (1024 * 1024 * 1024) THEN (1024 * 1024) ELSE (1024 * 1024 * 1024) END) "
            sSQL &= "ELSE "
            sSQL &= "CASE "
            sSQL &= "WHEN Capacity < (1024 * 1024 * 1024) THEN "
            sSQL &= "Capacity / (1024 * 1024) "
            sSQL &= "ELSE Capacity / (1024 * 1024 * 1024) "
            sSQL &= "END "
            sSQL &= "END AS Capacity, "
            ' Unit follows the disk's Capacity only, so it stays consistent with the divisor used
            ' above even when the partition sum is displayed.
            sSQL &= "CASE WHEN Capacity < (1024 * 1024 * 1024) THEN 'MB' ELSE 'GB' END AS Unit "
            sSQL &= "from Disks "
            sSQL &= "where ComputerID = " & lblComputerID.Text
            sSQL &= " ORDER BY DeviceID"

            ds = objHelp.GetDataSet(sSQL)
            rptDisks.DataSource = ds
            ' Per-disk partition rows come from BindPartitions, which returns a DataSet instead of
            ' binding a control.
            rptDisks.DataBind()

        Catch ex As Exception

            sMsg = "User retrieve disk list of computer " & lblComputerName.Text & " failed."
            sMsg &= vbCrLf & vbCrLf & (ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True

        End Try

    End Sub

    Private Sub BindDrives()
        Dim ds As DataSet
        Dim sMsg As String
        Dim sSQL As String

        Try

            sSQL = "SELECT * FROM Drives WHERE ComputerID = " & lblComputerID.Text
            ds = objHelp.GetDataSet(sSQL)
            dgDrives.DataSource = ds
            dgDrives.DataBind()

        Catch ex As Exception

            sMsg = "读取磁盘驱动器列表在计算机" & lblComputerName.Text & "失败。"
            sMsg &= vbCrLf & vbCrLf & (ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True

        End Try

    End Sub

    ''' <summary>
    ''' Finds the newest ScanLog entry with status 'Computer Scan' for this computer. It matches on
    ''' the name, so it must run after BindComputer has filled lblComputerName. With no entry, the
    ''' label keeps its markup text.
    ''' </summary>
    Private Sub BindLastLogTime()
        Dim sSQL As String
        Dim dt As DataTable
        Dim sMsg As String

        Try
            sSQL = "SELECT TOP 1 LogTime "
            sSQL &= "FROM ScanLog "
            ' Single quotes are doubled so that a computer name containing an apostrophe stays
            ' inside the SQL string literal.
            sSQL &= "WHERE ComputerName = '" & lblComputerName.Text.Replace("'", "''") & "' AND "
            sSQL &= "Status = 'Computer Scan' "
            sSQL &= "ORDER BY LogTime DESC "

            dt = objHelp.GetDataSet(sSQL).Tables(0)
            If dt.Rows.Count > 0 Then
                lblLastScan.Text = Convert.ToDateTime(dt.Rows(0)(0)).ToString("yyyy-MM-dd HH:mm")
            End If
            dt = Nothing

        Catch ex As Exception
            sMsg = "读取上次扫瞄时间在计算机" & lblComputerName.Text & "失败。"
            sMsg &= vbCrLf & vbCrLf & (ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try

    End Sub

    ''' <summary>
    ''' Binds network cards only when the NIC table exists. When the MAC column exists, the MAC is
    ''' appended to the name in parentheses.
    ''' </summary>
    Private Sub BindNIC()
        Dim ds As DataSet
        Dim sMsg As String
        Dim sSQL As String

        If Not NICTableExist() Then
            Exit Sub
        End If

        Try

            sSQL = "SELECT NICID, NICName "
            If objHelp.NicMacColumnExist() Then
                ' The appended text is " (" + MAC + ")". With a null MAC the concatenation is null
                ' and ISNULL turns it into "", so "Eth" with MAC "M" shows "Eth (M)" and "Eth"
                ' with no MAC shows "Eth".
                sSQL &= "+ ISNULL(' (' + MAC + ')', '') AS NICName "
            End If
            sSQL &= "FROM NIC "
            sSQL &= " WHERE (ComputerID = " & lblComputerID.Text & ")"
            ds = objHelp.GetDataSet(sSQL)
            dsNIC.DataSource = ds
            dsNIC.DataBind()

        Catch ex As Exception

            sMsg = "读取网络卡列表在计算机" & lblComputerName.Text & "失败。"
            sMsg &= vbCrLf & vbCrLf & (ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True

        End Try

    End Sub

    ''' <summary>
    ''' Returns the partitions of one disk with capacity in MB or GB and Perc, the partition's share
    ''' of the disk capped at 1. On an exception it logs, shows the message and returns Nothing.
    ''' </summary>
    Public Function BindPartitions(ByVal DiskID As Integer) As DataSet

        Dim sSQL As String
        Dim ds As DataSet
        Dim sMsg As String

        Try

            sSQL = "SELECT FileSystem, Drive, "
            sSQL &= "CASE "
            sSQL &= "WHEN Partitions.Capacity < (1024 * 1024 * 1024) THEN "
            sSQL &= "Partitions.Capacity / (1024 * 1024) "
            sSQL &= "ELSE Partitions.Capacity / (1024 * 1024 * 1024) "
            sSQL &= "END AS Capacity, "
            sSQL &= "CASE "
            sSQL &= "WHEN Partitions.Capacity < (1024 * 1024 * 1024) THEN "
            sSQL &= "'MB' "
            sSQL &= "ELSE 'GB' "
            sSQL &= "END AS Unit, "
            sSQL &= "CASE "
            ' Perc feeds rptPartition_DataBound as a bar width. The cap keeps a partition recorded
            ' larger than its disk at 100%.
            sSQL &= "WHEN Partitions.Capacity > Disks.Capacity THEN 1 "
            sSQL &= "ELSE Partitions.Capacity / Disks.Capacity "
            sSQL &= "END AS Perc "
            sSQL &= "FROM Partitions INNER JOIN "
            sSQL &= "Disks ON Partitions.DiskID = Disks.DiskID "
            sSQL &= "WHERE Partitions.DiskID = " & DiskID
            sSQL &= " ORDER BY Partitions.DeviceID"

            ds = objHelp.GetDataSet(sSQL)

            Return ds

        Catch ex As Exception

            sMsg = "User retrieve partition list of computer " & lblComputerName.Text & " failed."
            sMsg &= vbCrLf & vbCrLf & (ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True

        End Try

    End Function

    ''' <summary>
    ''' Binds the peripherals attached to this computer. All three lookup joins are INNER joins, so
    ''' a peripheral with no brand or category row is not listed. It uses its own Helper instance,
    ''' while the catch logs through objHelp.
    ''' </summary>
    Private Sub BindPeripherals()
        Dim ds As DataSet
        Dim objHelper As Helper
        Dim sMsg As String
        Dim sSQL As String

        Try
            'Search peripherals based on Computer ID
            sSQL = "SELECT ComputerPeripheralID, SerialNo, Vendor, PONo, InvoiceNo, PurchaseDate, "
            sSQL &= "AssetNo, SIName, MAStartDate, MAExpiryDate, MANo, "
            ' Brand, description and category are joined with spaces, so a null in any of them
            ' makes the whole Description null.
            sSQL &= "Brand + N' ' + Description + N' ' + Category AS Description "
            sSQL &= "FROM ComputerPeripherals cp INNER JOIN "
            sSQL &= "Peripherals p ON cp.PeripheralID = p.PeripheralID INNER JOIN "
            sSQL &= "Brands ON p.BrandID = Brands.BrandID INNER JOIN "
            sSQL &= "Cats ON p.CatID = Cats.CatID LEFT OUTER JOIN "
            sSQL &= "SI ON cp.MAVendor = SI.SID "
            sSQL &= "WHERE ComputerID = " & lblComputerID.Text

            objHelper = New Helper()
            ds = objHelper.GetDataSet(sSQL)
            dgPeripherals.DataSource = ds
            dgPeripherals.DataBind()

        Catch ex As Exception
            sMsg = "读取外设列表在计算机" & lblComputerName.Text & "失败。"
            sMsg &= vbCrLf & vbCrLf & (ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Binds the installed software for this computer. Approved becomes the text 'yes' only when
    ''' the flag is 1 and null otherwise, and dgSoftware_ItemDataBound reads that column to mark
    ''' unapproved rows.
    ''' </summary>
    Private Sub BindSoftware()
        Dim ds As DataSet
        Dim sMsg As String
        Dim sSQL As String

        Try
            sSQL = "select cs.SoftwareID, [Description], Version, "
            sSQL &= "CASE Approved WHEN 1 THEN 'yes' END as Approved "
            sSQL &= "from ComputerSoftware cs INNER JOIN "
            sSQL &= "Software ON cs.SoftwareID = Software.SoftwareID "
            sSQL &= "where ComputerID = " & lblComputerID.Text

            ' Without show-all, only rows flagged ShowOnComputer = 1 appear.
            If chkShowAllSoftware.Checked = False Then
                sSQL &= "AND ShowOnComputer = 1 "
            End If

            sSQL &= " order by Description"
            ds = objHelp.GetDataSet(sSQL)
            dgSoftware.DataSource = ds
            dgSoftware.DataBind()
        Catch ex As Exception
            sMsg = "读取已安装软件在计算机" & lblComputerName.Text & "失败。"
            sMsg &= vbCrLf & vbCrLf & (ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Permission is checked again on the server at click time, not inferred from the button being
    ''' visible. On denial the attempt is logged under Security and the authorize controls and
    ''' checkbox column are hidden.
    ''' </summary>
    Private Sub cmdAuthorize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAuthorize.Click
        Dim objSecurity As Security
        Dim sMsg As String

        objSecurity = New Security()

        If objSecurity.GetPermission(Task.SoftwareAuthorization) Then
            AuthorizeClick(True)
        Else
            lblErrorMsg.Text = "授权软件被拒绝"
            divError.Visible = True
            sMsg = "授权软件被拒绝。"

            objHelp.AddSysLog(sMsg, SysLogCategory.Security, UserName)
            cmdAuthorize.Visible = False
            cmdDeauthorize.Visible = False
            dgSoftware.Columns(0).Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Mirrors cmdAuthorize_Click with IsAuthorized False. It uses the same SoftwareAuthorization
    ''' permission and the same denial handling.
    ''' </summary>
    Private Sub cmdDeauthorize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeauthorize.Click
        Dim objSecurity As Security
        Dim sMsg As String

        objSecurity = New Security()

        If objSecurity.GetPermission(Task.SoftwareAuthorization) Then
            AuthorizeClick(False)
        Else
            lblErrorMsg.Text = "禁止软件被拒绝"
            divError.Visible = True
            sMsg = "禁止软件被拒绝。"

            objHelp.AddSysLog(sMsg, SysLogCategory.Security, UserName)
            cmdAuthorize.Visible = False
            cmdDeauthorize.Visible = False
            dgSoftware.Columns(0).Visible = False
        End If

    End Sub

    ''' <summary>
    ''' The drive delete is gated on ComputerDriveDelete. Denial logs a Security entry and hides
    ''' both the button and the checkbox column so no further selection can be made.
    ''' </summary>
    Private Sub cmdDeleteDrive_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeleteDrive.Click
        Dim objSecurity As Security
        Dim sMsg As String

        objSecurity = New Security

        If objSecurity.GetPermission(Task.ComputerDriveDelete) Then
            DeleteDriveClick()
        Else
            lblErrorMsg.Text = "删除磁盘驱动器被拒绝"
            divError.Visible = True
            sMsg = "删除磁盘驱动器在计算机被拒绝。"

            objHelp.AddSysLog(sMsg, SysLogCategory.Security, UserName)
            cmdDeleteDrive.Visible = False
            dgDrives.Columns(0).Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Denial also hides the add-peripheral link, not just the delete controls.
    ''' </summary>
    Private Sub cmdDeletePeripheral_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeletePeripheral.Click
        Dim objSecurity As Security
        Dim sMsg As String

        objSecurity = New Security

        If objSecurity.GetPermission(Task.ComputerPeripheralDelete) Then
            DeletePeripheralClick()
        Else
            lblErrorMsg.Text = "删除外设在计算机被拒绝"
            divError.Visible = True
            sMsg = "删除外设在计算机被拒绝。"

            objHelp.AddSysLog(sMsg, SysLogCategory.Security, UserName)
            lnkAddPeripheral.Visible = False
            cmdDeletePeripheral.Visible = False
            dgPeripherals.Columns(0).Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Collects the checked peripheral link IDs and their names. Only when something is selected
    ''' does it check edit permission, refuse the move if a conflict exists on the target, then
    ''' reassign and rebind. Exceptions, including an unparsable target value, land in the Catch and
    ''' are logged.
    ''' </summary>
    Private Sub cmdMoveAccessory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMoveAccessory.Click
        Dim objCheckBox As CheckBox
        Dim objDataGridItem As DataGridItem
        Dim objHyperLink As HyperLink
        Dim sID As String
        Dim iID As Integer
        Dim sAcc As String
        Dim objSecurity As Security
        Dim sMsg As String

        Try
            sAcc = ""
            For Each objDataGridItem In dgPeripherals.Items
                ' This relies on the same cell layout as DeletePeripheralClick, with the checkbox
                ' at Controls(1) of cell 0 and the link at Controls(0) of cell 1.
                objCheckBox = objDataGridItem.Cells(0).Controls(1)
                objHyperLink = objDataGridItem.Cells(1).Controls(0)
                If objCheckBox.Checked Then
                    iID = dgPeripherals.DataKeys(objDataGridItem.ItemIndex)
                    sID &= iID & ","
                    sAcc &= objHyperLink.Text & vbCrLf
                End If
            Next

            If sID <> "" Then

                sID = sID.Substring(0, sID.Length - 1)

                objSecurity = New Security()
                If objSecurity.GetPermission(Task.ComputerPeripheralEdit) Then

                    ' The move is all or nothing. If any selected peripheral already exists on the
                    ' target, nothing is moved and the conflicts are listed in lblErrorMsg.
                    If Not ComputerPeripheralExist(sID) Then
                        If MovePeripheral(sID) Then
                            BindPeripherals()
                        End If
                    End If
                Else
                    lblErrorMsg.Text = "转移外设至其他计算机被拒绝"
                    divError.Visible = True
                    sMsg = "转移外设至其他计算机被拒绝。"

                    objHelp.AddSysLog(sMsg, SysLogCategory.Security, UserName)
                    lnkAddPeripheral.Visible = False
                    cmdDeletePeripheral.Visible = False
                    cmdMoveAccessory.Visible = False
                    dgPeripherals.Columns(0).Visible = False
                    ' Leaves right after hiding the controls, so the denial path never reaches the
                    ' Catch.
                    Exit Sub
                End If
            End If

        Catch ex As Exception
            sMsg = "转移外设至另一计算机失败。 "
            sMsg &= vbCrLf & vbCrLf & (ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try

    End Sub

    ''' <summary>
    ''' Setting the checkbox makes later rebinds, such as after authorizing, keep showing all
    ''' software. The button is hidden because nothing here switches back.
    ''' </summary>
    Private Sub cmdShowAllSoftware_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdShowAllSoftware.Click

        chkShowAllSoftware.Checked = True
        cmdShowAllSoftware.Visible = False
        BindSoftware()

    End Sub

    ''' <summary>
    ''' Checks whether the computer chosen in cboComputers already has a row for the same
    ''' PeripheralID as any of the selected link rows. For example, if links 12 and 15 point to
    ''' peripherals 3 and 7 and the target has 7, one name is listed and the result is True.
    ''' Otherwise the function returns its default False.
    ''' </summary>
    Private Function ComputerPeripheralExist(ByVal sID As String) As Boolean
        Dim sSQL As String
        Dim dt As DataTable
        Dim dr As DataRow

        sSQL = "Select Brand + N' ' + Description + N' ' + Category "
        sSQL &= "FROM ComputerPeripherals cp INNER JOIN "
        sSQL &= "Peripherals p ON cp.PeripheralID = p.PeripheralID INNER JOIN "
        sSQL &= "Brands b ON p.BrandID = b.BrandID INNER JOIN "
        sSQL &= "Cats c ON p.CatID = c.CatID "
        ' Integer.Parse throws on a non-numeric value. The placeholder's 0 parses and matches no
        ' real computer rows.
        sSQL &= "WHERE ComputerID = " & Integer.Parse(cboComputers.SelectedValue) & " AND "
        sSQL &= "cp.PeripheralID IN ("
        sSQL &= "SELECT PeripheralID FROM ComputerPeripherals "
        sSQL &= "WHERE ComputerPeripheralID IN (" & sID & ") "
        sSQL &= ")"
        dt = objHelp.GetDataSet(sSQL).Tables(0)
        If dt.Rows.Count > 0 Then
            ' The list is appended to any text already in the label, not written over it.
            lblErrorMsg.Text &= "以下外设不能转移至目标计算机因为有关外设已经存在"
            lblErrorMsg.Text &= "<ul>"
            For Each dr In dt.Rows
                lblErrorMsg.Text &= "<li>" & dr(0) & "</li>"
            Next
            lblErrorMsg.Text = lblErrorMsg.Text & "</ul>"
            ComputerPeripheralExist = True
        Else
            dt = Nothing
        End If

    End Function

    ''' <summary>
    ''' Deletes the checked drives. Their keys are quoted and comma-joined, for example "'C:','D:'",
    ''' because the keys are text. A readable line per drive is built from the grid cells for the
    ''' log, and the list is rebound only on success.
    ''' </summary>
    Private Sub DeleteDriveClick()
        Dim objCheckBox As CheckBox
        Dim objDataGridItem As DataGridItem
        Dim sID As String
        Dim sText As String = ""
        Dim sDrives As String
        Dim ErrMsg As String = ""
        Dim sMsg As String = ""
        Dim LogCategory As SysLogCategory

        lblErrorMsg.Text = ""
        divError.Visible = False

        For Each objDataGridItem In dgDrives.Items

            objCheckBox = objDataGridItem.Cells(0).Controls(1)
            sID = dgDrives.DataKeys(objDataGridItem.ItemIndex)

            If objCheckBox.Checked Then
                sText &= "'" & sID & "',"

                ' Cells 1 to 4 are read by position as plain cell text, so the log wording depends
                ' on the grid's column order.
                sDrives &= objDataGridItem.Cells(1).Text & ", "
                sDrives &= objDataGridItem.Cells(2).Text & ", "
                sDrives &= "Total Space: " & objDataGridItem.Cells(3).Text & ", "
                sDrives &= "Free Space: " & objDataGridItem.Cells(4).Text
                sDrives &= vbCrLf
            End If
        Next

        If sText <> "" Then
            sText = sText.Substring(0, sText.Length - 1)
            sMsg = "删除以下磁盘驱动器在计算机'" & lblComputerName.Text & "' "

            If DeleteDrives(sText, ErrMsg) Then
                sMsg &= "成功。"
                LogCategory = SysLogCategory.Modification
                BindDrives()
            Else
                sMsg &= "失败。"
                LogCategory = SysLogCategory.Error
            End If

            sMsg &= vbCrLf & vbCrLf
            sMsg &= sDrives
            sMsg &= vbCrLf & vbCrLf
            If ErrMsg <> "" Then
                sMsg &= ErrMsg
            End If

            objHelp.AddSysLog(sMsg, LogCategory, UserName)
        End If

    End Sub

    ''' <summary>
    ''' The DELETE is also filtered on this ComputerID, so drives with the same value on other
    ''' computers are untouched. Like the other action helpers, it returns False and fills ErrMsg
    ''' when an exception occurs.
    ''' </summary>
    Private Function DeleteDrives(ByVal ID As String, ByRef ErrMsg As String) As Boolean
        Dim sSQL As String

        Try
            sSQL = "DELETE FROM Drives WHERE "
            sSQL &= "ComputerID = " & lblComputerID.Text & " AND "
            sSQL &= "Drive IN (" & ID & ")"
            Return objHelp.Execute(sSQL)
        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Removes only the ComputerPeripherals link rows. The Peripherals rows they point to stay in
    ''' place.
    ''' </summary>
    Private Function DeletePeripheral(ByVal ID As String, ByRef ErrMsg As String) As Boolean
        Dim sSQL As String

        Try
            sSQL = "DELETE FROM ComputerPeripherals WHERE ComputerPeripheralID IN (" & ID & ")"
            Return objHelp.Execute(sSQL)
        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Follows the same collect, act, rebind and log pattern as AuthorizeClick, using dgPeripherals
    ''' and DeletePeripheral.
    ''' </summary>
    Private Sub DeletePeripheralClick()
        Dim objCheckBox As CheckBox
        Dim objDataGridItem As DataGridItem
        Dim iID As Integer
        Dim objHyperLink As HyperLink
        Dim sID As String
        Dim sText As String
        Dim ErrMsg As String = ""
        Dim sMsg As String
        Dim LogCategory As SysLogCategory

        lblErrorMsg.Text = ""
        divError.Visible = False

        For Each objDataGridItem In dgPeripherals.Items

            objCheckBox = objDataGridItem.Cells(0).Controls(1)
            objHyperLink = objDataGridItem.Cells(1).Controls(0)

            iID = dgPeripherals.DataKeys(objDataGridItem.ItemIndex)

            If objCheckBox.Checked Then
                sID &= iID & ","
                sText &= objHyperLink.Text & vbCrLf
            End If

        Next

        If sID <> "" Then

            sID = sID.Substring(0, sID.Length - 1)

            sMsg = "删除以下外设在计算机'" & lblComputerName.Text & "' "
            If DeletePeripheral(sID, ErrMsg) Then
                sMsg &= "成功。"
                LogCategory = SysLogCategory.Modification
                BindPeripherals()
            Else
                sMsg &= "失败。"
                LogCategory = SysLogCategory.Error
            End If

            sMsg &= vbCrLf & vbCrLf
            sMsg &= sText
            sMsg &= vbCrLf & vbCrLf
            If ErrMsg <> "" Then
                sMsg &= ErrMsg
            End If

            objHelp.AddSysLog(sMsg, LogCategory, UserName)

        End If

    End Sub

    ''' <summary>
    ''' ItemIndex is -1 for header and footer items, so only data rows get the client highlight
    ''' handler tied to their select-all name.
    ''' </summary>
    Private Sub dgDrives_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgDrives.ItemDataBound

        Dim objCheckBox As CheckBox

        If e.Item.ItemIndex >= 0 Then
            objCheckBox = e.Item.Cells(0).Controls(1)
            objCheckBox.Attributes.Add( _
                    "onclick", "setTDColor(this, 'selectAllDrives')")
        End If
    End Sub

    Private Sub dgPeripherals_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgPeripherals.ItemDataBound
        Dim objCheckBox As CheckBox

        If e.Item.ItemIndex >= 0 Then
            objCheckBox = e.Item.Cells(0).Controls(1)
            objCheckBox.Attributes.Add( _
                    "onclick", "setTDColor(this, 'selectAllPeripherals')")

        End If
    End Sub

    ''' <summary>
    ''' Cell 4 holds the Approved text. Any row without "yes" gets a red link and its cell 3 image
    ''' hidden, while approved rows keep their default look.
    ''' </summary>
    Private Sub dgSoftware_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgSoftware.ItemDataBound
        Dim objImage As Image
        Dim objCheckBox As CheckBox
        Dim objHyperLink As HyperLink

        If e.Item.ItemIndex >= 0 Then
            objCheckBox = e.Item.Cells(0).Controls(1)
            objHyperLink = e.Item.Cells(1).Controls(0)
            objImage = e.Item.Cells(3).Controls(1)

            objCheckBox.Attributes.Add( _
                    "onclick", "setTDColor(this, 'selectAllSoftware')")

            If e.Item.Cells(4).Text.ToLower = "yes" Then
            Else
                objHyperLink.ForeColor = System.Drawing.Color.Red
                objImage.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes one CPU by its DataKeys ID and rebinds only if Execute reports success. The Finally
    ''' always writes the log. If Execute returns False without throwing, LogCategory keeps its
    ''' default value and the message carries no outcome.
    ''' </summary>
    Private Sub dlCPUs_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataListCommandEventArgs) Handles dlCPUs.DeleteCommand
        Dim sSQL As String
        Dim lblCPU As Label
        Dim sMsg As String
        Dim LogCategory As SysLogCategory

        lblCPU = e.Item.FindControl("lblCPU")

        sMsg = "删除处理器"
        ' The CPU name is added only when the item template contains lblCPU.
        If Not lblCPU Is Nothing Then sMsg &= "'" & lblCPU.Text & "' "
        sMsg &= "在计算机'" & lblComputerName.Text & "' "

        Try
            sSQL = "DELETE FROM CPUs WHERE CPUID = " & dlCPUs.DataKeys(e.Item.ItemIndex)
            If objHelp.Execute(sSQL) Then
                LogCategory = SysLogCategory.Modification

                sMsg &= "成功。" & vbCrLf
                BindCPU()
            End If
        Catch ex As Exception
            LogCategory = SysLogCategory.Error
            sMsg &= "失败。"
            sMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        Finally
            objHelp.AddSysLog(sMsg, LogCategory, UserName)
        End Try
    End Sub

    ''' <summary>
    ''' Header and footer items are skipped. Each data item's delete image gets a confirm dialog,
    ''' and a false answer cancels the postback.
    ''' </summary>
    Private Sub dlCPUs_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs) Handles dlCPUs.ItemDataBound
        Dim cmdDeleteCPU As ImageButton

        If e.Item.ItemIndex >= 0 Then
            cmdDeleteCPU = e.Item.FindControl("cmdDeleteCPU")

            If Not cmdDeleteCPU Is Nothing Then
                cmdDeleteCPU.Attributes.Add( _
                    "onclick", "return confirm('你确定要删除所选择的项目吗？')")

            End If
        End If
    End Sub

    ''' <summary>
    ''' Reassigns the selected link rows to the chosen computer. It has no Try of its own, so errors
    ''' propagate to the Catch in cmdMoveAccessory_Click.
    ''' </summary>
    Private Function MovePeripheral(ByVal sID As String) As Boolean
        Dim sSQL As String

        sSQL = "UPDATE ComputerPeripherals SET "
        sSQL &= "ComputerID = " & Integer.Parse(cboComputers.SelectedValue)
        sSQL &= " WHERE ComputerPeripheralID IN (" & sID & ")"

        Return objHelp.Execute(sSQL)
    End Function

    ''' <summary>
    ''' sp_tables returns one row per matching table, so no rows means no NIC table. On an exception
    ''' the function returns the default False and BindNIC skips binding.
    ''' </summary>
    Private Function NICTableExist() As Boolean
        Dim ds As DataSet
        Dim sSQL As String

        Try
            sSQL = "exec sp_tables NIC"
            ds = objHelp.GetDataSet(sSQL)
            Return ds.Tables(0).Rows.Count > 0

        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try

    End Function

    ''' <summary>
    ''' On the first request it sets up the script hooks, checks security, shows the footnote and,
    ''' given a numeric ComputerID, binds every section. On postbacks only the reload flag is
    ''' handled here, and the action handlers run afterwards.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        objHelp = New Helper()
        UserName = Request.ServerVariables("REMOTE_USER")

        lblErrorMsg.Text = ""

        ' Control state from the first request comes back from view state, so the binds here are
        ' not repeated on postbacks.
        If Not Page.IsPostBack Then

            AddAttributes()
            Secure()

            '*************************** Foot Note ***********************************
            If objHelp.GetDefaultValue(Config.ShowComputerFootNote) <> "" Then
                If CType(objHelp.GetDefaultValue(Config.ShowComputerFootNote), Boolean) Then
                    tblFootNote.Visible = True
                    ' Configured line breaks become <br> so the footnote keeps them in HTML.
                    lblSysRemark.Text = objHelp.GetDefaultValue(Config.ComputerFootNote).Replace(vbCrLf, "<br>")
                End If
            End If
            '*************************** Foot Note ***********************************

            If Not Request.QueryString("ComputerID") Is Nothing Then
                ' The IsNumeric gate decides whether any per-computer binding happens. Without it,
                ' every section keeps its markup defaults.
                If IsNumeric(Request.QueryString("ComputerID")) Then

                    lblComputerID.Text = Request.QueryString("ComputerID")
                    ' The ID is appended as-is to whatever URL the markup gave the edit link.
                    lnkEdit.NavigateUrl &= Request.QueryString("ComputerID")
                    ' BindComputer runs first because later calls use lblComputerName, both for
                    ' the scan-time lookup and in their error messages.
                    BindComputer()
                    BindLastLogTime()
                    BindCPU()
                    BindNIC()
                    BindDrives()
                    BindPeripherals()
                    BindSoftware()

                    ' Disk binding runs only when the helper reports that disk data exists.
                    If objHelp.DiskExist() Then
                        BindDisks()
                    End If
                End If
            End If

            ' The computer list is bound whether or not a valid ID was supplied.
            BindComputers()
            ' This runs after Secure and overrides its setting. The move controls show only when
            ' there are peripherals to move and the user has edit permission.
            cboComputers.Visible = dgPeripherals.Items.Count > 0 AndAlso New Security().GetPermission(Task.ComputerPeripheralEdit)
            cmdMoveAccessory.Visible = cboComputers.Visible
        Else

            ''***************************************************************
            ''************************* chkReload.Checked ********************
            ''***************************************************************
            If chkReload.Checked Then
                lblErrorMsg.Text = ""
                divError.Visible = False

                chkReload.Checked = False
                BindPeripherals()
                cboComputers.Visible = dgPeripherals.Items.Count > 0 AndAlso New Security().GetPermission(Task.ComputerPeripheralEdit)
                cmdMoveAccessory.Visible = cboComputers.Visible
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sets each partition cell's width from Perc. 0.5 formats with "P0" as "50 %" or "50%"
    ''' depending on culture, and removing spaces gives "50%". A Perc of 0.333 rounds to "33%", and
    ''' a capped Perc of 1 gives "100%".
    ''' </summary>
    Public Sub rptPartition_DataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs)
        Dim objDataRow As DataRow
        Dim objDataRowView As DataRowView
        Dim objHtmlTableCell As HtmlControls.HtmlTableCell
        Dim fPerc As Double

        If e.Item.ItemIndex >= 0 Then
            objHtmlTableCell = e.Item.FindControl("tdPartition")

            objDataRowView = CType(e.Item.DataItem, DataRowView)
            objDataRow = objDataRowView.Row

            fPerc = Convert.ToDouble(objDataRow("Perc"))

            objHtmlTableCell.Width = fPerc.ToString("P0").Replace(" ", "")

        End If
    End Sub

    ''' <summary>
    ''' Redirects expired sessions and sets each control's visibility from the matching permission.
    ''' Response.Redirect ends the request by raising ThreadAbortException, which is rethrown so the
    ''' general Catch does not treat it as an error and redirect again. Any other failure shows the
    ''' message and sends the user to the default page.
    ''' </summary>
    Private Sub Secure()
        Dim objSecurity As Security
        Dim objColumn As HyperLinkColumn

        Try

            objSecurity = New Security
            objColumn = dgPeripherals.Columns(1)

            If objSecurity.IsExpired Then
                Response.Redirect("../expired.aspx")
            Else
                lnkEdit.Visible = objSecurity.GetPermission(Task.ComputerEdit)

                cmdDeleteDrive.Visible = objSecurity.GetPermission(Task.ComputerDriveDelete)
                dgDrives.Columns(0).Visible = cmdDeleteDrive.Visible

                lnkAddPeripheral.Visible = objSecurity.GetPermission(Task.ComputerPeripheralAdd)
                cmdDeletePeripheral.Visible = objSecurity.GetPermission(Task.ComputerPeripheralDelete)
                dgPeripherals.Columns(0).Visible = cmdDeletePeripheral.Visible
                If Not objSecurity.GetPermission(Task.ComputerPeripheralEdit) Then
                    ' Clearing the URL field makes the description column render without a link
                    ' when the user lacks edit permission.
                    objColumn.DataNavigateUrlField = ""
                    cboComputers.Visible = False
                    cmdMoveAccessory.Visible = False
                End If

                cmdAuthorize.Visible = objSecurity.GetPermission(Task.SoftwareAuthorization)
                ' Deauthorize and the checkbox column follow the authorize permission, so all
                ' three appear or hide together.
                cmdDeauthorize.Visible = cmdAuthorize.Visible
                dgSoftware.Columns(0).Visible = cmdAuthorize.Visible
            End If

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
            Response.Redirect("../default.aspx")

        End Try

    End Sub

End Class

End Namespace
