Option Explicit On 

Imports System.Web.UI.WebControls

Namespace Computer

    Public Class Edit
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Created fresh in Page_Load on every request, because page fields do not survive between
        ''' requests. Every database read, every write and every system-log entry on this page goes
        ''' through it, so it must exist before any Bind, Validate or Save method runs.
        ''' </summary>
        Private objHelp As Helper
        ''' <summary>
        ''' WriteScanLog creates this during a save and calls Append on it. WriteScanLogItem then
        ''' adds change items to the same object, so the two must run in that order within one
        ''' request.
        ''' </summary>
        Dim ScanLog As ScanLogWriter
        ''' <summary>
        ''' Only CheckLicense creates and uses this writer. It logs under the Scan category as the
        ''' fixed user "System" rather than the signed-in user.
        ''' </summary>
        Dim SysLog As SysLogWriter

        ''' <summary>
        ''' Read from the REMOTE_USER server variable on every request. It is passed to each
        ''' system-log and scan-log entry written by this page.
        ''' </summary>
        Dim UserName As String
        ''' <summary>
        ''' Set only by GetSQL on the insert path, to the ID it fetches for the new row. The update
        ''' path and every query use lblComputerID instead.
        ''' </summary>
        Dim ComputerID As Integer

        Protected WithEvents lblCaption As System.Web.UI.WebControls.Label
        Protected WithEvents lblMachineType As System.Web.UI.WebControls.Label

        Protected WithEvents lnkComputerName As System.Web.UI.WebControls.HyperLink

        Protected WithEvents txtComputerName As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtUserName As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtIP As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtMake As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtModel As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtSerialNo As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtMemory As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtOS As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtVersion As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtBuild As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtServicePack As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtLanguage As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtMailTo As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtCc As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtPurchaseDate As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtVendor As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtInvoiceNo As System.Web.UI.WebControls.TextBox
        Protected WithEvents cboTypeID As System.Web.UI.WebControls.DropDownList
        Protected WithEvents cboDeptID As System.Web.UI.WebControls.DropDownList
        Protected WithEvents cboSiteID As System.Web.UI.WebControls.DropDownList
        Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
        ''' <summary>
        ''' Most catch blocks append to this with &amp;=, so several failures in one request
        ''' accumulate. cmdSave_Click clears it first and later treats any text here as proof that
        ''' an earlier step failed.
        ''' </summary>
        Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
        Protected WithEvents rfvComputerName As System.Web.UI.WebControls.RequiredFieldValidator
        Protected WithEvents txtBIOSDate As System.Web.UI.WebControls.TextBox
        ''' <summary>
        ''' Hidden at the start of each save and made visible by every step that writes to
        ''' lblErrorMsg.
        ''' </summary>
        Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
        Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
        Protected WithEvents cmdClose As System.Web.UI.HtmlControls.HtmlInputButton
        ''' <summary>
        ''' Checked after every successful save, whether the record was added or changed.
        ''' </summary>
        Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
        Protected WithEvents cboStatus As System.Web.UI.WebControls.DropDownList
        Protected WithEvents txtAssetNo As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtBIOSVersion As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtOwner As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtMAExpiry As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtMANo As System.Web.UI.WebControls.TextBox
        Protected WithEvents cboMAVendor As System.Web.UI.WebControls.DropDownList
        Protected WithEvents txtPO As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtRemark As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtMAStart As System.Web.UI.WebControls.TextBox
        ''' <summary>
        ''' Holds the record ID as text. Every method here converts it with CType(..., Double) and
        ''' treats 0 as a new computer and any other number as an existing row, so it must always
        ''' hold numeric text. As a server control its text is kept across postbacks, which is how
        ''' the save handler knows the mode.
        ''' </summary>
        Protected WithEvents lblComputerID As System.Web.UI.WebControls.Label

#Region " Web Form Designer Generated Code "

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub


        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

