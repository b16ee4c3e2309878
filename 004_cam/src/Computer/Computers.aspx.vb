Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports System.Data.SqlClient

Namespace Computer


''' <summary>
''' Web form for one computer record. It shows the computer's details and its CPU, NIC, disk, drive,
''' peripheral and software lists. Permitted users can delete the computer, delete drives or
''' peripherals, remove software, or change software approval. The current ID is kept in
''' lblComputerID, and every query and delete reads it from there, so that label must be set before
''' any Bind method runs.
''' </summary>
Public Class Computers
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' A new instance is created in Page_Load on every request. All queries, updates and log
    ''' entries go through it, and click handlers run after Page_Load in the page lifecycle, so it
    ''' is always ready when they use it.
    ''' </summary>
    Private objHelp As Helper
    ''' <summary>
    ''' Read from the REMOTE_USER server variable on each request and recorded as the acting user in
    ''' every system log entry this page writes.
    ''' </summary>
    Private UserName As String


#Region " Page Control "

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This call is required by the ASP.NET Web Form Designer.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' On the first request, data is loaded only when the query string carries a numeric
    ''' ComputerID; without one, the content and welcome panels stay as the markup declares them. On
    ''' a postback, the sections are rebuilt only when chkReload comes back checked. Other postbacks
    ''' rely on view state and on whichever click handler fires after this method.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        ' Runs only on the first request. Attributes of web controls are kept in view state, so
        ' the client handlers set here are still present after postbacks.
        If Not Page.IsPostBack Then
            'set client side java script
            AddAttributes()

            If Not Request.QueryString("ComputerID") Is Nothing Then
                Dim ComputerID As String
                ComputerID = Request.QueryString("ComputerID")
                ' Cuts the value at the first '#', so '42#software' becomes '42'. The test is > 0,
                ' so a '#' at index 0 is left in place and IsNumeric then rejects the whole value.
                If ComputerID.IndexOf("#") > 0 Then
                    ComputerID = ComputerID.Substring(0, ComputerID.IndexOf("#"))
                End If

                ' This check guarantees that lblComputerID holds only a numeric value, and every
                ' later SQL statement built from lblComputerID relies on it. A non-numeric ID
                ' skips all loading and permission handling below.
                If IsNumeric(ComputerID) Then
                    ' Shows the details panel and hides the welcome panel. cmdDeleteComputer_Click
                    ' swaps them back after a successful delete.
                    divContent.Visible = True
                    divWelcome.Visible = False
                    'validate permission
                    Secure()

                    ' Secure has already run, so an expired session redirects before any data is
                    ' read. The ID is stored in a label so that it survives postbacks in view
                    ' state. ClearLabels must come next, and BindComputer must come before the
                    ' list binds, because their error messages include lblComputerName.Text.
                    lblComputerID.Text = ComputerID
                    'reset labels
                    ClearLabels()

                    ' load Computer details
                    BindComputer()
                    'load CPU List
                    BindCPU()
                    ' load NIC List
                    BindNIC()
                    ' load disk list
                    BindDisks()
                    'load drives list
                    BindDrives()
                    'load peripherals list
                    BindPeripherals()
                    ' load software list
                    BindSoftware()
                End If
            End If
        Else
            ' chkReload is the only trigger for a full rebind on a postback; this class only ever
            ' sets it to False. It is unchecked right away, so the next postback does not rebind
            ' unless the box is set again. ClearLabels is needed here because BindComputer skips
            ' null columns, and without it, values restored from view state would remain.
            If chkReload.Checked Then
                'before postback, chkReload is checked once refresh
                ' reset error message
                lblErrorMsg.Text = ""
                ' The error text is reset first because every Bind method appends to lblErrorMsg
                ' instead of replacing it. Several failures in one pass therefore show together.
                divError.Visible = False

                'unchecked reload
                chkReload.Checked = False

                'reset page
                ClearLabels()

                'reload computers
                BindComputer()
                'load CPU
                BindCPU()
                ' load drives list
                BindDrives()
                ' load NIC List
                BindNIC()
                ' load disk list
                BindDisks()
                'load peripherals list
                BindPeripherals()
                'load software list
                BindSoftware()
            End If
        End If

    End Sub

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblComputerID As System.Web.UI.WebControls.Label
    Protected WithEvents lblComputerName As System.Web.UI.WebControls.Label
    Protected WithEvents lblDeptName As System.Web.UI.WebControls.Label
    Protected WithEvents lblMachineType As System.Web.UI.WebControls.Label
    Protected WithEvents lblStatus As System.Web.UI.WebControls.Label
    Protected WithEvents lblSite As System.Web.UI.WebControls.Label
    Protected WithEvents lblMakeModel As System.Web.UI.WebControls.Label
    Protected WithEvents lblIP As System.Web.UI.WebControls.Label
    Protected WithEvents lblSerialNo As System.Web.UI.WebControls.Label
    Protected WithEvents lblBIOSDate As System.Web.UI.WebControls.Label
    Protected WithEvents lblBIOSVersion As System.Web.UI.WebControls.Label
    Protected WithEvents lblVendor As System.Web.UI.WebControls.Label
    Protected WithEvents lblPurchaseDate As System.Web.UI.WebControls.Label
    Protected WithEvents lblMemory As System.Web.UI.WebControls.Label
    Protected WithEvents lblInvoiceNo As System.Web.UI.WebControls.Label
    Protected WithEvents lblAssetNo As System.Web.UI.WebControls.Label
    Protected WithEvents lblMailTo As System.Web.UI.WebControls.Label
    Protected WithEvents lblCc As System.Web.UI.WebControls.Label
    Protected WithEvents lblSystem As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Software grid layout: cell 0 holds the selection checkbox at Controls(1), cell 1 a hyperlink
    ''' with the name, cell 3 an image at Controls(1), and cell 4 the Approved text. DataKeys hold
    ''' SoftwareID. AuthorizeClick, DeleteSoftwareClick and dgSoftware_ItemDataBound all index into
    ''' this layout, so changing the columns breaks them.
    ''' </summary>
    Protected WithEvents dgSoftware As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblLanguage As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' DataKeys hold the string drive key of each row. Cell 0 holds the checkbox at Controls(1),
    ''' and cells 1 to 4 supply the text written to the deletion log.
    ''' </summary>
    Protected WithEvents dgDrives As System.Web.UI.WebControls.DataGrid
    ''' <summary>
    ''' DataKeys hold ComputerPeripheralID. Column 1 is a HyperLinkColumn whose URL field Secure
    ''' clears for users without edit permission.
    ''' </summary>
    Protected WithEvents dgPeripherals As System.Web.UI.WebControls.DataGrid
    Protected WithEvents divContent As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divWelcome As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmdDeleteDrives As System.Web.UI.WebControls.Button
    Protected WithEvents cmdDeletePeripherals As System.Web.UI.WebControls.Button
    Protected WithEvents cmdDeauthorize As System.Web.UI.WebControls.Button
    Protected WithEvents cmdAuthorize As System.Web.UI.WebControls.Button
    Protected WithEvents cmdEditComputer As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents cmdAddPeripheral As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents cmdRemoveSoftware As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' When this box arrives checked on a postback, Page_Load clears and rebuilds every section,
    ''' then unchecks it.
    ''' </summary>
    Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lnkLog As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lnkPrint As System.Web.UI.WebControls.HyperLink
    Protected WithEvents cmdDeleteComputer As System.Web.UI.WebControls.Button
    Protected WithEvents dgDepts As System.Web.UI.WebControls.DataGrid
    Protected WithEvents dlDepts As System.Web.UI.WebControls.DataList
    Protected WithEvents lnkEdit As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lnkService As System.Web.UI.WebControls.HyperLink
    Protected WithEvents dlCPUs As System.Web.UI.WebControls.DataList
    Protected WithEvents dsNIC As System.Web.UI.WebControls.DataList
    Protected WithEvents txtFind As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdFind As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkScan As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lnkSchedule As System.Web.UI.WebControls.HyperLink
    ''' <summary>
    ''' While unchecked, BindSoftware adds a ShowOnComputer = 1 filter. cmdShowAll_Click checks it,
    ''' rebinds, and hides it.
    ''' </summary>
    Protected WithEvents chkShowAllSoftware As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdShowAll As System.Web.UI.WebControls.Button
    Protected WithEvents lnkRefresh As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblOwner As System.Web.UI.WebControls.Label
    Protected WithEvents lblUserName As System.Web.UI.WebControls.Label
    Protected WithEvents lblMAExpiry As System.Web.UI.WebControls.Label
    Protected WithEvents lblMAVendor As System.Web.UI.WebControls.Label
    Protected WithEvents lblMANo As System.Web.UI.WebControls.Label
    Protected WithEvents lblPONo As System.Web.UI.WebControls.Label
    Protected WithEvents lblRemark As System.Web.UI.WebControls.Label
    Protected WithEvents lblSep1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSep2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSep3 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSep4 As System.Web.UI.WebControls.Label
    Protected WithEvents lblMAStart As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Disk repeater bound by BindDisks. rptPartition_DataBound expects items carrying a Perc
    ''' column and a tdPartition cell, which the BindPartitions query supplies.
    ''' </summary>
    Protected WithEvents rptDisks As System.Web.UI.WebControls.Repeater

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

#Region " Bind methods "

    ''' <summary>
    ''' Blanks every detail label except lblComputerID and lblComputerName. BindComputer writes a
    ''' label only when its column is non-null, so without this step a field that became null would
    ''' keep its old value on reload.
    ''' </summary>
    Private Sub ClearLabels()
        '------------------------------------------------------------------------------
        'Function: clear all labels
        'Modify: -
        '------------------------------------------------------------------------------

        lblAssetNo.Text = ""
        lblBIOSDate.Text = ""
        lblBIOSVersion.Text = ""
        lblCc.Text = ""
        lblDeptName.Text = ""
        lblInvoiceNo.Text = ""
        lblIP.Text = ""
        lblLanguage.Text = ""
        lblMachineType.Text = ""
        lblMailTo.Text = ""
        lblMakeModel.Text = ""
        lblMemory.Text = ""
        lblPurchaseDate.Text = ""
        lblSerialNo.Text = ""
        lblSite.Text = ""
        lblStatus.Text = ""
        lblSystem.Text = ""
        lblUserName.Text = ""
        lblVendor.Text = ""
        lblOwner.Text = ""
        lblMAStart.Text = ""
        lblMAExpiry.Text = ""
        lblMANo.Text = ""
        lblMAVendor.Text = ""
        lblPONo.Text = ""
        lblRemark.Text = ""
    End Sub

    ''' <summary>
    ''' Reads one computer row joined to status, machine type, department, site and SI name, and
    ''' writes each non-null field, HTML-encoded, into its label. Status and type use inner joins,
    ''' so a computer with an unmatched StatusID or TypeID returns no row and its labels stay blank.
    ''' Department, site and SI use outer joins and may come back null.
    ''' </summary>
    Private Sub BindComputer()
        '------------------------------------------------------------------------------
        'Function: Retrieve computer information and display
        'Modify: -
        '------------------------------------------------------------------------------

        Try
            Dim strSQL As String
            Dim ds As DataSet
            strSQL = "select Computers.*, DeptName, SiteName, TypeName, Status, SIName "
            strSQL += "from Computers INNER JOIN "
            strSQL += "ComputerStatuses ON Computers.StatusID = ComputerStatuses.StatusID INNER JOIN "
            strSQL += "MachineTypes ON Computers.TypeID = MachineTypes.TypeID LEFT OUTER JOIN "
            strSQL += "Depts ON Computers.DeptID = Depts.DeptID LEFT OUTER JOIN "
            strSQL += "Sites ON Computers.SiteID = Sites.SiteID LEFT OUTER JOIN "
            strSQL += "SI ON Computers.MAVendor = SI.SID "
            ' lblComputerID.Text holds the number that Page_Load checked with IsNumeric, appended
            ' to the statement as a literal.
            strSQL += "where ComputerID = " & lblComputerID.Text
            ds = objHelp.GetDataSet(strSQL)

            Dim dt As DataTable
            Dim dr As DataRow
            Dim i As Integer

            dt = ds.Tables(0)

            ' A missing record yields zero rows. All label writes are then skipped and no error is
            ' shown.
            If dt.Rows.Count > 0 Then
                dr = dt.Rows(0)
                'show computer details
                ' set h1 to computer name
                lblComputerName.Text = Server.HtmlEncode(Convert.ToString(dr("ComputerName")))
                If Not dr.IsNull("TypeName") Then
                    lblMachineType.Text = Server.HtmlEncode(Convert.ToString(dr("TypeName")))
                End If

                If Not dr.IsNull("ComputerName") Then
                    lblComputerName.Text = Server.HtmlEncode(Convert.ToString(dr("ComputerName")))
                End If
                If Not dr.IsNull("UserName") Then
                    lblUserName.Text = Server.HtmlEncode(Convert.ToString(dr("UserName")))
                End If
                If Not dr.IsNull("DeptName") Then
                    lblDeptName.Text = Server.HtmlEncode(Convert.ToString(dr("DeptName")))
                End If
                If Not dr.IsNull("SiteName") Then
                    lblSite.Text = Server.HtmlEncode(Convert.ToString(dr("SiteName")))
                End If

                If Not dr.IsNull("SerialNo") Then
                    lblSerialNo.Text = Server.HtmlEncode(Convert.ToString(dr("SerialNo")))
                End If

                If Not dr.IsNull("Memory") Then
                    lblMemory.Text = Server.HtmlEncode(Convert.ToString(dr("Memory")))
                End If

                If Not dr.IsNull("MailTo") Then
                    lblMailTo.Text = Server.HtmlEncode(Convert.ToString(dr("MailTo")))
                End If

                If Not dr.IsNull("Cc") Then
                    lblCc.Text = Server.HtmlEncode(Convert.ToString(dr("Cc")))
                End If

                If Not dr.IsNull("Language") Then
                    lblLanguage.Text = Server.HtmlEncode(Convert.ToString(dr("Language")))
                End If

                If Not dr.IsNull("Status") Then
                    lblStatus.Text = Server.HtmlEncode(Convert.ToString(dr("Status")))
                End If

                If Not dr.IsNull("AssetNo") Then
                    lblAssetNo.Text = Server.HtmlEncode(Convert.ToString(dr("AssetNo")))
                End If

                If Not dr.IsNull("Owner") Then
                    lblOwner.Text = Server.HtmlEncode(Convert.ToString(dr("Owner")))
                End If

                If Not dr.IsNull("PurchaseDate") Then
                    ' Format with "D" gives the long date pattern of the server's current culture.
                    ' The text comes from the date value, so it is written without HTML encoding.
                    lblPurchaseDate.Text = Format(dr("PurchaseDate"), "D")
                End If

                If Not dr.IsNull("InvoiceNo") Then
                    lblInvoiceNo.Text = Server.HtmlEncode(Convert.ToString(dr("InvoiceNo")))
                End If

                If Not dr.IsNull("Vendor") Then
                    lblVendor.Text = Server.HtmlEncode(Convert.ToString(dr("Vendor")))
                End If

                If Not dr.IsNull("MAStartDate") Then
                    lblMAStart.Text = Format(dr("MAStartDate"), "D")
                End If

                If Not dr.IsNull("MAExpiryDate") Then
                    lblMAExpiry.Text = Format(dr("MAExpiryDate"), "D")
                End If

                If Not dr.IsNull("MANo") Then
                    lblMANo.Text = Server.HtmlEncode(Convert.ToString(dr("MANo")))
                End If

                If Not dr.IsNull("MAVendor") Then
                    ' The null test is on MAVendor, but the text shown is the joined SIName. If no
                    ' SI row matches, SIName is DBNull and Convert.ToString turns it into an empty
                    ' string.
                    lblMAVendor.Text = Server.HtmlEncode(Convert.ToString(dr("SIName")))
                End If

                If Not dr.IsNull("PONo") Then
                    lblPONo.Text = Server.HtmlEncode(Convert.ToString(dr("PONo")))
                End If

                If Not dr.IsNull("Remarks") Then
                    ' Encoding happens before the replace, so the inserted <BR> stays as markup
                    ' while text from the record is escaped. Only carriage returns are replaced,
                    ' so a CR LF pair becomes <BR> followed by a bare line feed.
                    lblRemark.Text = Server.HtmlEncode(Convert.ToString(dr("Remarks"))).Replace(vbCr, "<BR>")
                End If

                If Not dr.IsNull("BIOSDate") Then
                    ' The value is converted to DateTime before formatting. A value that is not a
                    ' date throws, jumps to the catch below, and leaves every later label unset.
                    lblBIOSDate.Text = Convert.ToDateTime(dr("BIOSDate")).ToString("D")
                End If

                If Not dr.IsNull("BIOSVersion") Then
                    lblBIOSVersion.Text = Server.HtmlEncode(Convert.ToString(dr("BIOSVersion"))).Replace(vbCr, "<br>")
                End If

                If Not dr.IsNull("Make") Then
                    ' The trailing space joins Make and Model. For example, Make 'Acme' with Model
                    ' null gives 'Acme ', which the Trim below reduces to 'Acme'; Model alone
                    ' gives just the model.
                    lblMakeModel.Text = Server.HtmlEncode(Convert.ToString(dr("Make"))) & " "
                End If
                If Not dr.IsNull("Model") Then
                    lblMakeModel.Text &= Server.HtmlEncode(Convert.ToString(dr("Model")))
                End If
                lblMakeModel.Text = lblMakeModel.Text.Trim

                If Not dr.IsNull("OS") Then
                    lblSystem.Text = Server.HtmlEncode(Convert.ToString(dr("OS")))
                End If
                If Not dr.IsNull("Version") Then
                End If
                ' lblSystem is built as OS, then ' Build ' plus the build, then a space and the
                ' service pack, trimming after each addition. For example, OS null with Build
                ' '2600' gives ' Build 2600', trimmed to 'Build 2600'.
                If Not dr.IsNull("Build") Then
                    lblSystem.Text &= " Build " & Server.HtmlEncode(Convert.ToString(dr("Build")))
                    lblSystem.Text = lblSystem.Text.Trim
                End If
                If Not dr.IsNull("ServicePack") Then
                    lblSystem.Text &= " " & Server.HtmlEncode(Convert.ToString(dr("ServicePack")))
                    lblSystem.Text = lblSystem.Text.Trim
                End If

                ' Reset before the loop because the text is built by appending.
                lblIP.Text = ""
                If Not dr.IsNull("IP") Then
                    Dim arr() As String
                    arr = Split(dr("IP"), " ")
                    For i = LBound(arr) To UBound(arr)
                        lblIP.Text &= Server.HtmlEncode(arr(i).Trim) & "<br>"
                    Next
                End If

                dr = Nothing
            End If

            dt = Nothing
            ds = Nothing
        Catch ex As Exception
            ' The log gets the message and the stack trace, while the page shows only the message.
            ' Every Bind method catches its own errors, so the other sections still render.
            Dim strErrMsg As String

            'logging
            strErrMsg = "读取计算机记录失败。"
            strErrMsg &= vbCrLf & vbCrLf
            strErrMsg &= ex.Message & vbCrLf & vbCrLf
            strErrMsg &= ex.StackTrace
            objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)

            'error message
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub


    ''' <summary>
    ''' Binds every CPUs row for this computer to dlCPUs. The DataSet is given without a DataMember,
    ''' so the list binds to its first table.
    ''' </summary>
    Private Sub BindCPU()
        '------------------------------------------------------------------------------
        'Function: Retrieve CPU list of current computer and display
        'Modify: -
        '------------------------------------------------------------------------------

        Try
            'strsql string for command
            Dim strSQL As String
            Dim ds As DataSet

            strSQL = "select * from CPUs where ComputerID = " & lblComputerID.Text

            ds = objHelp.GetDataSet(strSQL)

            dlCPUs.DataSource = ds
            dlCPUs.DataBind()

        Catch ex As Exception
            ' The logged text embeds lblComputerName.Text. That label is filled only if
            ' BindComputer ran first and found the row.
            Dim strErrMsg As String

            ' user fail to retrieve CPU list
            strErrMsg = "读取处理器列表在计算机" & lblComputerName.Text & "失败。"
            strErrMsg &= vbCrLf & vbCrLf
            strErrMsg &= ex.Message & vbCrLf & vbCrLf
            strErrMsg &= ex.StackTrace

            objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Lists the computer's disks with capacity scaled to MB or GB. The divisor is 1024*1024 when
    ''' the disk's Capacity is below 1024*1024*1024, and 1024*1024*1024 otherwise; Unit names the
    ''' scale. For example, a Capacity of 500,107,862,016 divides by 1,073,741,824 to about 465 GB.
    ''' </summary>
    Private Sub BindDisks()
        '------------------------------------------------------------------------------
        'Function: Retrieve disk list and display
        'Modify: -
        '------------------------------------------------------------------------------

        Try
            'strsql string for command
            Dim strSQL As String
            Dim ds As DataSet

            strSQL = "select DiskID, Model, Interface, "
            strSQL &= "CASE "
            ' When the partitions of a disk add up to more than the disk's own Capacity, their sum
            ' is shown instead, but the divisor and unit are still chosen from the disk's
            ' Capacity. For example, Capacity 838,860,800 with partitions summing to 1,073,741,824
            ' shows 1024 MB.
            strSQL &= "WHEN (SELECT SUM(Capacity) FROM Partitions WHERE DiskID = Disks.DiskID) > Capacity THEN "
            strSQL &= "(SELECT SUM(Capacity) FROM Partitions WHERE DiskID = Disks.DiskID) / (CASE WHEN Capacity < (1024 * 1024 * 1024) THEN (1024 * 1024) ELSE (1024 * 1024 * 1024) END) "
            strSQL &= "ELSE "
            strSQL &= "CASE "
            strSQL &= "WHEN Capacity < (1024 * 1024 * 1024) THEN "
            strSQL &= "Capacity / (1024 * 1024) "
            strSQL &= "ELSE Capacity / (1024 * 1024 * 1024) "
            strSQL &= "END "
            strSQL &= "END AS Capacity, "
            strSQL &= "CASE WHEN Capacity < (1024 * 1024 * 1024) THEN 'MB' ELSE 'GB' END AS Unit "
            strSQL &= "from Disks "
            ' The computer filter comes before ORDER BY, so disks appear in DeviceID order within
            ' this computer.
            strSQL &= "where ComputerID = " & lblComputerID.Text
            strSQL &= " ORDER BY DeviceID"

            ds = objHelp.GetDataSet(strSQL)

            rptDisks.DataSource = ds
            rptDisks.DataBind()

        Catch ex As Exception
            Dim strErrMsg As String

            strErrMsg = "User retrieve disk list of computer " & lblComputerName.Text & " failed."
            strErrMsg &= vbCrLf & vbCrLf
            strErrMsg &= ex.Message & vbCrLf & vbCrLf
            strErrMsg &= ex.StackTrace

            objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try

    End Sub

    ''' <summary>
    ''' Returns the DataSet instead of binding it, so a caller can bind one disk's partitions at a
    ''' time. The function ends without a Return after its catch, so a failure is logged, the
    ''' message is shown, and Nothing is returned.
    ''' </summary>
    Public Function BindPartitions(ByVal DiskID As Integer) As DataSet
        '------------------------------------------------------------------------------
        'Function: Retrieve partition list of a specific disk on current computers
        'Modify: -
        '------------------------------------------------------------------------------

        Try
            Dim strSQL As String
            Dim ds As DataSet

            strSQL = "SELECT FileSystem, Drive, "
            strSQL &= "CASE "
            ' Each partition's own Capacity picks its divisor and unit independently of the disk,
            ' so one disk can list partitions in both MB and GB.
            strSQL &= "WHEN Partitions.Capacity < (1024 * 1024 * 1024) THEN "
            strSQL &= "Partitions.Capacity / (1024 * 1024) "
            strSQL &= "ELSE Partitions.Capacity / (1024 * 1024 * 1024) "
            strSQL &= "END AS Capacity, "
            strSQL &= "CASE "
            strSQL &= "WHEN Partitions.Capacity < (1024 * 1024 * 1024) THEN "
            strSQL &= "'MB' "
            strSQL &= "ELSE 'GB' "
            strSQL &= "END AS Unit, "
            strSQL &= "CASE "
            ' Perc is the partition's capacity relative to the disk's, capped at 1 when the
            ' partition reports more than the disk. For example, 600 against 500 gives 1, which
            ' rptPartition_DataBound renders as '100%'.
            strSQL &= "WHEN Partitions.Capacity > Disks.Capacity THEN 1 "
            strSQL &= "ELSE Partitions.Capacity / Disks.Capacity "
            strSQL &= "END AS Perc "
            strSQL &= "FROM Partitions INNER JOIN "
            strSQL &= "Disks ON Partitions.DiskID = Disks.DiskID "
            ' DiskID is an Integer parameter, so only a number reaches this statement.
            strSQL &= "WHERE Partitions.DiskID = " & DiskID
            strSQL &= " ORDER BY Partitions.DeviceID"

            ds = objHelp.GetDataSet(strSQL)

            Return ds
        Catch ex As Exception
            Dim strErrMsg As String

            strErrMsg = "User retrieve partition list of computer " & lblComputerName.Text & " failed."
            strErrMsg &= vbCrLf & vbCrLf
            strErrMsg &= ex.Message & vbCrLf & vbCrLf
            strErrMsg &= ex.StackTrace

            objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Lists the software linked to this computer in ComputerSoftware, ordered by description. The
    ''' CASE turns Approved = 1 into 'yes' and every other value into NULL; dgSoftware_ItemDataBound
    ''' tests for exactly that 'yes'.
    ''' </summary>
    Private Sub BindSoftware()
        '------------------------------------------------------------------------------
        'Function: Retrieve software list in ComputerSoftware and display
        'Modify: -
        '------------------------------------------------------------------------------

        Try
            Dim strSQL As String
            Dim ds As DataSet
            strSQL = "select cs.SoftwareID, [Description], Version, "
            strSQL &= "CASE Approved WHEN 1 THEN 'yes' END as Approved "
            strSQL &= "from ComputerSoftware cs INNER JOIN "
            strSQL &= "Software ON cs.SoftwareID = Software.SoftwareID "
            strSQL &= "where ComputerID = " + lblComputerID.Text
            ' The filter is added only while chkShowAllSoftware is unchecked. cmdShowAll_Click
            ' checks it to include every linked row.
            If Not chkShowAllSoftware.Checked Then
                strSQL &= "AND ShowOnComputer = 1 "
            End If
            strSQL &= " order by Description"
            ds = objHelp.GetDataSet(strSQL)

            dgSoftware.DataSource = ds
            dgSoftware.DataBind()
        Catch ex As Exception
            Dim strErrMsg As String

            strErrMsg = "读取软件列表在计算机" & lblComputerName.Text & "失败。"
            strErrMsg &= vbCrLf & vbCrLf
            strErrMsg &= ex.Message & vbCrLf & vbCrLf
            strErrMsg &= ex.StackTrace

            objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Binds all Drives rows for this computer. DataKeys in the grid supply the drive values that
    ''' DeleteDriveClick quotes into its delete.
    ''' </summary>
    Private Sub BindDrives()
        '------------------------------------------------------------------------------
        'Function: Retrieve drive list and display
        'Modify: -
        '------------------------------------------------------------------------------

        Try
            Dim strSQL As String
            Dim ds As DataSet
            strSQL = "SELECT * FROM Drives WHERE ComputerID = " & lblComputerID.Text
            ds = objHelp.GetDataSet(strSQL)

            dgDrives.DataSource = ds
            dgDrives.DataBind()

        Catch ex As Exception
            Dim strErrMsg As String

            strErrMsg = "读取磁盘驱动器列表在计算机" & lblComputerName.Text & "失败。"
            strErrMsg &= vbCrLf & vbCrLf
            strErrMsg &= ex.Message & vbCrLf & vbCrLf
            strErrMsg &= ex.StackTrace

            objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Binds all NIC rows for this computer to the dsNIC DataList.
    ''' </summary>
    Private Sub BindNIC()
        '------------------------------------------------------------------------------
        'Function: Retrieve NIC list and display
        'Modify: -
        '------------------------------------------------------------------------------

        Try
            Dim strSQL As String
            Dim ds As DataSet
            strSQL = "SELECT * FROM NIC WHERE ComputerID = " & lblComputerID.Text
            ds = objHelp.GetDataSet(strSQL)

            dsNIC.DataSource = ds
            dsNIC.DataBind()

        Catch ex As Exception
            Dim strErrMsg As String

            strErrMsg = "读取网络卡列表在计算机" & lblComputerName.Text & "失败。"
            strErrMsg &= vbCrLf & vbCrLf
            strErrMsg &= ex.Message & vbCrLf & vbCrLf
            strErrMsg &= ex.StackTrace

            objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Lists peripherals linked to this computer. Brands and Cats use inner joins, so a peripheral
    ''' lacking either is omitted. SI uses an outer join, so a peripheral with no maintenance vendor
    ''' still appears with a null SIName.
    ''' </summary>
    Private Sub BindPeripherals()
        '------------------------------------------------------------------------------
        'Function: Retrieve peripherals list and display
        'Modify: -
        '------------------------------------------------------------------------------

        Try
            Dim strSQL As String
            Dim ds As DataSet
            strSQL = "SELECT ComputerPeripheralID, SerialNo, Vendor, PONo, InvoiceNo, PurchaseDate, "
            strSQL &= "AssetNo, SIName, MAStartDate, MAExpiryDate, MANo, "
            ' Brand, description and category are joined with spaces into one column. Its
            ' Description alias is what the grid binds, in place of the Peripherals description
            ' alone.
            strSQL &= "Brand + N' ' + Description + N' ' + Category AS Description "
            strSQL &= "FROM ComputerPeripherals cp INNER JOIN "
            strSQL &= "Peripherals p ON cp.PeripheralID = p.PeripheralID INNER JOIN "
            strSQL &= "Brands ON p.BrandID = Brands.BrandID INNER JOIN "
            strSQL &= "Cats ON p.CatID = Cats.CatID LEFT OUTER JOIN "
            strSQL &= "SI ON cp.MAVendor = SI.SID "
            strSQL &= "WHERE ComputerID = " & lblComputerID.Text

            ds = objHelp.GetDataSet(strSQL)

            dgPeripherals.DataSource = ds
            dgPeripherals.DataBind()

        Catch ex As Exception
            Dim strErrMsg As String

            strErrMsg = "读取外设列表在计算机" & lblComputerName.Text & "失败。"
            strErrMsg &= vbCrLf & vbCrLf
            strErrMsg &= ex.Message & vbCrLf & vbCrLf
            strErrMsg &= ex.StackTrace

            objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

#End Region

#Region " Update methods "

    ''' <summary>
    ''' Checks ComputerDelete again when the click arrives, instead of relying only on the button
    ''' visibility that Secure set on the first request.
    ''' </summary>
    Private Sub cmdDeleteComputer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeleteComputer.Click
        '------------------------------------------------------------------------------
        'Function: Delete an exist computer record
        'Modify: -
        '------------------------------------------------------------------------------

        '---Permission Control---
        'check whether the user is permitted for this action
        Dim objSecurity As New Security
        If objSecurity.GetPermission(Task.ComputerDelete) Then
            ' The panels are swapped only when DeleteComputer returns True. On failure, its error
            ' text is already on the page.
            If DeleteComputer() Then
                'close computer details
                divWelcome.Visible = True
                divContent.Visible = False
            End If
        Else
            lblErrorMsg.Text = "删除计算机被拒绝"
            divError.Visible = True

            'logging
            Dim strErrMsg As String
            strErrMsg = "删除计算机被拒绝。"
            objHelp.AddSysLog(strErrMsg, SysLogCategory.Security, UserName)

            ' After a denial, the button is hidden so the user is not offered the action again on
            ' this page.
            cmdDeleteComputer.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Returns the result of Execute. On an exception, it logs under the Modification category,
    ''' shows the message, and falls through to the default False, so the caller keeps the details
    ''' panel.
    ''' </summary>
    Private Function DeleteComputer() As Boolean
        '------------------------------------------------------------------------------
        'Function: Delete a record from Computers table
        'Modify: return the result of deletion
        '------------------------------------------------------------------------------

        Try
            Dim strSQL As String
            strSQL = "DELETE FROM Computers WHERE ComputerID = " & lblComputerID.Text

            Return objHelp.Execute(strSQL)
        Catch ex As Exception
            Dim strErrMsg As String
            strErrMsg = "删除计算机'" & lblComputerName.Text & "'失败。"
            strErrMsg &= vbCrLf
            strErrMsg &= ex.Message & vbCrLf & vbCrLf
            strErrMsg &= ex.StackTrace

            objHelp.AddSysLog(strErrMsg, SysLogCategory.Modification, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Collects the checked software rows, sets their approval through AuthorizeSoftware, rebinds
    ''' on success, and writes one log entry. The entry names the computer, each selected title, and
    ''' any error text. The error label is cleared first so that callers can treat an empty label
    ''' afterwards as success.
    ''' </summary>
    Private Sub AuthorizeClick(ByVal IsAuthorized As Boolean)
        '-------------------------------------------------------------------------------------
        'Function: Handle Authorize software and remove software
        'Modify: -
        '-------------------------------------------------------------------------------------

        'Reset error message 
        lblErrorMsg.Text = ""
        divError.Visible = False

        Dim chk As CheckBox
        Dim strID As String = ""
        Dim strSoftware As String = ""
        Dim strErrMsg As String = ""
        Dim row As DataGridItem

        For Each row In dgSoftware.Items
            ' The checkbox is the second control in the first cell and the name link is the first
            ' control in the second cell. This matches the layout that dgSoftware_ItemDataBound
            ' also uses.
            chk = row.Cells(0).Controls(1)

            Dim link As HyperLink = row.Cells(1).Controls(0)

            ' DataKeys is indexed by ItemIndex, so keys and rows stay aligned only while the grid
            ' is bound from the same source it was rendered with.
            Dim ID As Integer = dgSoftware.DataKeys(row.ItemIndex)

            If chk.Checked Then
                ' Builds a comma list with a trailing comma, e.g. '3,5,7,', along with one line
                ' per selected title for the log.
                strID &= ID & ","
                strSoftware &= link.Text & vbCrLf
            End If
        Next

        ' When nothing is checked, no update runs and no log entry is written.
        If Not strID = "" Then
            ' Drops the trailing comma so the list fits an IN clause, turning '3,5,7,' into
            ' '3,5,7'.
            strID = strID.Substring(0, strID.Length - 1)

            'logging
            Dim strDesc As String
            Dim cat As SysLogCategory
            strDesc = ""
            If IsAuthorized Then
                strDesc &= "授权"
            Else
                strDesc &= "禁止"
            End If
            strDesc &= "以下软件在计算机'" & lblComputerName.Text & "' "
            ' strErrMsg is passed ByRef and stays empty unless AuthorizeSoftware catches an
            ' exception. The log category is Modification on success and Error otherwise.
            If AuthorizeSoftware(strID, IsAuthorized, strErrMsg) Then
                strDesc &= "成功。"
                cat = SysLogCategory.Modification

                'reload software when authorize successfully
                BindSoftware()
            Else
                strDesc &= "失败。"
                cat = SysLogCategory.Error
            End If
            strDesc &= vbCrLf & vbCrLf
            strDesc &= strSoftware
            strDesc &= vbCrLf & vbCrLf
            If Not strErrMsg = "" Then
                strDesc &= strErrMsg
            End If
            ' One entry covers the whole batch, whether it succeeded or failed.
            objHelp.AddSysLog(strDesc, cat, UserName)
        End If
    End Sub

    ''' <summary>
    ''' Sets Approved on the Software rows themselves, not on this computer's ComputerSoftware
    ''' links. BindSoftware reads Approved through that join, so the change shows on every computer
    ''' that lists those IDs. ID must be a comma list of integers such as '3,5,7'.
    ''' </summary>
    Private Function AuthorizeSoftware(ByVal ID As String, _
            ByVal IsAuthorized As Boolean, ByRef ErrMsg As String) As Boolean
        '------------------------------------------------------------------------------
        'Function: Set authorized status for software in Software table
        'Modify: -
        '------------------------------------------------------------------------------

        Try
            Dim strSQL As String

            strSQL = "UPDATE Software SET "
            If IsAuthorized Then
                strSQL &= "Approved = 1 "
            Else
                strSQL &= "Approved = 0 "
            End If
            strSQL &= "WHERE SoftwareID IN (" & ID & ")"

            ' On an exception, the message and stack trace are appended to ErrMsg for the log, and
            ' the function falls through to return False.
            Return objHelp.Execute(strSQL)

        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf
            ErrMsg &= ex.StackTrace

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Checks SoftwareAuthorization on the server, then approves the checked rows.
    ''' </summary>
    Private Sub cmdAuthorize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAuthorize.Click
        '------------------------------------------------------------------------------
        'Function: Authorize software
        'Modify: -
        '------------------------------------------------------------------------------

        '---Permission Control---
        'check whether the user is permitted for this action
        Dim objSecurity As New Security
        ' The redirect below runs only when lblErrorMsg is still empty. AuthorizeClick clears it
        ' first, so any text there now comes from the update or from the rebind.
        If objSecurity.GetPermission(Task.SoftwareAuthorization) Then
            'authorize software
            AuthorizeClick(True)

            'refresh information (to display user)
            If lblErrorMsg.Text = "" Then
                Dim strURL As String
                strURL = "computers.aspx?ComputerID=" & lblComputerID.Text & "#software"
                ' Response.Redirect ends the response. The new GET reloads the page at the
                ' software anchor, and the browser's refresh repeats that GET, not the postback.
                ' Page_Load cuts any '#' from the ID before checking it.
                Response.Redirect(strURL)
            End If
        Else
            lblErrorMsg.Text = "授权软件被拒绝"
            divError.Visible = True

            'logging
            Dim strDesc As String
            strDesc = "授权软件被拒绝。"
            objHelp.AddSysLog(strDesc, SysLogCategory.Security, UserName)

            ' After a denial, both approval buttons and the checkbox column are hidden.
            cmdAuthorize.Visible = False
            cmdDeauthorize.Visible = False
            dgSoftware.Columns(0).Visible = False
        End If
    End Sub

    Private Sub cmdDeauthorize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeauthorize.Click
        '------------------------------------------------------------------------------
        'Function: Unauthorize software
        'Modify: -
        '------------------------------------------------------------------------------

        '---Permission Control---
        'check whether the user is permitted for this action
        Dim objSecurity As New Security
        If objSecurity.GetPermission(Task.SoftwareAuthorization) Then
            'unauthorize software
            AuthorizeClick(False)

            'refresh information (to display user)
            If lblErrorMsg.Text = "" Then
                Response.Redirect("computers.aspx?ComputerID=" & lblComputerID.Text & "#software")
            End If
        Else
            lblErrorMsg.Text = "禁止软件被拒绝"
            divError.Visible = True

            'logging
            Dim strDesc As String
            strDesc = "禁止软件被拒绝。"
            objHelp.AddSysLog(strDesc, SysLogCategory.Security, UserName)

            cmdAuthorize.Visible = False
            cmdDeauthorize.Visible = False
            dgSoftware.Columns(0).Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Checks ComputerSoftwareDelete, removes the checked rows, and redirects to the software
    ''' anchor only when no error text was produced.
    ''' </summary>
    Private Sub cmdRemoveSoftware_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemoveSoftware.Click
        '------------------------------------------------------------------------------
        'Function: Remove selected software on current computer
        'Modify: -
        '------------------------------------------------------------------------------

        '---Permission Control---
        Dim objSecurity As New Security
        If objSecurity.GetPermission(Task.ComputerSoftwareDelete) Then
            DeleteSoftwareClick()

            If lblErrorMsg.Text = "" Then
                Response.Redirect("computers.aspx?ComputerID=" & lblComputerID.Text & "#software")
            End If
        Else
            lblErrorMsg.Text = "删除软件在计算机被拒绝"
            divError.Visible = True

            'logging
            Dim strErrMsg As String
            strErrMsg = "删除软件在计算机被拒绝。"
            objHelp.AddSysLog(strErrMsg, SysLogCategory.Security, UserName)

            cmdRemoveSoftware.Visible = False
            ' The checkbox column stays visible when approval buttons are still shown, since they
            ' use the same checkboxes.
            dgSoftware.Columns(0).Visible = cmdAuthorize.Visible
        End If


    End Sub

    ''' <summary>
    ''' Follows the same pattern as AuthorizeClick: it builds a trimmed ID list from the checked
    ''' rows, deletes them through DeleteSoftware, rebinds on success, and writes one log entry
    ''' naming the computer and each selected title. With nothing checked, nothing runs and nothing
    ''' is logged.
    ''' </summary>
    Private Sub DeleteSoftwareClick()
        '------------------------------------------------------------------------------
        'Function: remove selected software from current computer and log
        '           success/fail message after process
        'Modify: -
        '------------------------------------------------------------------------------

        'Reset error message 
        lblErrorMsg.Text = ""
        divError.Visible = False

        Dim chk As CheckBox
        Dim strID As String = ""
        Dim strSoftware As String = ""
        Dim strErrMsg As String = ""
        Dim row As DataGridItem

        For Each row In dgSoftware.Items
            chk = row.Cells(0).Controls(1)

            Dim link As HyperLink = row.Cells(1).Controls(0)

            Dim ID As Integer = dgSoftware.DataKeys(row.ItemIndex)

            'if user checked this software for removing
            If chk.Checked Then
                strID &= ID & ","
                strSoftware &= link.Text & vbCrLf
            End If
        Next

        If Not strID = "" Then
            ' Drops the trailing comma, e.g. '12,40,' becomes '12,40'.
            strID = strID.Substring(0, strID.Length - 1)

            'logging
            Dim strDesc As String
            Dim cat As SysLogCategory
            strDesc = "删除以下软件在计算机'" & lblComputerName.Text & "' "
            If DeleteSoftware(strID, strErrMsg) Then
                strDesc &= "成功。"
                cat = SysLogCategory.Modification

                'reload software when delete successfully
                BindSoftware()
            Else
                strDesc &= "失败。"
                cat = SysLogCategory.Error
            End If
            strDesc &= vbCrLf & vbCrLf
            strDesc &= strSoftware
            strDesc &= vbCrLf & vbCrLf
            If Not strErrMsg = "" Then
                strDesc &= strErrMsg
            End If
            objHelp.AddSysLog(strDesc, cat, UserName)
        End If
    End Sub

    ''' <summary>
    ''' Deletes only the link rows for this computer (ComputerID plus the SoftwareID list). The
    ''' Software rows and other computers' links are untouched. On an exception, ErrMsg is filled
    ''' and False is returned by default.
    ''' </summary>
    Private Function DeleteSoftware(ByVal ID As String, ByRef ErrMsg As String) As Boolean
        '------------------------------------------------------------------------------
        'Function: Delete Software(s) in the provided comma separate string 
        'Modify: -
        '------------------------------------------------------------------------------

        Try
            Dim strSQL As String

            strSQL = "DELETE FROM ComputerSoftware WHERE "
            strSQL &= "ComputerID = " & lblComputerID.Text & " AND "
            strSQL &= "SoftwareID IN (" & ID & ")"

            Return objHelp.Execute(strSQL)

        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf
            ErrMsg &= ex.StackTrace

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' The checkbox is set before rebinding because BindSoftware reads it to decide whether to
    ''' filter on ShowOnComputer.
    ''' </summary>
    Private Sub cmdShowAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdShowAll.Click
        '------------------------------------------------------------------------------
        'Function: reload software list with showing all software
        'Modify: -
        '------------------------------------------------------------------------------

        chkShowAllSoftware.Checked = True
        BindSoftware()
        chkShowAllSoftware.Visible = False
    End Sub

    ''' <summary>
    ''' Checks ComputerDriveDelete, deletes the checked drives, and redirects to the drives anchor
    ''' only when no error text was produced. A denial hides the button and the checkbox column.
    ''' </summary>
    Private Sub cmdDeleteDrives_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeleteDrives.Click
        '------------------------------------------------------------------------------
        'Function: handle delete drive click event
        'Modify: -
        '------------------------------------------------------------------------------

        '---Permission Control---
        Dim objSecurity As New Security
        If objSecurity.GetPermission(Task.ComputerDriveDelete) Then
            DeleteDriveClick()

            If lblErrorMsg.Text = "" Then
                Response.Redirect("computers.aspx?ComputerID=" & lblComputerID.Text & "#drives")
            End If
        Else
            lblErrorMsg.Text = "删除磁盘驱动器被拒绝"
            divError.Visible = True

            'logging
            Dim strErrMsg As String
            strErrMsg = "删除磁盘驱动器在计算机被拒绝。"
            objHelp.AddSysLog(strErrMsg, SysLogCategory.Security, UserName)

            cmdDeleteDrives.Visible = False
            dgDrives.Columns(0).Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Drive keys are strings, so each is quoted for the IN list. The log text is built from the
    ''' rendered cell text of each selected row.
    ''' </summary>
    Private Sub DeleteDriveClick()
        Dim chk As CheckBox
        Dim strID As String = ""
        Dim strDrive As String
        Dim strDriveDesc As String = ""
        Dim strErrMsg As String = ""
        Dim row As DataGridItem

        'Reset error message 
        lblErrorMsg.Text = ""
        divError.Visible = False

        ' loop all items of the drive list
        For Each row In dgDrives.Items
            strDrive = dgDrives.DataKeys.Item(row.ItemIndex)
            chk = row.Cells(0).Controls(1)

            If chk.Checked Then
                ' Single quotes inside a key are doubled and the key is wrapped in quotes; for
                ' example, keys C: and D: give "'C:','D:',". The trailing comma is removed below.
                strID &= "'" & strDrive.Replace("'", "''") & "',"
                ' Cells 1 to 4 are read as plain text, so they must stay bound columns for this
                ' description to contain values.
                strDriveDesc &= row.Cells(1).Text & ", "
                strDriveDesc &= row.Cells(2).Text & ", "
                strDriveDesc &= "Total Space: " & row.Cells(3).Text & ", "
                strDriveDesc &= "Free Space: " & row.Cells(4).Text
                strDriveDesc &= vbCrLf
            End If
        Next

        If Not strID = "" Then
            'remove the last comma
            strID = strID.Substring(0, strID.Length - 1)

            'logging
            Dim strDesc As String
            Dim cat As SysLogCategory
            strDesc = "删除以下磁盘驱动器在计算机'" & lblComputerName.Text & "' "
            ' On success, BindDrives refreshes the grid before the caller redirects. On failure,
            ' strErrMsg carries the exception text into the log.
            If DeleteDrives(strID, strErrMsg) Then
                strDesc &= "成功。"
                cat = SysLogCategory.Modification

                'reload drives when delete successfully
                BindDrives()
            Else
                strDesc &= "失败。"
                cat = SysLogCategory.Error
            End If
            strDesc &= vbCrLf & vbCrLf
            strDesc &= strDriveDesc
            strDesc &= vbCrLf & vbCrLf
            If Not strErrMsg = "" Then
                strDesc &= strErrMsg
            End If
            objHelp.AddSysLog(strDesc, cat, UserName)
        End If
    End Sub

    ''' <summary>
    ''' Restricted to this computer's rows, so the same drive value on another computer is kept. ID
    ''' must be a comma list of quoted strings such as 'C:','D:'.
    ''' </summary>
    Private Function DeleteDrives(ByVal ID As String, ByRef ErrMsg As String) As Boolean
        '------------------------------------------------------------------------------
        'Function: Delete Drive(s) in the provided string
        'Modify: -
        '------------------------------------------------------------------------------

        Try
            Dim strSQL As String
            strSQL = "DELETE FROM Drives WHERE "
            strSQL &= "ComputerID = " & lblComputerID.Text & " AND "
            strSQL &= "Drive IN (" & ID & ")"

            Return objHelp.Execute(strSQL)

        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf
            ErrMsg &= ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Checks ComputerPeripheralDelete, deletes the checked rows, and redirects to the peripherals
    ''' anchor only when no error text was produced. A denial hides the button and the checkbox
    ''' column.
    ''' </summary>
    Private Sub cmdDeletePeripherals_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeletePeripherals.Click
        '------------------------------------------------------------------------------
        'Function: handle delete peripheral click event
        'Modify: -
        '------------------------------------------------------------------------------

        '---Permission Control---
        Dim objSecurity As New Security
        If objSecurity.GetPermission(Task.ComputerPeripheralDelete) Then
            'delete peripheral
            DeletePeripheralClick()

            If lblErrorMsg.Text = "" Then
                'refresh page
                Response.Redirect("computers.aspx?ComputerID=" & lblComputerID.Text & "#peripherals")
            End If
        Else
            lblErrorMsg.Text = "删除外设在计算机被拒绝"
            divError.Visible = True

            'logging
            Dim strErrMsg As String
            strErrMsg = "删除外设在计算机被拒绝。"
            objHelp.AddSysLog(strErrMsg, SysLogCategory.Security, UserName)

            cmdDeletePeripherals.Visible = False
            dgPeripherals.Columns(0).Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Collects ComputerPeripheralID keys and link texts from checked rows, deletes them through
    ''' DeletePeripheral, rebinds on success, and logs one entry with the outcome.
    ''' </summary>
    Private Sub DeletePeripheralClick()
        '------------------------------------------------------------------------------
        'Function: remove a peripherals record
        'Modify: -
        '------------------------------------------------------------------------------

        Dim chk As CheckBox
        Dim strID As String = ""
        Dim strErrMsg As String = ""
        Dim strPeripherals As String = ""
        Dim row As DataGridItem

        'Reset error message 
        lblErrorMsg.Text = ""
        divError.Visible = False

        For Each row In dgPeripherals.Items
            chk = row.Cells(0).Controls(1)         ' checkbox column

            Dim link As HyperLink = row.Cells(1).Controls(0)

            Dim intID As Integer = dgPeripherals.DataKeys(row.ItemIndex)

            If chk.Checked Then         'if this row is selected
                ' Keys are integers, so they are appended unquoted, e.g. '3,5,7,'.
                strID &= intID & ","
                strPeripherals &= link.Text & vbCrLf
            End If
        Next

        If Not strID = "" Then
            'remove the last comma
            strID = strID.Substring(0, strID.Length - 1)

            'logging
            Dim strDesc As String
            Dim cat As SysLogCategory
            strDesc = "删除以下外设在计算机'" & lblComputerName.Text & "' "
            If DeletePeripheral(strID, strErrMsg) Then
                strDesc &= "成功。"
                cat = SysLogCategory.Modification

                'reload peripherals when delete successfully
                BindPeripherals()
            Else
                strDesc &= "失败。"
                cat = SysLogCategory.Error
            End If
            strDesc &= vbCrLf & vbCrLf
            strDesc &= strPeripherals
            strDesc &= vbCrLf & vbCrLf
            If Not strErrMsg = "" Then
                strDesc &= strErrMsg
            End If
            objHelp.AddSysLog(strDesc, cat, UserName)
        End If
    End Sub

    ''' <summary>
    ''' Matches on ComputerPeripheralID alone, without a ComputerID condition. The IDs come from
    ''' this computer's grid DataKeys. On an exception, ErrMsg is filled and False is returned by
    ''' default.
    ''' </summary>
    Private Function DeletePeripheral(ByVal ID As String, ByRef ErrMsg As String) As Boolean
        '------------------------------------------------------------------------------
        'Function: Delete peripheral(s) in the provided string which format is like  
        '           3,5,7
        'Modify: -
        '------------------------------------------------------------------------------

        Try
            Dim strSQL As String
            strSQL = "DELETE FROM ComputerPeripherals WHERE ComputerPeripheralID IN (" & ID & ")"

            Return objHelp.Execute(strSQL)
        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf
            ErrMsg &= ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Attaches client handlers once, on the first request. An onclick that returns false cancels
    ''' the postback, so each button posts only when its confirm or client check returns true.
    ''' </summary>
    Private Sub AddAttributes()
        '------------------------------------------------------------------------------
        'Function: Set client javascript function 
        'Modify: -
        '------------------------------------------------------------------------------

        cmdDeleteComputer.Attributes.Add("onclick", "return confirm('你确定要删除这计算机记录？');")
        'Confirm invokes a client-side confirmation; the record is deleted only
        'if the user clicks OK.

        cmdDeleteDrives.Attributes.Add("onclick", "return checkDelete('dgDrives', 'delete');")
        ' checkDelete receives the grid's client id and an action word. The client function itself
        ' lives in script outside this class.
        cmdDeletePeripherals.Attributes.Add("onclick", "return checkDelete('dgPeripherals', 'delete');")
        cmdRemoveSoftware.Attributes.Add("onclick", "return checkDelete('dgSoftware', 'delete');")
        ' Both approval buttons share one client check. The server decides between approving and
        ' revoking from which button posted.
        cmdAuthorize.Attributes.Add("onclick", "return checkAuthorize();")
        cmdDeauthorize.Attributes.Add("onclick", "return checkAuthorize();")
        ' Pressing Enter (key code 13) in the search box posts back as cmdFind, so the same server
        ' handler runs as for the link.
        txtFind.Attributes.Add("onkeydown", "if(event.keyCode==13){__doPostBack('cmdFind','');}")
    End Sub

    ''' <summary>
    ''' ItemIndex is -1 for header and footer items. The test limits the change to data rows, which
    ''' are the only ones with a checkbox in cell 0.
    ''' </summary>
    Private Sub dgDrives_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgDrives.ItemDataBound
        '------------------------------------------------------------------------------
        'Function: set client side javascript onto delete check box
        'Modify: -
        '------------------------------------------------------------------------------

        If e.Item.ItemIndex >= 0 Then
            Dim chk As CheckBox
            chk = e.Item.Cells(0).Controls(1)
            ' The second argument names the select-all control that the client function updates.
            chk.Attributes.Add("onclick", "setTDColor(this, 'selectAllDrives')")
        End If
    End Sub

    Private Sub dgPeripherals_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgPeripherals.ItemDataBound
        '------------------------------------------------------------------------------
        'Function: set client side javascript onto delete check box
        'Modify: -
        '------------------------------------------------------------------------------

        If e.Item.ItemIndex >= 0 Then
            Dim chk As CheckBox
            chk = e.Item.Cells(0).Controls(1)
            chk.Attributes.Add("onclick", "setTDColor(this, 'selectAllPeripherals')")
        End If
    End Sub

    ''' <summary>
    ''' Adds the same checkbox handler as the other grids. Rows whose Approved cell is not exactly
    ''' 'yes', ignoring case, get a red name and a hidden image in cell 3.
    ''' </summary>
    Private Sub dgSoftware_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgSoftware.ItemDataBound
        '------------------------------------------------------------------------------
        'Function: set client side javascript onto delete check box
        'Modify: -
        '------------------------------------------------------------------------------

        If e.Item.ItemIndex >= 0 Then
            Dim chk As CheckBox
            Dim imgChercker As Image
            chk = e.Item.Cells(0).Controls(1)
            Dim SoftwareLink As HyperLink = e.Item.Cells(1).Controls(0)
            imgChercker = e.Item.Cells(3).Controls(1)
            chk.Attributes.Add("onclick", "setTDColor(this, 'selectAllSoftware')")

            'color the software name cell in red if approved is not 'yes'
            If Not e.Item.Cells(4).Text.ToLower = "yes" Then
                ' Any other cell text, including what a NULL Approved renders as, counts as not
                ' approved.
                SoftwareLink.ForeColor = Drawing.Color.Red
                imgChercker.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up a computer by exact name and, when found, reloads this page for that ID.
    ''' </summary>
    Private Sub cmdFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFind.Click
        '------------------------------------------------------------------------------
        'Function: find computer by name
        'Modify: -
        '------------------------------------------------------------------------------

        ' reset error label 
        lblErrorMsg.Text = ""
        divError.Visible = False

        ' find ComputerID through by ComputerName
        Dim intID As Integer
        ' GetComputerID returns 0 when the name is not found or the query fails. In both cases the
        ' error panel explains why and no redirect happens.
        intID = GetComputerID()

        ' if ComputerID found and is greater than zero then refresh page
        If intID > 0 Then
            Dim strURL As String
            strURL = "computers.aspx?ComputerID=" & intID
            Response.Redirect(strURL)
        End If
    End Sub

    ''' <summary>
    ''' Returns the ID of the first computer whose name equals the trimmed search text. Both failure
    ''' paths end without a Return, so the caller receives the Integer default 0.
    ''' </summary>
    Private Function GetComputerID() As Integer
        '------------------------------------------------------------------------------
        'Function: check whether the provide computer name exist and return ComputerID
        'Modify: -
        '------------------------------------------------------------------------------

        Try
            Dim strSQL As String
            Dim ds As DataSet
            Dim dt As DataTable

            'get the record in provided ComputerName
            strSQL = "SELECT ComputerID FROM Computers WHERE ComputerName = N'" & txtFind.Text.Trim.Replace("'", "''") & "'"
            ' The text is trimmed, its single quotes are doubled, and it is given the N prefix for
            ' a Unicode literal. For example, LAB'1 becomes N'LAB''1'.
            ds = objHelp.GetDataSet(strSQL)

            dt = ds.Tables(0)

            If dt.Rows.Count > 0 Then
                ' record found, set label value
                Dim dr As DataRow
                dr = dt.Rows(0)
                ' The first column of the first row is returned and converted to Integer
                ' implicitly; when names repeat, only that first match is used.
                Return dr(0)
            Else            '------------------------------------------------------- not found
                lblErrorMsg.Text &= "计算机名称不存在。"
                divError.Visible = True

            End If
            dt = Nothing

        Catch ex As Exception
            ' Unlike the Bind methods, this path writes the stack trace to the page and makes no
            ' log entry.
            lblErrorMsg.Text &= ex.Message & vbCrLf & vbCrLf
            lblErrorMsg.Text &= ex.StackTrace
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Runs on the first request only. An expired session redirects away; otherwise each button,
    ''' link and checkbox column is shown or hidden from one permission check. Visibility is kept in
    ''' view state for later postbacks, and the click handlers check the same permissions again.
    ''' </summary>
    Private Sub Secure()
        '------------------------------------------------------------------------------
        'Function: hide items if user is not permitted to reference this page
        'Modify: -
        '------------------------------------------------------------------------------

        Try
            Dim link As HyperLinkColumn
            Dim objSecurity As New Security

            'expire check
            If objSecurity.IsExpired Then
                'redirect to expire page
                Response.Redirect("../expired.aspx")
            Else
                ' delete computer button
                cmdDeleteComputer.Visible = objSecurity.GetPermission(Task.ComputerDelete)

                ' edit computer button
                cmdEditComputer.Visible = objSecurity.GetPermission(Task.ComputerEdit)

                ' Log Service link
                lnkService.Visible = objSecurity.GetPermission(Task.ServiceCallAdd)
                ' Each separator label follows the visibility of the link it precedes, so hidden
                ' links leave no stray separators.
                lblSep1.Visible = lnkService.Visible

                ' Edit Computer link 
                lnkEdit.Visible = cmdEditComputer.Visible
                lblSep2.Visible = lnkEdit.Visible

                ' Scanning Computer link 
                lnkScan.Visible = cmdEditComputer.Visible
                lblSep3.Visible = lnkScan.Visible

                ' Scan and schedule links, and the fourth separator, all follow ComputerEdit
                ' through lnkScan.
                lnkSchedule.Visible = lnkScan.Visible
                lblSep4.Visible = lnkScan.Visible

                ' delete drive button 
                cmdDeleteDrives.Visible = objSecurity.GetPermission(Task.ComputerDriveDelete)
                ' The checkbox column is visible only while the matching delete button is.
                dgDrives.Columns(0).Visible = cmdDeleteDrives.Visible

                ' add peripheral button
                cmdAddPeripheral.Visible = objSecurity.GetPermission(Task.ComputerPeripheralAdd)

                ' delete peripherals button
                cmdDeletePeripherals.Visible = objSecurity.GetPermission(Task.ComputerPeripheralDelete)
                dgPeripherals.Columns(0).Visible = cmdDeletePeripherals.Visible

                ' edit peripheral 
                link = dgPeripherals.Columns(1)
                ' Clearing DataNavigateUrlField leaves the peripheral column without a link
                ' target, so users without edit permission see the text but cannot navigate from
                ' it.
                If Not objSecurity.GetPermission(Task.ComputerPeripheralEdit) Then
                    'ensure user not be permitted still manage to redirect 
                    'to edit peripheral page via add item
                    link.DataNavigateUrlField = ""
                End If

                'use authorize software
                cmdAuthorize.Visible = objSecurity.GetPermission(Task.SoftwareAuthorization)
                cmdDeauthorize.Visible = cmdAuthorize.Visible
                cmdRemoveSoftware.Visible = objSecurity.GetPermission(Task.ComputerSoftwareDelete)
                ' The software checkbox column is needed if either approval or removal is allowed.
                dgSoftware.Columns(0).Visible = (cmdAuthorize.Visible Or cmdRemoveSoftware.Visible)
            End If
        Catch ex As System.Threading.ThreadAbortException
            ' Response.Redirect ends the response by throwing ThreadAbortException. It is rethrown
            ' so that the general catch below does not treat a normal redirect as a failure.
            Throw
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
            ' Any other failure while checking permissions sends the user to the default page.
            ' That redirect also ends the response.
            Response.Redirect("../default.aspx")
        End Try
    End Sub

    ''' <summary>
    ''' Public with the Repeater ItemDataBound signature, so it can be wired from markup. It sizes
    ''' each partition cell to that partition's share of the disk.
    ''' </summary>
    Public Sub rptPartition_DataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs)
        '----------------------------------------------------------------------------------------
        'Function: Setup the partition by the percentage of partition
        'Modify: -
        '-----------------------------------------------------------------------------------------

        Dim td As HtmlTableCell
        Dim dr As DataRow
        Dim drv As DataRowView

        ' Header and footer items have ItemIndex -1 and no data row, so they are skipped.
        If Not e.Item.ItemIndex < 0 Then
            ' select the cell in >partition cell
            td = CType(e.Item.FindControl("tdPartition"), HtmlTableCell)

            'set cell width in percentage
            drv = CType(e.Item.DataItem(), DataRowView)
            dr = drv.Row
            ' Perc comes from BindPartitions, is capped at 1, and reaches here as a DataRowView
            ' row because the source is a DataSet.
            Dim PercDisk As Double = Convert.ToDouble(dr("Perc"))
            ' "P0" formats the fraction as a whole percentage, and spaces are removed because some
            ' cultures write '25 %'. For example, 0.25 becomes '25%' and 1 becomes '100%'.
            td.Width = PercDisk.ToString("P0").Replace(" ", "")
        End If
    End Sub

End Class
End Namespace
