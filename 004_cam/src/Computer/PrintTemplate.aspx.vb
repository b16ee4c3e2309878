' Renders a printable summary of one computer record. On the first request, Page_Load takes a
' numeric ComputerID from the query string, stores it in lblComputerID and calls a series of Bind
' methods; each one queries through Helper and fills labels or data-bound lists. BindComputer runs
' first because it fills lblComputerName, which BindLastLogTime uses to search the scan log and
' the other methods quote in their failure messages. Each Bind method catches its own errors,
' writes them to the system log under the remote user name and adds the message to the error
' panel, so a failing section leaves the rest of the page to render.
Namespace Computer

Public Class PrintTemplate : Inherits System.Web.UI.Page
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents lblComputerName As System.Web.UI.WebControls.Label
    Protected WithEvents lblMachineType As System.Web.UI.WebControls.Label
    Protected WithEvents lblDeptName As System.Web.UI.WebControls.Label
    Protected WithEvents lblSite As System.Web.UI.WebControls.Label
    Protected WithEvents lblMakeModel As System.Web.UI.WebControls.Label
    Protected WithEvents lblSerialNo As System.Web.UI.WebControls.Label
    Protected WithEvents lblMemory As System.Web.UI.WebControls.Label
    Protected WithEvents lblSystem As System.Web.UI.WebControls.Label
    Protected WithEvents lblIP As System.Web.UI.WebControls.Label
    Protected WithEvents lblCc As System.Web.UI.WebControls.Label
    Protected WithEvents lblMailTo As System.Web.UI.WebControls.Label
    Protected WithEvents lblUserName As System.Web.UI.WebControls.Label
    Protected WithEvents lblPurchaseDate As System.Web.UI.WebControls.Label
    Protected WithEvents lblInvoiceNo As System.Web.UI.WebControls.Label
    Protected WithEvents lblVendor As System.Web.UI.WebControls.Label
    Protected WithEvents dlCPUs As System.Web.UI.WebControls.DataList
    Protected WithEvents dgSoftware As System.Web.UI.WebControls.DataGrid
    Protected WithEvents dgPeripherals As System.Web.UI.WebControls.DataGrid
    Protected WithEvents dgDrives As System.Web.UI.WebControls.DataGrid
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblLanguage As System.Web.UI.WebControls.Label
    Protected WithEvents lblStatus As System.Web.UI.WebControls.Label
    Protected WithEvents dsNIC As System.Web.UI.WebControls.DataList
    Protected WithEvents lblBIOSVersion As System.Web.UI.WebControls.Label
    Protected WithEvents lblBIOSDate As System.Web.UI.WebControls.Label
    Protected WithEvents lblAssetNo As System.Web.UI.WebControls.Label

    Protected WithEvents lblLastScan As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Carries the requested ComputerID for the whole request. Every Bind query appends this text
    ''' directly to its WHERE clause, so it must be set before any Bind method runs.
    ''' </summary>
    Protected WithEvents lblComputerID As System.Web.UI.WebControls.Label
    Protected WithEvents lblOwner As System.Web.UI.WebControls.Label
    Protected WithEvents lblMANo As System.Web.UI.WebControls.Label
    Protected WithEvents lblMAExpiry As System.Web.UI.WebControls.Label
    Protected WithEvents lblMAVendor As System.Web.UI.WebControls.Label
    Protected WithEvents tblFootNote As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblSysRemark As System.Web.UI.WebControls.Label
    Protected WithEvents lblPONo As System.Web.UI.WebControls.Label
    Protected WithEvents lblRemark As System.Web.UI.WebControls.Label
    Protected WithEvents lblMAStart As System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    'private objects
    Private objHelp As Helper
    ''' <summary>
    ''' Remote user name read in Page_Load and passed with every system log entry these methods
    ''' write.
    ''' </summary>
    Private UserName As String

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub
#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    ''' <summary>
    ''' Fills the header labels from a single joined row. The INNER JOINs drop the computer entirely
    ''' if its status or machine type row is missing, while the LEFT JOINs keep it with empty
    ''' department, site or maintenance vendor.
    ''' </summary>
    Private Sub BindComputer()
        Try
            'create a DataSet on the selected Computer
            Dim sSQL As String
            sSQL = "select Computers.*, DeptName, SiteName, TypeName, Status, SIName "
            sSQL &= "from Computers INNER JOIN "
            sSQL &= "ComputerStatuses ON Computers.StatusID = ComputerStatuses.StatusID INNER JOIN "
            sSQL &= "MachineTypes ON Computers.TypeID = MachineTypes.TypeID LEFT OUTER JOIN "
            sSQL &= "Depts ON Computers.DeptID = Depts.DeptID LEFT OUTER JOIN "
            sSQL &= "Sites ON Computers.SiteID = Sites.SiteID LEFT OUTER JOIN "
            sSQL &= "SI ON Computers.MAVendor = SI.SID "
            sSQL &= "where ComputerID = " & lblComputerID.Text
            Dim ds As DataSet = objHelp.GetDataSet(sSQL)
            With ds.Tables(0)
                ' When no row matches, the labels keep their markup defaults and no error is
                ' shown.
                If .Rows.Count > 0 Then
                    With .Rows(0)
                        If Not .IsNull("TypeName") Then lblMachineType.Text = Server.HtmlEncode(Convert.ToString(.Item("TypeName")))
                        If Not .IsNull("ComputerName") Then lblComputerName.Text = Server.HtmlEncode(Convert.ToString(.Item("ComputerName")))
                        If Not .IsNull("UserName") Then lblUserName.Text = Server.HtmlEncode(Convert.ToString(.Item("UserName")))
                        If Not .IsNull("DeptName") Then lblDeptName.Text = Server.HtmlEncode(Convert.ToString(.Item("DeptName")))
                        If Not .IsNull("SiteName") Then lblSite.Text = Server.HtmlEncode(Convert.ToString(.Item("SiteName")))
                        If Not .IsNull("SerialNo") Then lblSerialNo.Text = Server.HtmlEncode(Convert.ToString(.Item("SerialNo")))
                        If Not .IsNull("Memory") Then lblMemory.Text = Server.HtmlEncode(Convert.ToString(.Item("Memory")))
                        If Not .IsNull("MailTo") Then lblMailTo.Text = Server.HtmlEncode(Convert.ToString(.Item("MailTo")))
                        If Not .IsNull("Cc") Then lblCc.Text = Server.HtmlEncode(Convert.ToString(.Item("Cc")))
                        ' Dates use the long date pattern "D" of the current culture and are not
                        ' HTML-encoded, since the formatted text comes from a date value.
                        If Not .IsNull("PurchaseDate") Then lblPurchaseDate.Text = Format(.Item("PurchaseDate"), "D")
                        If Not .IsNull("InvoiceNo") Then lblInvoiceNo.Text = Server.HtmlEncode(Convert.ToString(.Item("InvoiceNo")))
                        If Not .IsNull("Vendor") Then lblVendor.Text = Server.HtmlEncode(Convert.ToString(.Item("Vendor")))
                        If Not .IsNull("Language") Then lblLanguage.Text = Server.HtmlEncode(Convert.ToString(.Item("Language")))
                        If Not .IsNull("Status") Then lblStatus.Text = Server.HtmlEncode(Convert.ToString(.Item("Status")))
                        If Not .IsNull("AssetNo") Then lblAssetNo.Text = Server.HtmlEncode(Convert.ToString(.Item("AssetNo")))
                        If Not .IsNull("Owner") Then lblOwner.Text = Server.HtmlEncode(Convert.ToString(.Item("Owner")))
                        If Not .IsNull("MAStartDate") Then lblMAStart.Text = Format(.Item("MAStartDate"), "D")
                        If Not .IsNull("MAExpiryDate") Then lblMAExpiry.Text = Format(.Item("MAExpiryDate"), "D")
                        If Not .IsNull("MANo") Then lblMANo.Text = Server.HtmlEncode(Convert.ToString(.Item("MANo")))
                        ' The test is on the MAVendor key but the text shown is the joined SIName.
                        ' If the SI row is missing, SIName is DBNull, Convert.ToString gives an
                        ' empty string and the label ends up blank.
                        If Not .IsNull("MAVendor") Then lblMAVendor.Text = Server.HtmlEncode(Convert.ToString(.Item("SIName")))
                        If Not .IsNull("PONo") Then lblPONo.Text = Server.HtmlEncode(Convert.ToString(.Item("PONo")))
                        ' Encoding happens before the line breaks become <BR>, so the inserted
                        ' tags are not escaped while any markup in the remark text is.
                        If Not .IsNull("Remarks") Then lblRemark.Text = Server.HtmlEncode(Convert.ToString(.Item("Remarks"))).Replace(vbCrLf, "<BR>")
                        If Not .IsNull("BIOSDate") Then lblBIOSDate.Text = Convert.ToDateTime(.Item("BIOSDate")).ToString("D")
                        If Not .IsNull("BIOSVersion") Then lblBIOSVersion.Text = Server.HtmlEncode(Convert.ToString(.Item("BIOSVersion")))
                        ' The trailing space separates make from model, and the Trim below removes
                        ' it when Model is null, e.g. Make "Dell" with no model gives "Dell", not
                        ' "Dell ".
                        If Not .IsNull("Make") Then lblMakeModel.Text = Server.HtmlEncode(Convert.ToString(.Item("Make"))) & " "
                        If Not .IsNull("Model") Then lblMakeModel.Text &= Server.HtmlEncode(Convert.ToString(.Item("Model")))
                        lblMakeModel.Text = lblMakeModel.Text.Trim
                        ' Builds the system line from up to three parts, e.g. OS "Windows", Build
                        ' "2600", ServicePack "SP3" gives "Windows Build 2600 SP3". Each Trim
                        ' strips the leading space when the earlier parts were null, so Build
                        ' alone gives "Build 2600".
                        If Not .IsNull("OS") Then lblSystem.Text = Server.HtmlEncode(Convert.ToString(.Item("OS")))
                        If Not .IsNull("Build") Then
                            lblSystem.Text &= " Build " & Server.HtmlEncode(Convert.ToString(.Item("Build")))
                            lblSystem.Text = lblSystem.Text.Trim
                        End If
                        If Not .IsNull("ServicePack") Then
                            lblSystem.Text &= " " & Server.HtmlEncode(Convert.ToString(.Item("ServicePack")))
                            lblSystem.Text = lblSystem.Text.Trim
                        End If
                        If Not .IsNull("IP") Then      'format the ip address
                            Dim arrIP() As String = Split(.Item("IP"), " ")
                            Dim i As Integer
                            For i = LBound(arrIP) To UBound(arrIP)
                                lblIP.Text &= Server.HtmlEncode(arrIP(i).Trim) & "<br>"
                            Next
                        End If
                    End With
                End If
            End With
        Catch Exp As Exception
            ' Logs the full message and stack trace, but only the short exception message is shown
            ' on the page. Text is appended, so messages from several failing sections accumulate.
            Dim strMsg As String = "读取计算机记录失败。"
            strMsg &= vbCrLf & vbCrLf & Exp.Message & vbCrLf & vbCrLf & Exp.StackTrace
            objHelp.AddSysLog(strMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= Exp.Message
            divError.Visible = True
        End Try
    End Sub
    ''' <summary>
    ''' Binds every CPU row of the computer to the data list, whose item template decides which
    ''' columns appear.
    ''' </summary>
    Private Sub BindCPU()
        Try
            Dim sSQL As String = "select * from CPUs where ComputerID = " & lblComputerID.Text
            Dim ds As DataSet
            ds = objHelp.GetDataSet(sSQL)
            dlCPUs.DataSource = ds
            dlCPUs.DataBind()
        Catch Exp As Exception
            Dim strMsg As String = "读取处理器列表在计算机" & lblComputerName.Text & "失败。"
            strMsg &= vbCrLf & vbCrLf & Exp.Message & vbCrLf & vbCrLf & Exp.StackTrace
            objHelp.AddSysLog(strMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= Exp.Message
            divError.Visible = True
        End Try
    End Sub
    Private Sub BindDrives()
        Try
            ' Binds all drive rows of the computer to the drives grid.
            Dim sSQL As String = "SELECT * FROM Drives WHERE ComputerID = " & lblComputerID.Text
            Dim ds As DataSet
            ds = objHelp.GetDataSet(sSQL)
            dgDrives.DataSource = ds
            dgDrives.DataBind()
        Catch Exp As Exception
            Dim strMsg As String = "读取磁盘驱动器列表在计算机" & lblComputerName.Text & "失败。"
            strMsg &= vbCrLf & vbCrLf & Exp.Message & vbCrLf & vbCrLf & Exp.StackTrace
            objHelp.AddSysLog(strMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= Exp.Message
            divError.Visible = True
        End Try
    End Sub
    ''' <summary>
    ''' Shows the time of the most recent computer scan. The scan log is matched by name rather than
    ''' ID, so this depends on BindComputer having filled lblComputerName first.
    ''' </summary>
    Private Sub BindLastLogTime()
        Try
            Dim sSQL As String
            sSQL = "SELECT TOP 1 LogTime "
            sSQL &= "FROM ScanLog "
            ' The label holds HTML-encoded text, so HtmlDecode recovers the raw name, and doubling
            ' single quotes keeps it a valid SQL string literal.
            sSQL &= "WHERE ComputerName = '" & Server.HtmlDecode(lblComputerName.Text).Replace("'", "''") & "' AND "
            sSQL &= "Status = 'Computer Scan' "
            sSQL &= "ORDER BY LogTime DESC "
            Dim dt As DataTable = objHelp.GetDataSet(sSQL).Tables(0)
            If dt.Rows.Count > 0 Then
                Dim dtLastScan As DateTime = Convert.ToDateTime(dt.Rows(0).Item(0))
                ' Long date plus 24-hour time, e.g. a scan at 2:05 pm prints the long date
                ' followed by " 14:05".
                lblLastScan.Text = dtLastScan.ToString("D") & " " & dtLastScan.ToString("HH:mm")
            End If
            dt = Nothing
        Catch Exp As Exception
            Dim strMsg As String = "读取上次扫瞄时间在计算机" & lblComputerName.Text & "失败。"
            strMsg &= vbCrLf & vbCrLf & Exp.Message & vbCrLf & vbCrLf & Exp.StackTrace
            objHelp.AddSysLog(strMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= Exp.Message
            divError.Visible = True
        End Try
    End Sub
    Private Sub BindNIC()
        ' Skips the section silently when the NIC table is absent. A failure inside the check also
        ' counts as absent.
        If NICTableExist() = False Then Exit Sub    'incase NIC table not found, abort
        Try
            Dim sSQL As String = "SELECT * FROM NIC WHERE ComputerID = " & lblComputerID.Text
            Dim ds As DataSet
            ds = objHelp.GetDataSet(sSQL)
            dsNIC.DataSource = ds
            dsNIC.DataBind()
        Catch Exp As Exception
            Dim strMsg As String = "读取网络卡列表在计算机" & lblComputerName.Text & "失败。"
            strMsg &= vbCrLf & vbCrLf & Exp.Message & vbCrLf & vbCrLf & Exp.StackTrace
            objHelp.AddSysLog(strMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= Exp.Message
            divError.Visible = True
        End Try
    End Sub
    Private Sub BindPeripherals()
        Try
            Dim sSQL As String
            sSQL = "SELECT ComputerPeripheralID, SerialNo, Vendor, PONo, InvoiceNo, PurchaseDate, "
            sSQL &= "AssetNo, SIName, MAStartDate, MAExpiryDate, MANo, "
            ' Builds a single display description from brand, description and category. Under SQL
            ' Server's default null concatenation, a NULL in any of the three makes the whole
            ' description NULL.
            sSQL &= "Brand + N' ' + Description + N' ' + Category AS Description "
            sSQL &= "FROM ComputerPeripherals cp INNER JOIN "
            sSQL &= "Peripherals p ON cp.PeripheralID = p.PeripheralID INNER JOIN "
            sSQL &= "Brands ON p.BrandID = Brands.BrandID INNER JOIN "
            sSQL &= "Cats ON p.CatID = Cats.CatID LEFT OUTER JOIN "
            sSQL &= "SI ON cp.MAVendor = SI.SID "
            sSQL &= "WHERE ComputerID = " & lblComputerID.Text
            ' This query runs on a separately created Helper, while the error path still logs
            ' through objHelp.
            Dim o As New Helper
            Dim ds As DataSet
            ds = o.GetDataSet(sSQL)
            dgPeripherals.DataSource = ds
            dgPeripherals.DataBind()
        Catch Exp As Exception
            Dim strMsg As String = "读取外设列表在计算机" & lblComputerName.Text & "失败。"
            strMsg &= vbCrLf & vbCrLf & Exp.Message & vbCrLf & vbCrLf & Exp.StackTrace
            objHelp.AddSysLog(strMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= Exp.Message
            divError.Visible = True
        End Try
    End Sub
    Private Sub BindSoftware()
        Try
            Dim sSQL As String
            sSQL = "select cs.SoftwareID, [Description], Version, "
            ' The CASE has no ELSE, so unapproved software gets NULL and shows as an empty cell
            ' instead of "no".
            sSQL &= "CASE Approved WHEN 1 THEN 'yes' END as Approved "
            sSQL &= "from ComputerSoftware cs INNER JOIN "
            sSQL &= "Software ON cs.SoftwareID = Software.SoftwareID "
            sSQL &= "where ComputerID = " & lblComputerID.Text & " AND "
            ' Only software flagged ShowOnComputer appears, sorted alphabetically by description.
            sSQL &= "ShowOnComputer = 1 "
            sSQL &= " order by Description"
            Dim ds As DataSet = objHelp.GetDataSet(sSQL)
            dgSoftware.DataSource = ds
            dgSoftware.DataBind()
        Catch Exp As Exception
            Dim strMsg As String = "读取软件列表在计算机" & lblComputerName.Text & "失败。"
            strMsg &= vbCrLf & vbCrLf & Exp.Message & vbCrLf & vbCrLf & Exp.StackTrace
            objHelp.AddSysLog(strMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= Exp.Message
            divError.Visible = True
        End Try
    End Sub

    Private Function NICTableExist() As Boolean
        Try
            ' sp_tables returns one row per matching table, so an empty result means no NIC table
            ' in the current database.
            Dim sSQL As String = "exec sp_tables NIC"
            Dim ds As DataSet
            ds = objHelp.GetDataSet(sSQL)
            If ds.Tables(0).Rows.Count > 0 Then Return True Else Return False
        Catch Exp As Exception
            lblErrorMsg.Text &= Exp.Message
            divError.Visible = True
            ' Exit Function leaves the Boolean return value at its default False, so BindNIC skips
            ' the NIC section after the error is shown.
            Exit Function
        End Try
    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        ' Data is bound only on the first request. A missing or non-numeric ComputerID leaves the
        ' page empty with no error shown.
        If Me.Page.IsPostBack = False Then
            If Not Request.QueryString("ComputerID") Is Nothing Then
                If IsNumeric(Request.QueryString("ComputerID")) Then
                    lblComputerID.Text = Request.QueryString("ComputerID")
                    ' Order matters. BindComputer must run before BindLastLogTime and before the
                    ' error messages that quote the computer name.
                    BindComputer()
                    BindLastLogTime()
                    BindCPU()
                    BindNIC()
                    BindDrives()
                    BindPeripherals()
                    BindSoftware()
                    'show computer footnote if requested
                    If objHelp.GetDefaultValue(Config.ShowComputerFootNote) <> "" Then
                        If CBool(objHelp.GetDefaultValue(Config.ShowComputerFootNote)) = True Then
                            tblFootNote.Visible = True
                            lblSysRemark.Text = objHelp.GetDefaultValue(Config.ComputerFootNote).Replace(vbCrLf, "<br>")
                        End If
                    End If

                End If
            End If
        End If

    End Sub

End Class

End Namespace