#End Region

        ''' <summary>
        ''' Loads the row whose ID is in lblComputerID and copies each non-null column into its
        ''' control. It formats date columns as yyyy-MM-dd and selects dropdown items through
        ''' SetIndex. The dropdowns must already be bound, which Page_Load ensures by calling the
        ''' Bind methods first. If no row matches, every control keeps its current value.
        ''' </summary>
        Private Sub BindComputer()

            Try
                Dim dsComputer As DataSet

                Dim strQuery As String
                ' The ID is concatenated into the query as text. Page_Load fills the label only
                ' after IsNumeric has accepted the query-string value.
                strQuery = "SELECT * FROM Computers WHERE ComputerID = " & lblComputerID.Text

                dsComputer = objHelp.GetDataSet(strQuery)

                Dim dt As DataTable
                Dim dr As DataRow

                dt = dsComputer.Tables(0)

                If dt.Rows.Count > 0 Then
                    dr = dt.Rows(0)

                    ' ComputerName is copied without a null check, unlike the columns below, so
                    ' the code expects every row to carry a name. A failed conversion ends up in
                    ' the catch block.
                    lnkComputerName.Text = CType(dr("ComputerName"), String)
                    txtComputerName.Text = CType(dr("ComputerName"), String)
                    ' A null column is simply skipped, so its textbox keeps its current text.
                    If Not (dr.IsNull("UserName")) Then txtUserName.Text = CType(dr("UserName"), String)
                    If Not (dr.IsNull("IP")) Then txtIP.Text = CType(dr("IP"), String)
                    If Not (dr.IsNull("Make")) Then txtMake.Text = CType(dr("Make"), String)
                    If Not (dr.IsNull("Model")) Then txtModel.Text = CType(dr("Model"), String)
                    If Not (dr.IsNull("SerialNo")) Then txtSerialNo.Text = CType(dr("SerialNo"), String)
                    If Not (dr.IsNull("Memory")) Then txtMemory.Text = CType(dr("Memory"), String)
                    If Not (dr.IsNull("OS")) Then txtOS.Text = CType(dr("OS"), String)
                    If Not (dr.IsNull("Version")) Then txtVersion.Text = CType(dr("Version"), String)
                    If Not (dr.IsNull("Build")) Then txtBuild.Text = CType(dr("Build"), String)
                    If Not (dr.IsNull("ServicePack")) Then txtServicePack.Text = CType(dr("ServicePack"), String)
                    If Not (dr.IsNull("Language")) Then txtLanguage.Text = CType(dr("Language"), String)
                    If Not (dr.IsNull("MailTo")) Then txtMailTo.Text = CType(dr("MailTo"), String)
                    If Not (dr.IsNull("Cc")) Then txtCc.Text = CType(dr("Cc"), String)
                    If Not (dr.IsNull("InvoiceNo")) Then txtInvoiceNo.Text = CType(dr("InvoiceNo"), String)
                    If Not (dr.IsNull("Vendor")) Then txtVendor.Text = CType(dr("Vendor"), String)
                    If Not (dr.IsNull("MANo")) Then txtMANo.Text = CType(dr("MANo"), String)
                    If Not (dr.IsNull("Owner")) Then txtOwner.Text = CType(dr("Owner"), String)
                    If Not (dr.IsNull("PONo")) Then txtPO.Text = CType(dr("PONo"), String)
                    If Not (dr.IsNull("Remarks")) Then txtRemark.Text = CType(dr("Remarks"), String)

                    ' Dates are shown as yyyy-MM-dd. This is the same form WriteScanLogItem uses
                    ' when comparing dates, so saving an untouched date does not log a change.
                    If Not (dr.IsNull("BIOSDate")) Then txtBIOSDate.Text = Convert.ToDateTime(dr("BIOSDate")).ToString("yyyy-MM-dd")
                    If Not (dr.IsNull("BIOSVersion")) Then txtBIOSVersion.Text = CType(dr("BIOSVersion"), String)
                    If Not (dr.IsNull("AssetNo")) Then txtAssetNo.Text = CType(dr("AssetNo"), String)
                    If Not (dr.IsNull("PurchaseDate")) Then txtPurchaseDate.Text = Convert.ToDateTime(dr("PurchaseDate")).ToString("yyyy-MM-dd")

                    If Not (dr.IsNull("MAStartDate")) Then txtMAStart.Text = Convert.ToDateTime(dr("MAStartDate")).ToString("yyyy-MM-dd")
                    If Not (dr.IsNull("MAExpiryDate")) Then txtMAExpiry.Text = Convert.ToDateTime(dr("MAExpiryDate")).ToString("yyyy-MM-dd")

                    ' SetIndex has to run before SelectedItem is read so the type label shows this
                    ' row's type name. If no item matches the stored TypeID, SetIndex leaves none
                    ' selected and the DropDownList reports its first item.
                    If Not (dr.IsNull("TypeID")) Then
                        SetIndex(cboTypeID, CType(dr("TypeID"), Integer))
                        lblMachineType.Text = cboTypeID.SelectedItem.Text
                    End If

                    ' These IDs are matched against the values bound by BindSite, BindDept,
                    ' BindStatus and BindSI. When a column is null, the list keeps its earlier
                    ' selection: for status, that is the default of 1 set in Page_Load.
                    If Not (dr.IsNull("SiteID")) Then SetIndex(cboSiteID, CType(dr("SiteID"), Integer))
                    If Not (dr.IsNull("DeptID")) Then SetIndex(cboDeptID, CType(dr("DeptID"), Integer))
                    If Not (dr.IsNull("StatusID")) Then SetIndex(cboStatus, CType(dr("StatusID"), Integer))
                    If Not (dr.IsNull("MAVendor")) Then SetIndex(cboMAVendor, CType(dr("MAVendor"), Integer))

                    dr = Nothing
                End If

                dt = Nothing

            Catch ex As Exception
                ' The system log receives the message plus the stack trace, while the page shows
                ' only the exception message.
                Dim msg As String
                msg = "读取计算机记录失败。"
                msg &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                objHelp.AddSysLog(msg, SysLogCategory.Error, UserName)

                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try

        End Sub

        '***
        ' *  Retrieve all the departments from the database
        ' *  and bind to the dropdownlist.
        ' *****
        Private Sub BindDept()

            Try
                Dim dsD As DataSet
                Dim strQuery As String

                ' The first SELECT supplies a row with ID 0 and a null name, which gives the list
                ' a blank choice. GetSQL and WriteScanLogItem read a selected value of 0 as "no
                ' department" and store NULL. The trailing ORDER BY applies to the whole union.
                strQuery = "select 0 as DeptID, NULL as DeptName UNION ALL "
                ' UNION ALL pairs columns by position, so select * only works while Depts has
                ' exactly an ID column followed by a name column, matching the dummy row.
                strQuery &= "select * from Depts order by DeptName"
                dsD = objHelp.GetDataSet(strQuery)

                cboDeptID.DataSource = dsD
                cboDeptID.DataBind()

            Catch ex As Exception
                Dim msg As String
                msg = "读取部门列表失败。"
                msg &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                objHelp.AddSysLog(msg, SysLogCategory.Error, UserName)

                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try

        End Sub

        ''' <summary>
        ''' Binds cboMAVendor from the SI table, with the same blank 0 entry used by the department
        ''' and site lists. A selection of 0 is later saved as a null MAVendor.
        ''' </summary>
        Private Sub BindSI()
            ' SI_LIST

            Dim strQuery As String

            Try
                ' The column names SID and SIName in the dummy row must match the real columns,
                ' since the bound list reads both rows through the same fields.
                strQuery = "select 0 as SID, NULL as SIName UNION ALL "
                strQuery &= "select SID, SIName from SI order by SIName"
                cboMAVendor.DataSource = objHelp.GetDataSet(strQuery)
                cboMAVendor.DataBind()

            Catch ex As Exception
                Dim msg As String
                msg = "读取服务供货商失败。"
                msg &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                objHelp.AddSysLog(msg, SysLogCategory.Error, UserName)

                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try

        End Sub

        ''' <summary>
        ''' Binds cboSiteID, using the same blank-0 pattern as BindDept so that a site can be left
        ''' unset.
        ''' </summary>
        Private Sub BindSite()

            Try
                Dim dsL As DataSet
                Dim strQuery As String

                ' The dummy row's 0 is what GetSQL tests for when deciding to write SiteID = NULL.
                strQuery = "select 0 as SiteID, NULL as SiteName UNION ALL "
                strQuery &= "select SiteID, SiteName from Sites order by SiteName"
                dsL = objHelp.GetDataSet(strQuery)

                cboSiteID.DataSource = dsL
                cboSiteID.DataBind()

            Catch ex As Exception
                Dim msg As String
                msg = "读取地点列表失败。"
                msg &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                objHelp.AddSysLog(msg, SysLogCategory.Error, UserName)

                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try

        End Sub

        ''' <summary>
        ''' No blank row is added here, so some status is always selected. GetSQL therefore writes
        ''' StatusID directly, with no NULL branch.
        ''' </summary>
        Private Sub BindStatus()

            Try
                Dim dsS As DataSet
                Dim strQuery As String

                strQuery = "select * from ComputerStatuses order by Status"
                dsS = objHelp.GetDataSet(strQuery)

                cboStatus.DataSource = dsS
                cboStatus.DataBind()

            Catch ex As Exception
                Dim msg As String
                msg = "读取计算机状态列表失败。"
                msg &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                objHelp.AddSysLog(msg, SysLogCategory.Error, UserName)

                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try

        End Sub

        ''' <summary>
        ''' Like the status list, this list has no blank entry, so a type is always chosen. It is
        ''' ordered by TypeID rather than by name.
        ''' </summary>
        Private Sub BindType()

            Try
                Dim dsT As DataSet
                Dim strQuery As String

                strQuery = "select * from MachineTypes order by TypeID"
                dsT = objHelp.GetDataSet(strQuery)

                cboTypeID.DataSource = dsT
                cboTypeID.DataBind()

            Catch ex As Exception
                Dim msg As String
                msg = "读取计算机类型列表失败。"
                msg &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                objHelp.AddSysLog(msg, SysLogCategory.Error, UserName)

                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try

        End Sub

        '***
        ' *  Verify that we are still within the license count.
        ' *****
        Private Function CheckLicense() As Boolean

            ' The writer gets its abort prefix up front, so the over-limit branch and the
            ' exception branch both append their reason to the same text before calling Append.
            SysLog = New SysLogWriter
            SysLog.Category = SysLogCategory.Scan
            SysLog.UserName = "System"
            SysLog.Details = "Computer data processing aborted. "

            Dim lic As License

            Try
                lic = New License
                ' This runs only when a new record is saved, because cmdSave_Click calls
                ' CheckLicense just for ID 0. Edits of existing records never reach this check.
                If lic.Validate() = False Then
                    With SysLog
                        ' The message reports Used + 1, the count the new computer would bring.
                        ' For example, with Used = 50 and Authorized = 50 it reads 51 against 50.
                        .Details &= "计算机数量 (" & CType(lic.Used + 1, String) & ") 超过已购买用戶证 (" & CType(lic.Authorized, String) & ") 数量"
                        .Append()
                    End With

                    Me.lblErrorMsg.Text = "计算机数量超过已购买用戶证数量"
                    Me.divError.Visible = True

                    Return False
                End If

                Return True

            Catch ex As Exception
                ' On an exception the details are logged, but no Return runs. The function then
                ' ends with Boolean's default of False, so the save stops.
                With SysLog
                    .Details &= ex.Message
                    .Append()
                End With
            End Try
        End Function

        ''' <summary>
        ''' Runs the save in a fixed order: the permission check, a non-blank name, the license
        ''' check for new records, the unique-name check, building the SQL, the scan-log writes, and
        ''' finally one Execute. Each guard exits early, and the scan log compares the stored row
        ''' with the form before Execute changes that row.
        ''' </summary>
        Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
            Dim logmsg As String

            ' Cleared first because later steps append to lblErrorMsg, and the check before
            ' Execute treats any text as a failure.
            Me.lblErrorMsg.Text = ""
            Me.divError.Visible = False

            ' Permission is checked again on postback. On denial, Secure has already shown and
            ' logged the refusal, and the button is hidden.
            If Not (Secure()) Then
                cmdSave.Visible = False
                Exit Sub
            End If

            ' A name made only of spaces ends the save with no message and no log entry.
            If Me.txtComputerName.Text.Trim = "" Then Exit Sub

            ' Because of AndAlso, CheckLicense is called only for a new record (ID 0). An existing
            ' record is saved whatever the license state.
            If CType(Me.lblComputerID.Text, Double) = 0 AndAlso _
                Not (CheckLicense()) Then

                Exit Sub
            End If

            logmsg = ""

            ' The log text starts with an add or modify prefix, then gets the quoted name. Each
            ' outcome appends its own ending, such as the failure text for a duplicate name.
            If CType(lblComputerID.Text, Double) = 0 Then
                logmsg &= "新增"
            Else
                logmsg &= "修改"
            End If

            logmsg &= "计算机记录'" & txtComputerName.Text & "' "

            ' ValidateName returns False both for a duplicate and for a query failure. Its catch
            ' block has written error text in the failure case, so that case exits here without
            ' being logged as a duplicate.
            If ValidateName() = False Then
                If Me.lblErrorMsg.Text <> "" Then Exit Sub
                logmsg &= "失败。计算机名称'" & Me.txtComputerName.Text & "'已经存在。"
                objHelp.AddSysLog(logmsg, SysLogCategory.Error, UserName)

                Me.lblErrorMsg.Text &= "计算机名称已经存在。"
                Me.divError.Visible = True

                Exit Sub
            End If

            Dim strQuery As String

            Try
                ' GetSQL runs before the scan-log methods. For a new record it fetches the new ID
                ' into ComputerID but leaves lblComputerID at 0, so WriteScanLogItem finds no
                ' stored row and logs all of the initial values.
                strQuery = GetSQL()
                ' This must come before WriteScanLogItem, which adds items to the ScanLog object
                ' created here. The base scan-log record is appended at this point, whatever
                ' Execute later returns.
                WriteScanLog()
                WriteScanLogItem()

                '*  no error, continue saving the record
                If Me.lblErrorMsg.Text <> "" Then
                    Exit Sub
                End If

                ' The success entry and chkClose are set only when Execute returns True.
                If objHelp.Execute(strQuery) Then

                    logmsg &= "成功。详情请参阅计算机日志"
                    objHelp.AddSysLog(logmsg, SysLogCategory.Modification, UserName)

                    ' post back to server as add new is selected
                    If CType(lblComputerID.Text, Double) = 0 Then
                        chkClose.Checked = True
                    Else
                        ' For an existing record the helper and scan-log references are released.
                        ' chkClose is then checked on both paths.
                        objHelp = Nothing

                        ScanLog = Nothing
                    End If

                    chkClose.Checked = True

                End If

            Catch ex As Exception

                ' Any exception from building the SQL, writing the scan log or Execute lands here.
                ' The full text with stack trace goes to the system log under Error, and the
                ' message alone goes to the page.
                logmsg &= "失败。"
                logmsg &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                objHelp.AddSysLog(logmsg, SysLogCategory.Error, UserName)

                Me.lblErrorMsg.Text &= ex.Message
                Me.divError.Visible = True

            End Try

        End Sub

        ''' <summary>
        ''' Builds one INSERT or UPDATE statement as a string from the form, choosing by whether
        ''' lblComputerID is 0. Text is trimmed, has single quotes doubled and is wrapped as an
        ''' N'...' Unicode literal, so O'Neil becomes N'O''Neil'. Dates pass only if IsDate accepts
        ''' them. Dropdown IDs go in unquoted, with 0 meaning NULL for department, site and
        ''' cboMAVendor.
        ''' </summary>
        Private Function GetSQL() As String
            Dim xSQL As String

            If CType(Me.lblComputerID.Text, Double) = 0 Then
                ' The fetched ID is kept in ComputerID and used only as the first value of the
                ' VALUES list below.
                ComputerID = CType(objHelp.GetNextID("Computers", "ComputerID", 1, 1), Integer)

                ' The column list and the values appended below must stay in the same order, with
                ' 32 entries each. A new column needs its value added at the matching position.
                xSQL = "INSERT INTO Computers ("
                xSQL &= "ComputerID, ComputerName, TypeID, DeptID, SiteID, StatusID, UserName, "
                xSQL &= "Make, Model, Memory, IP, OS, Version, Build, ServicePack, SerialNo, "
                xSQL &= "MailTo, Cc, PurchaseDate, Vendor, InvoiceNo, Language, BIOSDate, BIOSVersion, "
                xSQL &= "AssetNo, MAStartDate, MAExpiryDate, MAVendor, MANo, Owner, PONo, Remarks"
                xSQL &= ") VALUES ("
                xSQL &= CType(ComputerID, String) & ", "

                xSQL &= "N'" & Me.txtComputerName.Text.Trim.Replace("'", "''") & "', "
                ' Type and status lists have no blank entry, so their selected values are written
                ' without a NULL test.
                xSQL &= Me.cboTypeID.SelectedItem.Value & ", "

                '***
                ' *  retrieves or provides the selected value in the drop-down list.
                ' *  Selected values are string values. If you need to get the selected
                ' *  value as a numerical data type, convert it to the required data type.
                ' *****
                If CType(Me.cboDeptID.SelectedValue, Double) <> 0 Then
                    xSQL &= Me.cboDeptID.SelectedItem.Value & ", "
                Else : xSQL &= "NULL, "
                End If

                If CType(Me.cboSiteID.SelectedValue, Double) <> 0 Then
                    xSQL &= Me.cboSiteID.SelectedItem.Value & ", "
                Else : xSQL &= "NULL, "
                End If

                xSQL &= Me.cboStatus.SelectedItem.Value & ", "

                ' Each optional text field writes NULL when it is blank after trimming and the
                ' escaped literal otherwise. For example, "  " gives NULL and " abc " gives
                ' N'abc'.
                If Me.txtUserName.Text.Trim() = "" Then
                    xSQL &= "NULL, "
                Else
                    xSQL &= "N'" & Me.txtUserName.Text.Trim.Replace("'", "''") & "', "
                End If

                If Me.txtMake.Text.Trim() = "" Then
                    xSQL &= "NULL, "
                Else
                    xSQL &= "N'" & Me.txtMake.Text.Trim.Replace("'", "''") & "', "
                End If

                If Me.txtModel.Text.Trim() = "" Then
                    xSQL &= "NULL, "
                Else
                    xSQL &= "N'" & Me.txtModel.Text.Trim.Replace("'", "''") & "', "
                End If

                If Me.txtMemory.Text.Trim() = "" Then
                    xSQL &= "NULL, "
                Else
                    xSQL &= "N'" & Me.txtMemory.Text.Trim.Replace("'", "''") & "', "
                End If

                If Me.txtIP.Text.Trim() = "" Then
                    xSQL &= "NULL, "
                Else
                    xSQL &= "N'" & Me.txtIP.Text.Trim.Replace("'", "''") & "', "
                End If

                If Me.txtOS.Text.Trim() = "" Then
                    xSQL &= "NULL, "
                Else
                    xSQL &= "N'" & Me.txtOS.Text.Trim.Replace("'", "''") & "', "
                End If

                If Me.txtVersion.Text.Trim() = "" Then
                    xSQL &= "NULL, "
                Else
                    xSQL &= "N'" & Me.txtVersion.Text.Trim.Replace("'", "''") & "', "
                End If

                If Me.txtBuild.Text.Trim() = "" Then
                    xSQL &= "NULL, "
                Else
                    xSQL &= "N'" & Me.txtBuild.Text.Trim.Replace("'", "''") & "', "
                End If

                If Me.txtServicePack.Text.Trim() = "" Then
                    xSQL &= "NULL, "
                Else
                    xSQL &= "N'" & Me.txtServicePack.Text.Trim.Replace("'", "''") & "', "
                End If

                If Me.txtSerialNo.Text.Trim() = "" Then
                    xSQL &= "NULL, "
                Else
                    xSQL &= "N'" & Me.txtSerialNo.Text.Trim.Replace("'", "''") & "', "
                End If

                If Me.txtMailTo.Text.Trim() = "" Then
                    xSQL &= "NULL, "
                Else
                    xSQL &= "N'" & Me.txtMailTo.Text.Trim.Replace("'", "''") & "', "
                End If

                If Me.txtCc.Text.Trim() = "" Then
                    xSQL &= "NULL, "
                Else
                    xSQL &= "N'" & Me.txtCc.Text.Trim.Replace("'", "''") & "', "
                End If

                ' Dates are tested with IsDate and sent in plain quotes rather than N'...',
                ' leaving the database to parse the text. Anything IsDate rejects, including an
                ' empty box, becomes NULL.
                If IsDate(txtPurchaseDate.Text) Then
                    xSQL &= "'" & txtPurchaseDate.Text.Replace("'", "''") & "', "
                Else : xSQL &= "NULL, "
                End If

                If Me.txtVendor.Text.Trim() = "" Then
                    xSQL &= "NULL, "
                Else
                    xSQL &= "N'" & Me.txtVendor.Text.Trim.Replace("'", "''") & "', "
                End If

                If Me.txtInvoiceNo.Text.Trim() = "" Then
                    xSQL &= "NULL, "
                Else
                    xSQL &= "N'" & Me.txtInvoiceNo.Text.Trim.Replace("'", "''") & "', "
                End If

                If Me.txtLanguage.Text.Trim() = "" Then
                    xSQL &= "NULL,"
                Else
                    xSQL &= "N'" & Me.txtLanguage.Text.Trim.Replace("'", "''") & "', "
                End If

                ' This date is trimmed before quoting, whereas the purchase and maintenance dates
                ' are sent exactly as typed.
                If Not (IsDate(txtBIOSDate.Text)) Then
                    xSQL &= "NULL,"
                Else : xSQL &= "'" & Me.txtBIOSDate.Text.Trim().Replace("'", "''") & "',"
                End If

                If Me.txtBIOSVersion.Text.Trim() = "" Then
                    xSQL &= "NULL,"
                Else
                    xSQL &= "N'" & Me.txtBIOSVersion.Text.Trim.Replace("'", "''") & "',"
                End If


                If Me.txtAssetNo.Text.Trim() = "" Then
                    xSQL &= "NULL, "
                Else
                    xSQL &= "N'" & Me.txtAssetNo.Text.Trim.Replace("'", "''") & "', "
                End If

                ' MAStartDate, MAExpiryDate, MAVendor, MANo, Owner, PONo, Remarks
                If IsDate(Me.txtMAStart.Text) Then
                    xSQL &= "'" & Me.txtMAStart.Text.Replace("'", "''") & "', "
                Else : xSQL &= "NULL, "
                End If

                If IsDate(Me.txtMAExpiry.Text) Then
                    xSQL &= "'" & Me.txtMAExpiry.Text.Replace("'", "''") & "', "
                Else
                    xSQL &= "NULL, "
                End If


                ' The 0 entry added by BindSI maps to NULL. Any other value is written unquoted as
                ' an ID.
                If CType(Me.cboMAVendor.SelectedValue, Double) = 0 Then
                    xSQL &= "NULL, "
                Else : xSQL &= Me.cboMAVendor.SelectedValue & ", "
                End If

                If Me.txtMANo.Text.Trim() = "" Then
                    xSQL &= "NULL, "
                Else
                    xSQL &= "N'" & Me.txtMANo.Text.Trim.Replace("'", "''") & "', "
                End If

                If Me.txtOwner.Text.Trim() = "" Then
                    xSQL &= "NULL, "
                Else
                    xSQL &= "N'" & Me.txtOwner.Text.Trim.Replace("'", "''") & "', "
                End If

                If Me.txtPO.Text.Trim() = "" Then
                    xSQL &= "NULL, "
                Else
                    xSQL &= "N'" & Me.txtPO.Text.Trim.Replace("'", "''") & "', "
                End If

                If Me.txtRemark.Text.Trim() = "" Then
                    ' Remarks is the last value, so nothing separates it from the closing
                    ' parenthesis appended next.
                    xSQL &= "NULL"
                Else
                    xSQL &= "N'" & Me.txtRemark.Text.Trim.Replace("'", "''") & "'"
                End If

                xSQL &= ")"

            Else
                ' The UPDATE sets every column except ComputerID, so each save rewrites the whole
                ' row from the form.
                xSQL = "UPDATE Computers SET "
                xSQL &= "ComputerName = N'" & Me.txtComputerName.Text.Trim.Replace("'", "''") & "', "

                If Me.txtUserName.Text.Trim() = "" Then
                    xSQL &= "UserName = NULL, "
                Else
                    xSQL &= "UserName = N'" & Me.txtUserName.Text.Trim.Replace("'", "''") & "', "
                End If

                ' Unlike the INSERT, these text columns have no blank test, so an empty box stores
                ' an empty string rather than NULL. Only UserName, MANo, Owner, PONo and Remarks
                ' are set to NULL when blank.
                xSQL &= "Make = N'" & Me.txtMake.Text.Trim().Replace("'", "''") & "', "
                xSQL &= "Model = N'" & Me.txtModel.Text.Trim.Replace("'", "''") & "', "
                xSQL &= "Memory = N'" & Me.txtMemory.Text.Trim.Replace("'", "''") & "', "
                xSQL &= "IP = N'" & Me.txtIP.Text.Trim.Replace("'", "''") & "', "
                xSQL &= "OS = N'" & Me.txtOS.Text.Trim.Replace("'", "''") & "', "
                xSQL &= "Version = N'" & Me.txtVersion.Text.Trim.Replace("'", "''") & "', "
                xSQL &= "Build = N'" & Me.txtBuild.Text.Trim.Replace("'", "''") & "', "
                xSQL &= "ServicePack = N'" & Me.txtServicePack.Text.Trim.Replace("'", "''") & "', "
                xSQL &= "SerialNo = N'" & Me.txtSerialNo.Text.Trim.Replace("'", "''") & "', "
                xSQL &= "TypeID = " & Me.cboTypeID.SelectedItem.Value & ", "
                xSQL &= "StatusID = " & Me.cboStatus.SelectedItem.Value & ", "
                xSQL &= "MailTo = N'" & Me.txtMailTo.Text.Trim.Replace("'", "''") & "', "
                xSQL &= "Cc = N'" & Me.txtCc.Text.Trim.Replace("'", "''") & "', "
                xSQL &= "Vendor= N'" & Me.txtVendor.Text.Trim.Replace("'", "''") & "', "
                xSQL &= "InvoiceNo = N'" & Me.txtInvoiceNo.Text.Trim.Replace("'", "''") & "', "
                xSQL &= "Language = N'" & Me.txtLanguage.Text.Trim.Replace("'", "''") & "', "

                xSQL &= "BIOSVersion = N'" & Me.txtBIOSVersion.Text.Trim.Replace("'", "''") & "', "
                xSQL &= "AssetNo = N'" & Me.txtAssetNo.Text.Trim.Replace("'", "''") & "', "

                ' As in the INSERT, a department or site selection of 0 becomes NULL and any other
                ' value is written as an unquoted ID.
                If CType(Me.cboDeptID.SelectedValue, Double) = 0 Then
                    xSQL &= "DeptID = NULL, "
                Else : xSQL &= "DeptID = " & Me.cboDeptID.SelectedItem.Value & ", "
                End If

                If CType(Me.cboSiteID.SelectedValue, Double) = 0 Then
                    xSQL &= "SiteID = NULL, "
                Else : xSQL &= "SiteID = " & Me.cboSiteID.SelectedItem.Value & ", "
                End If

                If IsDate(Me.txtPurchaseDate.Text) Then
                    xSQL &= "PurchaseDate = '" & Me.txtPurchaseDate.Text.Replace("'", "''") & "', "
                Else : xSQL &= "PurchaseDate = NULL, "
                End If

                ' MAStartDate, MAExpiryDate, MAVendor, MANo, Owner, PONo, Remarks
                If IsDate(Me.txtMAStart.Text) Then
                    xSQL &= "MAStartDate = '" & Me.txtMAStart.Text.Replace("'", "''") & "', "
                Else : xSQL &= "MAStartDate = NULL, "
                End If

                If IsDate(Me.txtMAExpiry.Text) Then
                    xSQL &= "MAExpiryDate = '" & Me.txtMAExpiry.Text.Replace("'", "''") & "', "
                Else : xSQL &= "MAExpiryDate = NULL, "
                End If

                If CType(Me.cboMAVendor.SelectedValue, Double) = 0 Then
                    xSQL &= "MAVendor = NULL, "
                Else : xSQL &= "MAVendor = " & Me.cboMAVendor.SelectedValue & ", "
                End If

                If Me.txtMANo.Text.Trim() = "" Then
                    xSQL &= "MANo = NULL, "
                Else
                    xSQL &= "MANo = N'" & Me.txtMANo.Text.Trim.Replace("'", "''") & "', "
                End If

                If Me.txtOwner.Text.Trim() = "" Then
                    xSQL &= "Owner = NULL, "
                Else
                    xSQL &= "Owner = N'" & Me.txtOwner.Text.Trim.Replace("'", "''") & "', "
                End If

                If IsDate(Me.txtBIOSDate.Text) Then
                    xSQL &= "BIOSDate = '" & Me.txtBIOSDate.Text.Replace("'", "''") & "', "
                Else : xSQL &= "BIOSDate = NULL, "
                End If

                If Me.txtPO.Text.Trim() = "" Then
                    xSQL &= "PONo = NULL, "
                Else
                    xSQL &= "PONo = N'" & Me.txtPO.Text.Trim.Replace("'", "''") & "', "
                End If

                ' Remarks is the last SET item, so it ends with a space before the WHERE clause
                ' instead of a comma.
                If Me.txtRemark.Text.Trim() = "" Then
                    xSQL &= "Remarks = NULL "
                Else
                    xSQL &= "Remarks = N'" & Me.txtRemark.Text.Trim.Replace("'", "''") & "' "
                End If

                ' The row is chosen by the ID that Page_Load copied from the query string on the
                ' first request.
                xSQL &= "WHERE ComputerID = " & Me.lblComputerID.Text
            End If

            Return xSQL

        End Function

        ''' <summary>
        ''' Gives each input an inline width style so that it fills its cell. txtBIOSVersion gets a
        ''' fixed width value instead of 100%. Page_Load calls this only on the first request.
        ''' </summary>
        Private Sub InitAttributes()

            txtBuild.Attributes.Add("style", "width:100%")
            txtCc.Attributes.Add("style", "width:100%")
            txtComputerName.Attributes.Add("style", "width:100%")
            txtInvoiceNo.Attributes.Add("style", "width:100%")
            txtIP.Attributes.Add("style", "width:100%")
            txtLanguage.Attributes.Add("style", "width:100%")
            txtMailTo.Attributes.Add("style", "width:100%")
            txtMake.Attributes.Add("style", "width:100%")
            txtMemory.Attributes.Add("style", "width:100%")
            txtModel.Attributes.Add("style", "width:100%")
            txtOS.Attributes.Add("style", "width:100%")
            txtPurchaseDate.Attributes.Add("style", "width:100%")
            txtSerialNo.Attributes.Add("style", "width:100%")
            txtServicePack.Attributes.Add("style", "width:100%")
            txtUserName.Attributes.Add("style", "width:100%")
            txtVendor.Attributes.Add("style", "width:100%")
            txtVersion.Attributes.Add("style", "width:100%")

            cboDeptID.Attributes.Add("style", "width:100%")
            cboSiteID.Attributes.Add("style", "width:100%")
            cboTypeID.Attributes.Add("style", "width:100%")
            cboStatus.Attributes.Add("style", "width:100%")

            txtAssetNo.Attributes.Add("style", "width:100%")
            txtBIOSDate.Attributes.Add("style", "width:100%")
            txtBIOSVersion.Attributes.Add("style", "width:200")
            txtMAStart.Attributes.Add("style", "width:100%")
            txtMAExpiry.Attributes.Add("style", "width:100%")
            txtMANo.Attributes.Add("style", "width:100%")
            cboMAVendor.Attributes.Add("style", "width:100%")
            txtOwner.Attributes.Add("style", "width:100%")
            txtPO.Attributes.Add("style", "width:100%")
            txtRemark.Attributes.Add("style", "width:100%")

        End Sub

        ''' <summary>
        ''' On every request this creates the helper and reads the user name, since fields do not
        ''' survive. On the first request only, it styles the inputs, binds all lists before
        ''' BindComputer selects within them, and defaults the status. It then loads the record for
        ''' a numeric ID, shows the header that fits the mode, and offers Save only with permission.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            objHelp = New Helper()

            ' UserName must be set before any Bind method runs, because their catch blocks log
            ' under it.
            UserName = Request.ServerVariables("REMOTE_USER")

            If Not (Page.IsPostBack) Then
                InitAttributes()

                '*  load all the combo box items to make the user feel fast
                BindSI()

                BindDept()
                BindSite()
                BindType()
                BindStatus()

                '*  set setting for new computer
                SetIndex(cboStatus, 1)

                ' The status default of 1 set above is replaced by BindComputer when the loaded
                ' row has a StatusID.
                Dim id As String
                If Not (Request.QueryString("ComputerID") Is Nothing) Then
                    id = Request.QueryString("ComputerID")
                    ' A missing or non-numeric ComputerID is ignored, so the page stays in add
                    ' mode.
                    If IsNumeric(id) Then

                        Me.lblComputerID.Text = Request.QueryString("ComputerID")
                        BindComputer()

                        ' The ID is appended to the link's existing NavigateUrl, so that URL must
                        ' end where an ID can follow.
                        lnkComputerName.NavigateUrl &= Me.lblComputerID.Text
                    End If
                End If

                ' Exactly one header shows: the caption for a new record (ID 0), or the type label
                ' and name link for an existing one.
                lblCaption.Visible = (CType(lblComputerID.Text, Double) = 0)
                lblMachineType.Visible = (CType(lblComputerID.Text, Double) > 0)
                lnkComputerName.Visible = (CType(lblComputerID.Text, Double) > 0)

                ' Secure runs after lblComputerID is set, so it checks edit permission for an
                ' existing record and add permission otherwise.
                cmdSave.Visible = Secure()
            End If

        End Sub

        '***
        ' *  Verify that the user can edit or add computer records.
        ' *****
        Private Function Secure() As Boolean
            Dim msg As String

            ' Picks the ComputerAdd or ComputerEdit permission by whether the ID is 0. On denial
            ' it sets the page message, logs a Security entry and returns False. On an exception
            ' only the message is shown, and the function ends with the Boolean default of False.
            Try

                Dim p As Security
                p = New Security

                If CType(Me.lblComputerID.Text, Double) = 0 Then
                    If p.GetPermission(Task.ComputerAdd) = False Then

                        Me.lblErrorMsg.Text = "新增计算机记录被拒绝"
                        Me.divError.Visible = True

                        msg = "新增计算机记录被拒绝。"
                        objHelp.AddSysLog(msg, SysLogCategory.Security, UserName)

                        Return False
                    End If
                Else
                    If p.GetPermission(Task.ComputerEdit) = False Then

                        Me.lblErrorMsg.Text = "修改计算机记录被拒绝"
                        Me.divError.Visible = True

                        msg = "修改计算机记录被拒绝。"
                        objHelp.AddSysLog(msg, SysLogCategory.Security, UserName)

                        Return False
                    End If
                End If

                Return True

            Catch ex As Exception
                Me.lblErrorMsg.Text &= ex.Message
                Me.divError.Visible = True
            End Try

        End Function

        '***
        ' *  Set the combobox's index appropriate for the provided value
        ' *****
        Private Sub SetIndex(ByVal DropDownList As DropDownList, ByVal Value As Integer)
            ' Walks every item and sets Selected only where the item value, converted to Double,
            ' equals Value, clearing all the others so no earlier selection lingers. With Value 3
            ' and items 0, 1, 3, only the third is selected. With no match nothing is selected. A
            ' non-numeric item value makes the conversion throw.
            Dim li As ListItem

            For Each li In DropDownList.Items
                li.Selected = (CType(li.Value, Double) = Value)
            Next
        End Sub

        '***
        ' *  Validate that the computer name is unique in the database
        ' *****
        Private Function ValidateName() As Boolean

            Try
                Dim strQuery As String

                ' Looks for another row with the same trimmed name, leaving out this record's own
                ' ID. A new record has ID 0, so every stored row is checked. The function returns
                ' True when no row comes back. On an exception it writes the error text and ends
                ' with the Boolean default of False, which cmdSave_Click tells apart by that text.
                strQuery = "SELECT ComputerID FROM Computers "
                strQuery &= "WHERE ComputerName = N'" & Me.txtComputerName.Text.Trim.Replace("'", "''") & "' AND "
                strQuery &= "ComputerID <> " & Me.lblComputerID.Text

                Dim ds As DataSet
                ds = objHelp.GetDataSet(strQuery)

                Return (ds.Tables(0).Rows.Count = 0)

            Catch ex As Exception
                Me.lblErrorMsg.Text &= ex.Message
                Me.divError.Visible = True
            End Try

        End Function

        '***
        ' *  Write a new record in the ScanLog
        ' *****
        Private Sub WriteScanLog()

            '*  create the base record
            ScanLog = New ScanLogWriter()

            ' ScanLog is created before this Try, so WriteScanLogItem has an object to add items
            ' to even when Append fails here.
            Try
                ScanLog.ComputerName = txtComputerName.Text
                ' Every record written from this page carries this fixed status text together with
                ' the name exactly as typed.
                ScanLog.Status = "人手编辑"
                ScanLog.UserName = UserName

                ScanLog.Append()

            Catch ex As Exception
                Dim msg As String
                msg = "读取计算机记录失败。"
                msg &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                objHelp.AddSysLog(msg, SysLogCategory.Error, UserName)

                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try

        End Sub

        '***
        ' *  Write a new record in the ScanLogItem
        ' *****
        Private Sub WriteScanLogItem()

            ' Reads the stored row with its joined display names, compares it with the form field
            ' by field, and adds one item (label, old value, new value) per change. If no row
            ' comes back, it logs every form value as an initial value. It must run before
            ' Execute, or the stored values would already equal the form.
            Try
                Dim ds As DataSet
                Dim strQuery As String

                '***
                ' *  Read the computer's current values
                ' *****
                strQuery = "SELECT Computers.*, DeptName, SiteName, TypeName, Status, SIName "
                ' Statuses and types use inner joins while department, site and SI use left outer
                ' joins. A row whose StatusID or TypeID has no match therefore returns nothing and
                ' takes the initial-value branch, while nulls in the outer-joined columns still
                ' return the row.
                strQuery &= "FROM Computers INNER JOIN "
                strQuery &= "ComputerStatuses ON Computers.StatusID = ComputerStatuses.StatusID INNER JOIN "
                strQuery &= "MachineTypes ON Computers.TypeID = MachineTypes.TypeID LEFT OUTER JOIN "
                strQuery &= "Depts ON Computers.DeptID = Depts.DeptID LEFT OUTER JOIN "
                strQuery &= "Sites ON Computers.SiteID = Sites.SiteID LEFT OUTER JOIN "
                strQuery &= "SI ON Computers.MAVendor = SI.SID "
                ' For a new record the label still holds 0, so normally no row comes back.
                strQuery &= "WHERE ComputerID = " & Me.lblComputerID.Text

                ds = objHelp.GetDataSet(strQuery)
                With ds.Tables(0)
                    If .Rows.Count > 0 Then
                        Dim dr As DataRow
                        dr = ds.Tables(0).Rows(0)

                        '*  First Block
                        '*  Changed by
                        If Not (Convert.ToString(dr("UserName")).ToLower.Equals(Me.txtUserName.Text.Trim.ToLower)) Then

                            ScanLog.AddItem("最后登入者变更", Convert.ToString(dr("UserName")), txtUserName.Text)
                        End If

                        ' A null stored department is logged only when a non-zero choice is now
                        ' made. Otherwise the stored ID is compared with the selected value
                        ' through late binding, and the joined DeptName becomes the old value.
                        If dr.IsNull("DeptID") Then
                            If CType(Me.cboDeptID.SelectedValue, Double) <> 0 Then ScanLog.AddItem("部门变更", "", Me.cboDeptID.SelectedItem.Text)
                        ElseIf dr("DeptID") <> Me.cboDeptID.SelectedItem.Value Then
                            ScanLog.AddItem("部门名称变更", CType(dr("DeptName"), String), Me.cboDeptID.SelectedItem.Text)
                        End If

                        If dr.IsNull("SiteID") Then
                            If CType(Me.cboSiteID.SelectedValue, Double) <> 0 Then ScanLog.AddItem("地点变更", "", Me.cboSiteID.SelectedItem.Text)
                        ElseIf dr("SiteID") <> Me.cboSiteID.SelectedItem.Value Then
                            ScanLog.AddItem("地点变更", CType(dr("SiteName"), String), Me.cboSiteID.SelectedItem.Text)
                        End If

                        ' The type list has no blank entry, so a null stored TypeID always
                        ' produces an item.
                        If dr.IsNull("TypeID") Then
                            ScanLog.AddItem("计算机类型变更", "", Me.cboTypeID.SelectedItem.Text)
                        ElseIf dr("TypeID") <> Me.cboTypeID.SelectedItem.Value Then
                            ScanLog.AddItem("计算机类型变更", CType(dr("TypeName"), String), Me.cboTypeID.SelectedItem.Text)
                        End If

                        If dr.IsNull("StatusID") Then
                            ScanLog.AddItem("状态变更", "", Me.cboStatus.SelectedItem.Text)
                        ElseIf dr("StatusID") <> Me.cboStatus.SelectedItem.Value Then
                            ScanLog.AddItem("状态变更", CType(dr("Status"), String), Me.cboStatus.SelectedItem.Text)
                        End If

                        ' Text fields follow one pattern. A null stored value is logged only if
                        ' the box is not blank. Otherwise the stored text and the untrimmed box
                        ' are compared case-insensitively: stored "ABC" against typed "abc" adds
                        ' nothing, while "ABC " with a trailing space adds an item.
                        If dr.IsNull("IP") Then
                            If txtIP.Text.Trim <> "" Then ScanLog.AddItem("IP地址变更", "", txtIP.Text)
                        Else
                            If Not (Convert.ToString(dr("IP")).ToLower.Equals(txtIP.Text.ToLower)) Then
                                ScanLog.AddItem("IP地址变更", CType(dr("IP"), String), txtIP.Text)
                            End If
                        End If

                        If dr.IsNull("Make") Then
                            If txtMake.Text.Trim <> "" Then ScanLog.AddItem("制造商变更", "", txtMake.Text)
                        Else
                            If Not (Convert.ToString(dr("Make")).ToLower.Equals(txtMake.Text.ToLower)) Then
                                ScanLog.AddItem("制造商变更", CType(dr("Make"), String), txtMake.Text)
                            End If
                        End If

                        If dr.IsNull("Model") Then
                            If txtModel.Text.Trim <> "" Then ScanLog.AddItem("型号变更", "", txtModel.Text)
                        Else
                            If Not (Convert.ToString(dr("Model")).ToLower.Equals(txtModel.Text.ToLower)) Then
                                ScanLog.AddItem("型号变更", CType(dr("Model"), String), txtModel.Text)
                            End If
                        End If

                        If dr.IsNull("SerialNo") Then
                            If txtSerialNo.Text.Trim <> "" Then ScanLog.AddItem("序号变更", "", txtSerialNo.Text)
                        Else
                            If Not (Convert.ToString(dr("SerialNo")).ToLower.Equals(txtSerialNo.Text.ToLower)) Then
                                ScanLog.AddItem("序号变更", CType(dr("SerialNo"), String), txtSerialNo.Text)
                            End If
                        End If

                        If dr.IsNull("Memory") Then
                            If txtMemory.Text.Trim <> "" Then ScanLog.AddItem("内存变更", "", txtMemory.Text)
                        Else
                            If Not (Convert.ToString(dr("Memory")).ToLower.Equals(txtMemory.Text.ToLower)) Then
                                ScanLog.AddItem("内存变更", CType(dr("Memory"), String), txtMemory.Text)
                            End If
                        End If

                        ' OS, version, build and service pack are logged as one space-joined item.
                        ' With OS null, any non-blank box of the four triggers it. Otherwise a
                        ' difference in any one of the four does, and Convert.ToString treats a
                        ' null part as "".
                        If dr.IsNull("OS") Then
                            If (txtOS.Text & txtVersion.Text & txtBuild.Text & txtServicePack.Text).Trim <> "" Then ScanLog.AddItem("操作系统变更", "", txtOS.Text & " " & txtVersion.Text & " " & txtBuild.Text & " " & txtServicePack.Text)
                        Else
                            If Not (Convert.ToString(dr("OS")).ToLower.Equals(txtOS.Text.ToLower)) _
                                Or Not (Convert.ToString(dr("Version")).ToLower.Equals(txtVersion.Text.ToLower)) _
                                Or Not (Convert.ToString(dr("Build")).ToLower.Equals(txtBuild.Text.ToLower)) _
                                Or Not (Convert.ToString(dr("ServicePack")).ToLower.Equals(txtServicePack.Text.ToLower)) Then
                                ScanLog.AddItem("操作系统变更", dr("OS") & " " & dr("Version") & " " & dr("Build") & " " & dr("ServicePack"), txtOS.Text & " " & txtVersion.Text & " " & txtBuild.Text & " " & txtServicePack.Text)
                            End If
                        End If

                        If dr.IsNull("Owner") Then
                            If txtOwner.Text.Trim <> "" Then ScanLog.AddItem("所有人变更", "", txtOwner.Text)
                        Else
                            If Not (Convert.ToString(dr("Owner")).ToLower.Equals(txtOwner.Text.ToLower)) Then
                                ScanLog.AddItem("所有人变更", CType(dr("Owner"), String), txtOwner.Text)
                            End If
                        End If

                        If dr.IsNull("Language") Then
                            If txtLanguage.Text.Trim <> "" Then ScanLog.AddItem("语言变更", "", txtLanguage.Text)
                        Else
                            If Not (Convert.ToString(dr("Language")).ToLower.Equals(txtLanguage.Text.ToLower)) Then
                                ScanLog.AddItem("语言变更", CType(dr("Language"), String), txtLanguage.Text)
                            End If
                        End If

                        If dr.IsNull("Vendor") Then
                            If txtVendor.Text.Trim <> "" Then ScanLog.AddItem("锁售商变更", "", txtVendor.Text)
                        Else
                            If Not (Convert.ToString(dr("Vendor")).ToLower.Equals(txtVendor.Text.ToLower)) Then
                                ScanLog.AddItem("锁售商变更", CType(dr("Vendor"), String), txtVendor.Text)
                            End If
                        End If

                        ' The block runs when either side has a date. Both sides are formatted to
                        ' yyyy-MM-dd before comparing, so the same day typed differently adds
                        ' nothing. A cleared date logs the old text against "".
                        If Not (dr.IsNull("PurchaseDate")) Or IsDate(txtPurchaseDate.Text) Then
                            Dim old, neu As String
                            old = ""
                            neu = ""

                            If Not (dr.IsNull("PurchaseDate")) Then old = Convert.ToDateTime(dr("PurchaseDate")).ToString("yyyy-MM-dd")
                            If (IsDate(txtPurchaseDate.Text)) Then neu = Convert.ToDateTime(txtPurchaseDate.Text).ToString("yyyy-MM-dd")
                            If old <> neu Then
                                ScanLog.AddItem("发票日期变更", old, neu)
                            End If
                        End If

                        If dr.IsNull("InvoiceNo") Then
                            If txtInvoiceNo.Text.Trim <> "" Then ScanLog.AddItem("发票编号变更", "", txtInvoiceNo.Text)
                        Else
                            If Not (Convert.ToString(dr("InvoiceNo")).ToLower.Equals(txtInvoiceNo.Text.ToLower)) Then
                                ScanLog.AddItem("发票编号变更", CType(dr("InvoiceNo"), String), txtInvoiceNo.Text)
                            End If
                        End If

                        ' The stored MAVendor is compared with SelectedValue. Convert.ToString on
                        ' SIName gives "" when the outer join found no SI row.
                        If dr.IsNull("MAVendor") Then
                            If CType(cboMAVendor.SelectedValue, Double) <> 0 Then ScanLog.AddItem("服务供货商变更", "", cboMAVendor.SelectedItem.Text)
                        Else
                            If dr("MAVendor") <> cboMAVendor.SelectedValue Then
                                ScanLog.AddItem("服务供货商变更", Convert.ToString(dr("SIName")), cboMAVendor.SelectedItem.Text)
                            End If
                        End If

                        ' The expiry date uses the same normalise-then-compare steps as the
                        ' purchase date. A date removed from the box is logged with an empty new
                        ' value.
                        If Not (dr.IsNull("MAExpiryDate")) Or IsDate(txtMAExpiry.Text) Then
                            Dim old, neu As String
                            old = ""
                            neu = ""

                            If Not (dr.IsNull("MAExpiryDate")) Then old = Convert.ToDateTime(dr("MAExpiryDate")).ToString("yyyy-MM-dd")
                            If (IsDate(txtMAExpiry.Text)) Then neu = Convert.ToDateTime(txtMAExpiry.Text).ToString("yyyy-MM-dd")
                            If old <> neu Then
                                ScanLog.AddItem("保修合约终止日期变更", old, neu)
                            End If
                        End If

                        If dr.IsNull("MANo") Then
                            If txtMANo.Text.Trim <> "" Then ScanLog.AddItem("保修合约编号变更", "", txtMANo.Text)
                        Else
                            If Not (Convert.ToString(dr("MANo")).ToLower.Equals(txtMANo.Text.ToLower)) Then
                                ScanLog.AddItem("保修合约编号变更", CType(dr("MANo"), String), txtMANo.Text)
                            End If
                        End If

                        If dr.IsNull("MailTo") Then
                            If txtMailTo.Text.Trim <> "" Then ScanLog.AddItem("收信人变更", "", txtMailTo.Text)
                        Else
                            If Not (Convert.ToString(dr("MailTo")).ToLower.Equals(txtMailTo.Text.ToLower)) Then
                                ScanLog.AddItem("收信人变更", CType(dr("MailTo"), String), txtMailTo.Text)
                            End If
                        End If

                        If dr.IsNull("Cc") Then
                            If txtCc.Text.Trim <> "" Then ScanLog.AddItem(" 副本变更", "", txtCc.Text)
                        Else
                            If Not (Convert.ToString(dr("Cc")).ToLower.Equals(txtCc.Text.ToLower)) Then
                                ScanLog.AddItem(" 副本变更", CType(dr("Cc"), String), txtCc.Text)
                            End If
                        End If
                    Else
                        ' insert into db first time
                        ScanLog.AddItem("发现新计算机", "", Me.txtComputerName.Text)

                        ' For a new record every value is logged with an empty old value,
                        ' including blank boxes and the blank dropdown entries. Dates are logged
                        ' as typed, not reformatted.
                        ScanLog.AddItem("最后登入者", "", Me.txtUserName.Text)
                        ScanLog.AddItem("所有人", "", Me.txtOwner.Text)
                        ScanLog.AddItem("部门", "", Me.cboDeptID.SelectedItem.Text)
                        ScanLog.AddItem("地点", "", Me.cboSiteID.SelectedItem.Text)
                        ScanLog.AddItem("计算机类型", "", Me.cboTypeID.SelectedItem.Text)

                        ScanLog.AddItem("IP地址", "", Me.txtIP.Text)
                        ScanLog.AddItem("制造商", "", Me.txtMake.Text)
                        ScanLog.AddItem("型号", "", Me.txtModel.Text)
                        ScanLog.AddItem("序号", "", Me.txtSerialNo.Text)
                        ScanLog.AddItem("内存", "", Me.txtMemory.Text)
                        ScanLog.AddItem("操作系统", "", Me.txtOS.Text & " " & Me.txtVersion.Text & " " & Me.txtBuild.Text & " " & Me.txtServicePack.Text)
                        ScanLog.AddItem("语言", "", Me.txtLanguage.Text)
                        ScanLog.AddItem("BIOS日期", "", Me.txtBIOSDate.Text)
                        ScanLog.AddItem("BIOS版本", "", Me.txtBIOSVersion.Text)
                        ScanLog.AddItem("锁售商", "", Me.txtVendor.Text)
                        ScanLog.AddItem("发票日期", "", Me.txtPurchaseDate.Text)
                        ScanLog.AddItem("发票编号", "", Me.txtInvoiceNo.Text)

                        ScanLog.AddItem("服务供货商", "", Me.cboMAVendor.SelectedItem.Text)
                        ScanLog.AddItem("保修合约开始日期", "", Me.txtMAStart.Text)
                        ScanLog.AddItem("保修合约终止日期", "", Me.txtMAExpiry.Text)
                        ScanLog.AddItem("保修合约编号", "", Me.txtMANo.Text)

                        ScanLog.AddItem("资产编号", "", Me.txtAssetNo.Text)

                        ScanLog.AddItem("收信人", "", txtMailTo.Text)
                        ScanLog.AddItem("副本", "", txtCc.Text)
                    End If
                End With

            Catch ex As Exception
                ' Failures while reading or comparing the stored row are logged with the stack
                ' trace, and the message is appended to the page. The save then stops at the
                ' error-text check before Execute.
                Dim msg As String
                msg = "读取计算机记录失败。"
                msg &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                objHelp.AddSysLog(msg, SysLogCategory.Error, UserName)

                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try

        End Sub

    End Class

End Namespace
