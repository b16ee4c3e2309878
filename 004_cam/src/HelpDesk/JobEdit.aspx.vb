Imports System.Drawing
Imports System.Web.UI.WebControls

Namespace HelpDesk
''' <summary>
''' Edit page for a single help-desk job. The first request fills the lookup lists and, when the
''' query string carries a numeric JobID, loads that job into the form. A save postback checks
''' permission, builds a log text, validates, runs one INSERT or UPDATE, and may email the chosen
''' vendor. A zero in lblJobID marks a new job throughout, and the lbl* display labels keep the
''' values as loaded so the edit log can show before and after.
''' </summary>
Public Class JobEdit
    Inherits System.Web.UI.Page

#Region "Web 窗体设计器生成的代码"
    Protected WithEvents lblCaption As System.Web.UI.WebControls.Label
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents txtContact As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
    Protected WithEvents txtUserPhone As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtContactPhone As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtUser As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboComputer As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboProblem As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtDescription As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboSeverity As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboPriority As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboSI As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboStatus As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Holds the current job ID as text, and zero means a new job. Secure, GetSQL, cmdSave_Click
    ''' and GetJobDs all branch on it or query with it. After a successful insert it is switched to
    ''' the new ID.
    ''' </summary>
    Protected WithEvents lblJobID As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' lblProblem down to lblStatus, plus lblDescription, lblContact and the other text labels, are
    ''' filled by BindJob with the job as loaded. cmdSave_Click reads them on a later postback as
    ''' the "from" side of each value in the edit log.
    ''' </summary>
    Protected WithEvents lblProblem As System.Web.UI.WebControls.Label
    Protected WithEvents lblDescription As System.Web.UI.WebControls.Label
    Protected WithEvents lblContactPhone As System.Web.UI.WebControls.Label
    Protected WithEvents lblUser As System.Web.UI.WebControls.Label
    Protected WithEvents lblUserPhone As System.Web.UI.WebControls.Label
    Protected WithEvents lblPriority As System.Web.UI.WebControls.Label
    Protected WithEvents lblSeverity As System.Web.UI.WebControls.Label
    Protected WithEvents lblSI As System.Web.UI.WebControls.Label
    Protected WithEvents lblStatus As System.Web.UI.WebControls.Label
    Protected WithEvents chkSendMail As System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' txtStatusID, txtSID and txtSubCatID carry an ID back to the server. Page_Load reloads the
    ''' matching list, selects that ID and clears the box so the next postback does not repeat it.
    ''' </summary>
    Protected WithEvents txtStatusID As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSID As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSubCatID As System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkAddProblem As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lnkAddStatus As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lnkAddSI As System.Web.UI.WebControls.HyperLink
    ''' <summary>
    ''' The first entry of this list is the empty row from BindAccessories, so a SelectedIndex above
    ''' zero means a real accessory was picked.
    ''' </summary>
    Protected WithEvents cboAccessory As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Hidden when an existing job is opened, so an accessory can only be attached to a new job's
    ''' description.
    ''' </summary>
    Protected WithEvents trAccessory As System.Web.UI.HtmlControls.HtmlTableRow
    ''' <summary>
    ''' Receives the vendor ID from SetSI (the computer's MAVendor) or from BindJob (the job's SID).
    ''' </summary>
    Protected WithEvents lblSID As System.Web.UI.WebControls.Label
    Protected WithEvents txtAddress As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRefNo As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblAddress As System.Web.UI.WebControls.Label
    Protected WithEvents lblRefNo As System.Web.UI.WebControls.Label
    Protected WithEvents txtResponsible As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblResponsible As System.Web.UI.WebControls.Label
    Protected WithEvents txtUserNote As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblContact As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Checked only after Save succeeds.
    ''' </summary>
    Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox

    'NOTE: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此处放置用户代码以初始化页面
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Created anew in Page_Load on each request. The page's queries, writes, ID lookups and log
    ''' entries go through it, so no other method here may run before Page_Load.
    ''' </summary>
    Private objHelp As Helper
    ''' <summary>
    ''' Taken from the REMOTE_USER server variable and passed with every system log entry this page
    ''' writes.
    ''' </summary>
    Private UserName As String

    ''' <summary>
    ''' Runs only on the first request, from Page_Load. The inline styles stretch each input to the
    ''' width of its table cell.
    ''' </summary>
    Private Sub AddStyle()
        Me.cboComputer.Style.Add("width", "100%")
        Me.cboAccessory.Style.Add("width", "100%")
        Me.cboProblem.Style.Add("width", "100%")
        Me.cboSeverity.Style.Add("width", "100%")
        Me.cboPriority.Style.Add("width", "100%")
        Me.cboSI.Style.Add("width", "100%")
        Me.cboStatus.Style.Add("width", "100%")
        Me.txtContact.Style.Add("width", "100%")
        Me.txtContactPhone.Style.Add("width", "100%")
        Me.txtUser.Style.Add("width", "100%")
        Me.txtUserPhone.Style.Add("width", "100%")
        Me.txtDescription.Style.Add("width", "100%")
        Me.txtAddress.Style.Add("width", "100%")
        Me.txtRefNo.Style.Add("width", "100%")
        Me.txtResponsible.Style.Add("width", "100%")

        Me.txtUserNote.Style.Add("width", "100%")
        Me.txtUserNote.BackColor = Color.WhiteSmoke
    End Sub

    ''' <summary>
    ''' Refills the accessory list for the computer selected in cboComputer, so that list must be
    ''' bound and set first.
    ''' </summary>
    Private Sub BindAccessories()
        Dim sSQL As String
        Dim objError As Exception

        Try
            ' The leading NULL row gives the list an empty first entry, which GetSQL and
            ' SendMailGetMessage treat as "no accessory".
            sSQL = "SELECT NULL AS Accessory UNION ALL "
            sSQL = sSQL & "SELECT Brand + ' ' + "
            sSQL = sSQL & "Description + ' ' + "
            ' The serial part is added only when SerialNo is not NULL, because ' (S/N : ' + NULL
            ' yields NULL and ISNULL turns it into ''. For brand "B1", description "Mouse",
            ' category "Input" and serial "X9" the entry reads "B1 Mouse Input (S/N : X9)";
            ' without a serial it reads "B1 Mouse Input". A NULL brand, description or category
            ' makes the whole entry NULL.
            sSQL = sSQL & "Category + ISNULL(' (S/N : ' + SerialNo + ')', '') "
            sSQL = sSQL & "FROM ComputerPeripherals INNER JOIN "
            sSQL = sSQL & "Peripherals ON ComputerPeripherals.PeripheralID = Peripherals.PeripheralID INNER JOIN "
            sSQL = sSQL & "Brands ON Peripherals.BrandID = Brands.BrandID INNER JOIN "
            sSQL = sSQL & "Cats ON Peripherals.CatID = Cats.CatID "
            sSQL = sSQL & "WHERE ComputerID = " & Me.cboComputer.SelectedValue
            Me.cboAccessory.DataSource = objHelp.GetDataSet(sSQL)
            Me.cboAccessory.DataBind()
        Catch ex As Exception
            objError = ex
            Dim strError As String = "读取计算机外设失败。"
            strError &= vbCrLf & vbCrLf
            strError += objError.Message & vbCrLf & vbCrLf & objError.StackTrace
            objHelp.AddSysLog(strError, SysLogCategory.Error, UserName)
            Me.lblErrorMsg.Text &= objError.Message
            Me.divError.Visible = True
        End Try
    End Sub

    Private Sub BindComputers()
        Dim sSQL As String
        Dim objError As Exception

        Try
            ' Sorted by name. BindJob later matches a job's computer against this display text
            ' rather than by ID.
            sSQL = "SELECT ComputerID, ComputerName FROM Computers ORDER BY ComputerName"
            Me.cboComputer.DataSource = objHelp.GetDataSet(sSQL)
            Me.cboComputer.DataBind()
        Catch ex As Exception
            objError = ex
            Dim strError As String = "读取计算机纪录失败。"
            strError &= vbCrLf & vbCrLf
            strError += objError.Message & vbCrLf & vbCrLf & objError.StackTrace
            objHelp.AddSysLog(strError, SysLogCategory.Error, UserName)
            Me.lblErrorMsg.Text &= objError.Message
            Me.divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Loads one job by the ID in lblJobID and shows it. The lists must already be bound, since
    ''' SetIndex can only select items that exist. If the query returns no row, Rows(0) throws and
    ''' the failure is logged with the job ID.
    ''' </summary>
    Private Sub BindJob()
        Dim sSQL As String
        Dim objDs As DataSet
        Dim objError As Exception

        Try
            sSQL = "SELECT * FROM Jobs WHERE JobID = " & Me.lblJobID.Text
            objDs = objHelp.GetDataSet(sSQL)

            With objDs.Tables(0).Rows(0)
                ' A NULL column leaves its text box untouched.
                If Not .IsNull("Symptom") Then Me.txtDescription.Text = CType(.Item("Symptom"), String)
                If Not .IsNull("Contact") Then Me.txtContact.Text = CType(.Item("Contact"), String)
                If Not .IsNull("ContactPhone") Then Me.txtContactPhone.Text = CType(.Item("ContactPhone"), String)
                If Not .IsNull("UserName") Then Me.txtUser.Text = CType(.Item("UserName"), String)
                If Not .IsNull("UserPhone") Then Me.txtUserPhone.Text = CType(.Item("UserPhone"), String)
                If Not .IsNull("Address") Then Me.txtAddress.Text = CType(.Item("Address"), String)
                If Not .IsNull("RefNo") Then Me.txtRefNo.Text = CType(.Item("RefNo"), String)
                If Not .IsNull("Responsible") Then Me.txtResponsible.Text = CType(.Item("Responsible"), String)

                ' The Jobs row stores the computer's name, not its ID, so a non-numeric name makes
                ' SetIndex match it against item text. The other lists are matched by their
                ' numeric IDs.
                Me.SetIndex(Me.cboComputer, .Item("ComputerName"))
                Me.SetIndex(Me.cboProblem, .Item("ProblemSubCatID"))
                Me.SetIndex(Me.cboSeverity, .Item("Severity"))
                Me.SetIndex(Me.cboPriority, .Item("Priority"))
                Me.SetIndex(Me.cboSI, .Item("SID"))
                Me.SetIndex(Me.cboStatus, .Item("StatusID"))
                ' Records the job's own vendor, replacing whatever SetSI wrote earlier in
                ' Page_Load.
                Me.lblSID.Text = Me.cboSI.SelectedValue
            End With

            ' Snapshot of the loaded values, read back by cmdSave_Click as the "from" side of the
            ' edit log. An empty list leaves SelectedItem as Nothing, and the resulting exception
            ' is caught below.
            Me.lblProblem.Text = Me.cboProblem.SelectedItem.Text
            Me.lblSeverity.Text = Me.cboSeverity.SelectedItem.Text
            Me.lblPriority.Text = Me.cboPriority.SelectedItem.Text
            Me.lblSI.Text = Me.cboSI.SelectedItem.Text
            Me.lblStatus.Text = Me.cboStatus.SelectedItem.Text

            Me.lblDescription.Text = Me.txtDescription.Text
            Me.lblContact.Text = Me.txtContact.Text
            Me.lblContactPhone.Text = Me.txtContactPhone.Text
            Me.lblUser.Text = Me.txtUser.Text
            Me.lblUserPhone.Text = Me.txtUserPhone.Text
            Me.lblAddress.Text = Me.txtAddress.Text
            Me.lblRefNo.Text = Me.txtRefNo.Text
            Me.lblResponsible.Text = Me.txtResponsible.Text
            lblCaption.Text = "服务记录: " + lblJobID.Text
        Catch ex As Exception
            objError = ex
            Dim strError As String = "读取服务记录 (编号 " & Me.lblJobID.Text & ") 失败。"
            strError += vbCrLf & vbCrLf
            strError += objError.Message & vbCrLf & vbCrLf & objError.StackTrace
            objHelp.AddSysLog(strError, SysLogCategory.Error, UserName)
            Me.lblErrorMsg.Text &= objError.Message
            Me.divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Also called on a postback when txtSubCatID carries an ID, so the list is rebuilt from the
    ''' database before that ID is selected.
    ''' </summary>
    Private Sub BindProblems()
        Dim sSQL As String
        Dim objError As Exception

        Try
            sSQL = "SELECT SubCatID, SubCatName FROM ProblemSubCats ORDER BY SubCatName"
            Me.cboProblem.DataSource = objHelp.GetDataSet(sSQL)
            Me.cboProblem.DataBind()
        Catch ex As Exception
            objError = ex
            Dim strError As String = "读取疑难问题失败。"
            strError &= vbCrLf & vbCrLf
            strError += objError.Message & vbCrLf & vbCrLf & objError.StackTrace
            objHelp.AddSysLog(strError, SysLogCategory.Error, UserName)
            Me.lblErrorMsg.Text &= objError.Message
            Me.divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Also called on a postback when txtSID carries an ID, rebuilding the vendor list before
    ''' selection.
    ''' </summary>
    Private Sub BindSI()
        Dim sSQL As String
        Dim objError As Exception

        Try
            sSQL = "SELECT * FROM SI ORDER BY SIName"
            Me.cboSI.DataSource = objHelp.GetDataSet(sSQL)
            Me.cboSI.DataBind()
        Catch ex As Exception
            objError = ex
            Dim strError As String = "读取服务供货商失败。"
            strError &= vbCrLf & vbCrLf
            strError += objError.Message & vbCrLf & vbCrLf & objError.StackTrace
            objHelp.AddSysLog(strError, SysLogCategory.Error, UserName)
            Me.lblErrorMsg.Text &= objError.Message
            Me.divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Also called on a postback when txtStatusID carries an ID, rebuilding the status list before
    ''' selection.
    ''' </summary>
    Private Sub BindStatus()
        Dim sSQL As String
        Dim objError As Exception

        Try
            sSQL = "SELECT * FROM JobStatuses ORDER BY Status"
            Me.cboStatus.DataSource = objHelp.GetDataSet(sSQL)
            Me.cboStatus.DataBind()
        Catch ex As Exception
            objError = ex
            Dim strError As String = "读取服务记录状态失败。"
            strError &= vbCrLf & vbCrLf
            strError += objError.Message & vbCrLf & vbCrLf & objError.StackTrace
            objHelp.AddSysLog(strError, SysLogCategory.Error, UserName)
            Me.lblErrorMsg.Text &= objError.Message
            Me.divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Reads the MAVendor column of the selected computer and, when it is set, shows and selects
    ''' that vendor. For example, MAVendor 7 sets lblSID to "7" and selects the SI item with value
    ''' 7. No row or a NULL leaves the current vendor selection unchanged. A value that is not an
    ''' integer makes Integer.Parse throw, and that is logged.
    ''' </summary>
    Private Sub SetSI()
        Dim sSQL As String
        Dim objError As Exception

        Try
            sSQL = "SELECT MAVendor FROM Computers WHERE ComputerID = " & Me.cboComputer.SelectedValue
            Dim objTable As DataTable = objHelp.GetDataSet(sSQL).Tables(0)
            If objTable.Rows.Count > 0 Then
                If Not objTable.Rows(0).IsNull(0) Then
                    Me.lblSID.Text = CStr(Integer.Parse(CStr(objTable.Rows(0).Item(0))))
                    Me.SetIndex(Me.cboSI, Integer.Parse(CStr(objTable.Rows(0).Item(0))))
                End If
            End If
            objTable = Nothing
        Catch ex As Exception
            objError = ex
            Dim strError As String = "读取服务供货商失败。"
            strError += vbCrLf & vbCrLf
            strError += objError.Message & vbCrLf & vbCrLf & objError.StackTrace
            objHelp.AddSysLog(strError, SysLogCategory.Error, UserName)
            Me.lblErrorMsg.Text &= objError.Message
            Me.divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' All three calls read cboComputer.SelectedValue, so accessories, site address and vendor are
    ''' refreshed for the newly chosen computer. BindAddress overwrites txtAddress only when the
    ''' site has an address; otherwise the previous text stays.
    ''' </summary>
    Private Sub cboComputer_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboComputer.SelectedIndexChanged
        Me.lblErrorMsg.Text = ""
        Me.divError.Visible = False

        Me.BindAccessories()
        Me.BindAddress()
        Me.SetSI()
    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Dim nID As Integer
        Dim strError As String
        Dim strLogMsg As String
        Dim objLogCat As SysLogCategory

        Me.lblErrorMsg.Text = ""
        Me.divError.Visible = False

        ' Permission is checked again on every save, not only when the button was first shown. On
        ' denial the button is hidden and the only log entry is the one Secure writes.
        If Not Secure() Then
            Me.cmdSave.Visible = False
            Exit Sub
        End If

        nID = CType(lblJobID.Text, Integer)
        ' For a new job the next JobID is fetched before validation, so a save that then fails
        ' validation has still asked Helper for an ID.
        If nID = 0 Then nID = CType(objHelp.GetNextID("Jobs", "JobID", 1, 1), Integer)

        ' The log text is assembled before validation and before the write. A new job lists every
        ' chosen value, while an edit pairs each label snapshot from BindJob with the current
        ' control value.
        If CType(lblJobID.Text, Double) = 0 Then
            strLogMsg = "新增服务记录"
            strLogMsg &= vbNewLine
            strLogMsg &= "计算机名称 - '" & Me.cboComputer.SelectedItem.Text & "'." & vbNewLine
            strLogMsg &= "疑难问题 - '" & Me.cboProblem.SelectedItem.Text & "'." & vbNewLine
            strLogMsg &= "严重系数 - '" & Me.cboSeverity.SelectedItem.Text & "'." & vbNewLine
            strLogMsg &= "优先系数 - '" & Me.cboPriority.SelectedItem.Text & "'." & vbNewLine
            strLogMsg &= "服务供货商 - '" & Me.cboSI.SelectedItem.Text & "'." & vbNewLine
            strLogMsg &= "状态 - '" & Me.cboStatus.SelectedItem.Text & "'." & vbNewLine
            strLogMsg &= "问题明細 - '" & Me.txtDescription.Text & "'." & vbNewLine
            strLogMsg &= "联络人 - '" & Me.txtContact.Text & "'." & vbNewLine
            strLogMsg &= "联络人电话 - '" & Me.txtContactPhone.Text & "'." & vbNewLine
            strLogMsg &= "使用者 - '" & Me.txtUser.Text & "'." & vbNewLine
            strLogMsg &= "使用者电话 - '" & Me.txtUserPhone.Text & "'." & vbNewLine
            strLogMsg &= "地址 - '" & Me.txtAddress.Text & "'." & vbNewLine
            strLogMsg &= "参考编号 - '" & Me.txtRefNo.Text & "'." & vbNewLine
            strLogMsg &= "负责人 - '" & Me.txtResponsible.Text & "'." & vbNewLine
        Else
            strLogMsg = "修改服务记录 (编号 " & Me.lblJobID.Text & ")."
            strLogMsg &= vbNewLine
            strLogMsg &= "疑难问题由 '" & Me.lblProblem.Text & "' 修改为 '" & Me.cboProblem.SelectedItem.Text & "'." & vbNewLine
            strLogMsg &= "严重系数由 '" & Me.lblSeverity.Text & "' 修改为 '" & Me.cboSeverity.SelectedItem.Text & "'." & vbNewLine
            strLogMsg &= "优先系数由 '" & Me.lblPriority.Text & "' 修改为 '" & Me.cboPriority.SelectedItem.Text & "'." & vbNewLine
            strLogMsg &= "服务供货商由 '" & Me.lblSI.Text & "' 修改为 '" & Me.cboSI.SelectedItem.Text & "'." & vbNewLine
            strLogMsg &= "状态由 '" & Me.lblStatus.Text & "' 修改为 '" & Me.cboStatus.SelectedItem.Text & "'." & vbNewLine
            strLogMsg &= "问题明細由 '" & Me.lblDescription.Text & "' 修改为 '" & Me.txtDescription.Text & "'." & vbNewLine
            strLogMsg &= "联络人由 '" & Me.lblContact.Text & "' 修改为 '" & Me.txtContact.Text & "'." & vbNewLine
            strLogMsg &= "联络人电话由 '" & Me.lblContactPhone.Text & "' 修改为 '" & Me.txtContactPhone.Text & "'." & vbNewLine
            strLogMsg &= "使用者由 '" & Me.lblUser.Text & "' 修改为 '" & Me.txtUser.Text & "'." & vbNewLine
            strLogMsg &= "使用者电话 由 '" & Me.lblUserPhone.Text & "' 修改为 '" & Me.txtUserPhone.Text & "'." & vbNewLine
            strLogMsg &= "地址由 '" & Me.lblAddress.Text & "' 修改为 '" & Me.txtAddress.Text & "'." & vbNewLine
            strLogMsg &= "参考编号由 '" & Me.lblRefNo.Text & "' 修改为 '" & Me.txtRefNo.Text & "'." & vbNewLine
            strLogMsg &= "负责人由 '" & Me.lblResponsible.Text & "' 修改为 '" & Me.txtResponsible.Text & "'." & vbNewLine
        End If
        strLogMsg &= vbNewLine

        ' A validation failure returns here without logging this text; ValidateAll writes its own
        ' Error entry.
        If Not ValidateAll() Then
            Exit Sub
        End If

        ' strError is filled only by Save's exception path, so a plain False from Execute logs the
        ' failure with no detail.
        If Save(nID, strError) Then
            Me.chkClose.Checked = True
            ' Must run before SendMail, because SendMail reads the job back through GetJobDs using
            ' lblJobID. After this the page treats the job as existing, so a further save updates
            ' rather than inserts.
            If lblJobID.Text = "0" Then Me.lblJobID.Text = CType(nID, String)
            objLogCat = SysLogCategory.Modification
            strLogMsg &= "修改服务记录成功。"
            Me.SendMail()
        Else
            objLogCat = SysLogCategory.Error
            strLogMsg &= "修改服务记录失败。"
            strLogMsg &= vbNewLine & vbNewLine
            strLogMsg &= strError
        End If

        ' One log entry per save attempt that passes validation: Modification on success, or Error
        ' with the exception text on failure.
        objHelp.AddSysLog(strLogMsg, objLogCat, UserName)
    End Sub

    ''' <summary>
    ''' Fills txtAddress from the site linked to the selected computer. A computer without a
    ''' matching site, or a site with a NULL address, leaves the box unchanged.
    ''' </summary>
    Private Sub BindAddress()
        Dim strSQL As String
        Dim objError As Exception

        Try
            strSQL = "SELECT Address "
            strSQL &= "FROM Computers INNER JOIN "
            strSQL &= "Sites ON Computers.SiteID = Sites.SiteID "
            strSQL &= "WHERE ComputerID = " & Me.cboComputer.SelectedValue
            Dim objTable As DataTable = objHelp.GetDataSet(strSQL).Tables(0)
            If objTable.Rows.Count > 0 Then
                If Not objTable.Rows(0).IsNull(0) Then
                    Me.txtAddress.Text = CType(objTable.Rows(0).Item(0), String)
                End If
            End If
            objTable = Nothing
        Catch ex As Exception
            objError = ex
            Dim strError As String = "读取地址失败。"
            strError &= vbCrLf & vbCrLf
            strError += objError.Message & vbCrLf & vbCrLf & objError.StackTrace
            objHelp.AddSysLog(strError, SysLogCategory.Error, UserName)
            Me.lblErrorMsg.Text &= objError.Message
            Me.divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Re-reads the saved job by lblJobID for the mail body. On failure it logs and returns
    ''' Nothing, so the caller's first table access throws and SendMail shows that error.
    ''' </summary>
    Private Function GetJobDs() As DataSet
        Dim sSQL As String
        Dim objError As Exception

        Try
            sSQL = "SELECT * FROM Jobs WHERE JobID = " & Me.lblJobID.Text
            Return objHelp.GetDataSet(sSQL)
        Catch ex As Exception
            objError = ex
            Dim strError As String = "读取服务记录失败。"
            strError += vbCrLf & vbCrLf
            strError += objError.Message & vbCrLf & vbCrLf & objError.StackTrace
            objHelp.AddSysLog(strError, SysLogCategory.Error, UserName)
            Me.lblErrorMsg.Text &= objError.Message
            Me.divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Builds one statement from the form: an INSERT ... SELECT for a new job (zero in lblJobID),
    ''' or otherwise an UPDATE of job nID. Dropdown values go in unquoted as numbers. Text boxes are
    ''' trimmed, their single quotes are doubled, and they are wrapped as N'...' Unicode literals,
    ''' so " O'Neil " becomes N'O''Neil'. An empty box becomes NULL.
    ''' </summary>
    Private Function GetSQL(ByVal nID As Integer) As String
        Dim sSQL As String
        Dim strDesc As String = ""

        If CType(Me.lblJobID.Text, Double) = 0 Then
            ' Index 0 is the empty row from BindAccessories. With accessory "B1 Mouse Input" and
            ' description " no power ", strDesc becomes "B1 Mouse Input" + vbCr + "no power". With
            ' neither, it stays empty and Symptom is stored as NULL.
            If Me.cboAccessory.SelectedIndex > 0 Then
                strDesc = Me.cboAccessory.SelectedItem.Text & vbCr
            End If
            strDesc &= Me.txtDescription.Text.Trim

            ' The 25 names in this column list must stay in the same order as the 25 values in the
            ' SELECT below; only the last of each has no trailing comma.
            sSQL = "INSERT INTO Jobs ("
            sSQL &= "JobID, "
            sSQL &= "ComputerName, "
            sSQL &= "Site, "
            sSQL &= "Department, "
            sSQL &= "MachineType, "
            sSQL &= "Model, "
            sSQL &= "SerialNo, "
            sSQL &= "OS, "
            sSQL &= "BiosDate, "
            sSQL &= "BiosVersion, "
            sSQL &= "Memory, "
            sSQL &= "ProblemSubCatID, "
            sSQL &= "SID, "
            sSQL &= "Severity, "
            sSQL &= "Priority, "
            sSQL &= "StatusID, "
            sSQL &= "CreateOn, "
            sSQL &= "Symptom, "
            sSQL &= "Contact, "
            sSQL &= "ContactPhone, "
            sSQL &= "UserName, "
            sSQL &= "UserPhone, "
            sSQL &= "Address, "
            sSQL &= "RefNo, "
            sSQL &= "Responsible"
            sSQL &= ") "
            ' The hardware columns are copied from the computer's current record into the job, so
            ' later changes to the computer do not alter jobs already saved.
            sSQL &= "SELECT "
            sSQL &= nID & ", "
            sSQL &= "ComputerName, "
            sSQL &= "SiteName, "
            sSQL &= "DeptName, "
            sSQL &= "TypeName, "
            ' ISNULL drops the make when it is NULL: make "M" and model "X1" give "M X1", and a
            ' NULL make gives "X1". The OS line likewise adds a space and the service pack only
            ' when one exists.
            sSQL &= "ISNULL(Make + ' ', '') + Model, "
            sSQL &= "SerialNo, "
            sSQL &= "OS + ISNULL(' ' + ServicePack, ''), "
            sSQL &= "BiosDate, "
            sSQL &= "BiosVersion, "
            sSQL &= "Memory, "
            sSQL &= Me.cboProblem.SelectedValue & ", "
            sSQL &= Me.cboSI.SelectedValue & ", "
            sSQL &= Me.cboSeverity.SelectedValue & ", "
            sSQL &= Me.cboPriority.SelectedValue & ", "
            sSQL &= Me.cboStatus.SelectedValue & ", "
            ' The timestamp is inserted as text in the web server's current culture format and is
            ' converted by the database.
            sSQL &= "'" & Now & "', "

            If strDesc = "" Then
                sSQL &= "NULL, "
            Else
                sSQL &= "N'" & strDesc.Replace("'", "''") & "', "
            End If

            If Me.txtContact.Text.Trim = "" Then
                sSQL &= "NULL, "
            Else
                sSQL &= "N'" & Me.txtContact.Text.Trim.Replace("'", "''") & "', "
            End If

            If Me.txtContactPhone.Text.Trim = "" Then
                sSQL &= "NULL, "
            Else
                sSQL &= "N'" & Me.txtContactPhone.Text.Trim.Replace("'", "''") & "', "
            End If

            If Me.txtUser.Text.Trim = "" Then
                sSQL &= "NULL, "
            Else
                sSQL &= "N'" & Me.txtUser.Text.Trim.Replace("'", "''") & "', "
            End If

            If Me.txtUserPhone.Text.Trim = "" Then
                sSQL &= "NULL, "
            Else
                sSQL &= "N'" & Me.txtUserPhone.Text.Trim.Replace("'", "''") & "', "
            End If

            If Me.txtAddress.Text.Trim = "" Then
                sSQL &= "NULL, "
            Else
                sSQL &= "N'" & Me.txtAddress.Text.Trim.Replace("'", "''") & "', "
            End If

            If Me.txtRefNo.Text.Trim = "" Then
                sSQL &= "NULL, "
            Else
                sSQL &= "N'" & Me.txtRefNo.Text.Trim.Replace("'", "''") & "', "
            End If

            If Me.txtResponsible.Text.Trim = "" Then
                sSQL &= "NULL "
            Else
                sSQL &= "N'" & Me.txtResponsible.Text.Trim.Replace("'", "''") & "' "
            End If

            ' Sites and Depts are LEFT joins, so a missing site or department is stored as NULL.
            ' The INNER join on MachineTypes means a computer without a matching type yields no
            ' row, and then nothing is inserted.
            sSQL &= "FROM Computers LEFT OUTER JOIN "
            sSQL &= "Sites ON Computers.SiteID = Sites.SiteID LEFT OUTER JOIN "
            sSQL &= "Depts ON Computers.DeptID = Depts.DeptID INNER JOIN "
            sSQL &= "MachineTypes ON Computers.TypeID = MachineTypes.TypeID "

            sSQL &= "WHERE ComputerID = " & Me.cboComputer.SelectedValue
        Else
            ' An edit writes only the classification IDs and the text fields. The computer name,
            ' hardware snapshot and CreateOn keep their inserted values, and the description is
            ' stored without an accessory prefix.
            sSQL = "UPDATE Jobs SET "
            sSQL &= "ProblemSubCatID = " & Me.cboProblem.SelectedValue & ", "
            sSQL &= "SID = " & Me.cboSI.SelectedValue & ", "
            sSQL &= "Severity = " & Me.cboSeverity.SelectedValue & ", "
            sSQL &= "Priority = " & Me.cboPriority.SelectedValue & ", "
            sSQL &= "StatusID = " & Me.cboStatus.SelectedValue & ", "

            If Me.txtAddress.Text.Trim = "" Then
                sSQL &= "Address = NULL, "
            Else
                sSQL &= "Address = N'" & Me.txtAddress.Text.Trim.Replace("'", "''") & "', "
            End If

            If Me.txtRefNo.Text.Trim = "" Then
                sSQL &= "RefNo = NULL, "
            Else
                sSQL &= "RefNo = N'" & Me.txtRefNo.Text.Trim.Replace("'", "''") & "', "
            End If

            If Me.txtDescription.Text.Trim = "" Then
                sSQL &= "Symptom = NULL, "
            Else
                sSQL &= "Symptom = N'" & Me.txtDescription.Text.Trim.Replace("'", "''") & "', "
            End If

            If Me.txtContact.Text.Trim = "" Then
                sSQL &= "Contact = NULL, "
            Else
                sSQL &= "Contact = N'" & Me.txtContact.Text.Trim.Replace("'", "''") & "', "
            End If

            If Me.txtContactPhone.Text.Trim = "" Then
                sSQL &= "ContactPhone = NULL, "
            Else
                sSQL &= "ContactPhone = N'" & Me.txtContactPhone.Text.Trim.Replace("'", "''") & "', "
            End If

            If Me.txtUser.Text.Trim = "" Then
                sSQL &= "UserName = NULL, "
            Else
                sSQL &= "UserName = N'" & Me.txtUser.Text.Trim.Replace("'", "''") & "', "
            End If

            If Me.txtUserPhone.Text.Trim = "" Then
                sSQL &= "UserPhone = NULL, "
            Else
                sSQL &= "UserPhone = N'" & Me.txtUserPhone.Text.Trim.Replace("'", "''") & "', "
            End If

            If Me.txtResponsible.Text.Trim = "" Then
                sSQL &= "Responsible = NULL "
            Else
                sSQL &= "Responsible = N'" & Me.txtResponsible.Text.Trim.Replace("'", "''") & "' "
            End If

            sSQL &= "WHERE JobID = " & nID
        End If

        Return sSQL
    End Function

    ''' <summary>
    ''' On a postback the lists keep their items from view state, and this branch only rebuilds and
    ''' reselects a list whose ID box carries a value. The first request builds the whole form.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper()
        UserName = Request.ServerVariables("REMOTE_USER")

        If Page.IsPostBack = True Then
            'handle posted back form
            Me.lblErrorMsg.Text = ""
            Me.divError.Visible = False

            ' The list is rebuilt from the database before selecting, so an ID not yet among the
            ' view-state items can still be selected.
            If Me.txtStatusID.Text <> "" Then
                BindStatus()
                SetIndex(Me.cboStatus, Me.txtStatusID.Text)
                Me.txtStatusID.Text = ""
            End If

            If Me.txtSID.Text <> "" Then
                BindSI()
                SetIndex(Me.cboSI, Me.txtSID.Text)
                Me.txtSID.Text = ""
            End If

            If Me.txtSubCatID.Text <> "" Then
                BindProblems()
                SetIndex(Me.cboProblem, Me.txtSubCatID.Text)
                Me.txtSubCatID.Text = ""
            End If
        Else
            'check if first visit before load data
            'Put user code to initialize the page here
            AddStyle()
            ' Adds a browser onchange handler that calls checkSiConflict() on the vendor list.
            ' Like the styles, it is set only on the first request and carried by view state
            ' afterwards.
            Me.cboSI.Attributes.Add("onchange", "checkSiConflict()")
            BindComputers()
            BindProblems()
            BindSI()
            BindStatus()

            ' Mail can be chosen only when a default SMTP server is configured, and then starts
            ' checked for new jobs.
            Me.chkSendMail.Enabled = objHelp.GetDefaultValue(Config.SMTPServer) <> ""
            Me.chkSendMail.Checked = Me.chkSendMail.Enabled

            ' These defaults apply to a new job, and BindJob replaces them for an existing one.
            ' SetSI runs here against the computer list's default selection, and again in the
            ' ComputerID branch once the requested computer is selected.
            Me.SetIndex(Me.cboStatus, 1) '1 = new
            Me.SetIndex(Me.cboSeverity, 3) '3 = normal
            Me.SetIndex(Me.cboPriority, 3) '3 = normal
            Me.SetSI()

            If Not Request.QueryString("JobID") Is Nothing Then
                'pull data based on query string value if JobID set
                If IsNumeric(Request.QueryString("JobID")) Then
                    Me.lblJobID.Text = Request.QueryString("JobID")
                    ' The UPDATE in GetSQL does not write the computer columns, so the computer of
                    ' an existing job is locked here.
                    Me.cboComputer.Enabled = False
                    'set send mail to false for update mode
                    Me.chkSendMail.Checked = False
                    Me.trAccessory.Visible = False
                    BindJob()
                End If
            End If

            ' Lets a caller preselect a computer. The accessories, address and vendor are then
            ' refreshed for that computer.
            If Not Request.QueryString("ComputerID") Is Nothing Then
                'set the combo if ComputerID is parsed
                If IsNumeric(Request.QueryString("ComputerID")) Then
                    Me.SetIndex(Me.cboComputer, Request.QueryString("ComputerID"))
                    Me.BindAccessories()
                    Me.BindAddress()
                    Me.SetSI()
                End If
            End If

            ' The save button appears only if Secure grants the add or edit permission that
            ' matches lblJobID.
            Me.cmdSave.Visible = Me.Secure()
        End If
    End Sub

    ''' <summary>
    ''' Returns Execute's result for the SQL built by GetSQL. On an exception, the details go into
    ''' ErrMsg for cmdSave_Click's log and the short message goes to the error panel. The function
    ''' then returns False, the Boolean default.
    ''' </summary>
    Private Function Save(ByVal nID As Integer, ByRef ErrMsg As String) As Boolean
        Dim bResult As Boolean

        Try
            'execute SQL
            bResult = objHelp.Execute(GetSQL(nID))
            Return bResult
        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            Me.lblErrorMsg.Text &= ex.Message
            Me.divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Checks ServiceCallAdd for a new job and ServiceCallEdit for an existing one. A denial
    ''' replaces the error text, writes a Security log entry and returns False. An exception, such
    ''' as a non-numeric lblJobID, is shown but not logged, and the function then returns False.
    ''' </summary>
    Private Function Secure() As Boolean
        Dim objError As Exception

        Try
            Dim objAccess As New Security()
            Dim strLogMsg As String

            If CType(Me.lblJobID.Text, Double) = 0 Then
                If Not objAccess.GetPermission(Task.ServiceCallAdd) Then
                    Me.lblErrorMsg.Text = "新增服务记录被拒绝"
                    Me.divError.Visible = True
                    strLogMsg = "新增服务记录被拒绝。"
                    objHelp.AddSysLog(strLogMsg, SysLogCategory.Security, UserName)
                    Return False
                End If
            Else
                If Not objAccess.GetPermission(Task.ServiceCallEdit) Then
                    Me.lblErrorMsg.Text = "修改服务记录被拒绝"
                    Me.divError.Visible = True
                    strLogMsg = "修改服务记录被拒绝。"
                    objHelp.AddSysLog(strLogMsg, SysLogCategory.Security, UserName)
                    Return False
                End If
            End If

            Return True
        Catch ex As Exception
            objError = ex
            Me.lblErrorMsg.Text &= objError.Message
            Me.divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Runs after a successful save, and only when chkSendMail is checked. If the vendor lookup
    ''' fails, strMail stays Nothing, which VB compares equal to "", so no mail is sent; the same
    ''' happens when the vendor has no email.
    ''' </summary>
    Private Sub SendMail()
        Try
            If Me.chkSendMail.Checked Then
                'get SI contact name and email
                Dim strContact, strMail As String
                SendMailGetSIInfo(strContact, strMail)
                If strMail = "" Then Exit Sub

                'compose e-mail object
                Dim objMail As New EmailAgent()
                objMail.Subject = "服务要求 - " & Me.cboComputer.SelectedItem.Text
                objMail.MailTo = strMail
                objMail.AddText(SendMailGetMessage(strContact))

                'send
                objMail.Send()
                objMail = Nothing
            End If
        Catch ex As Exception
            ' A mail error does not undo the save. It is only shown, with the stack trace's
            ' carriage returns turned into <br> for the HTML panel.
            Me.lblErrorMsg.Text &= ex.Message & "<br>" & ex.StackTrace.Replace(vbCr, "<br>")
            Me.divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Builds the HTML mail body. Site, address, department, model, serial, OS and BIOS come from
    ''' the job row just saved, which was copied from the computer at insert. Contact, user,
    ''' problem, severity and priority come from the form. Values are HTML-encoded, and
    ''' Convert.ToString turns a NULL column into an empty cell.
    ''' </summary>
    Private Function SendMailGetMessage(ByVal Contact As String) As String
        Dim objDs As DataSet = GetJobDs()
        Dim strStyle As String = vbCrLf

        Dim strMsg As String = "<html>" & strStyle
        strMsg &= "<head>" & strStyle
        strMsg &= "<style>" & strStyle
        strMsg &= "table.gridTable {" & strStyle
        strMsg &= "border-collapse: collapse;" & strStyle
        strMsg &= "border-color: gainsboro;" & strStyle
        strMsg &= "}" & strStyle
        strMsg &= "BODY" & strStyle
        strMsg &= "{" & strStyle
        strMsg &= "FONT-FAMILY: Verdana, Helvetica, sans-serif;" & strStyle
        strMsg &= "FONT-SIZE: 9pt;" & strStyle
        strMsg &= "}" & strStyle
        strMsg &= "td" & strStyle
        strMsg &= "{" & strStyle
        strMsg &= "FONT-FAMILY: Verdana, Helvetica, sans-serif;" & strStyle
        strMsg &= "FONT-SIZE: 9pt;" & strStyle
        strMsg &= "}" & strStyle
        strMsg &= "</style>" & strStyle
        strMsg &= "</head>" & strStyle

        strMsg &= "<body>" & strStyle
        strMsg &= "<p>亲爱的" & Server.HtmlEncode(Contact) & "，</p>" & strStyle
        strMsg &= "<p>請安排补修服务給以下设备。</p>"
        strMsg &= "<p><table class='gridTable' id='tblBody' border='1' cellpadding='3' cellspacing='0' width='100%'>" & strStyle
        strMsg &= "<TR>" & strStyle
        strMsg &= "<TD width='140'><STRONG>计算机名称:</STRONG></TD>" & strStyle
        strMsg &= "<TD>" & Server.HtmlEncode(Me.cboComputer.SelectedItem.Text) & "</TD>" & strStyle
        strMsg &= "</TR>" & strStyle

        strMsg &= "<TR>" & strStyle
        strMsg &= "<TD><STRONG>地点:</STRONG></TD>" & strStyle
        strMsg &= "<TD>" & Server.HtmlEncode(Convert.ToString(objDs.Tables(0).Rows(0).Item("Site"))) & "</TD>" & strStyle
        strMsg &= "</TR>" & strStyle

        strMsg &= "<TR>" & strStyle
        strMsg &= "<TD><STRONG>地址:</STRONG></TD>" & strStyle
        strMsg &= "<TD>"
        If Not objDs.Tables(0).Rows(0).IsNull("Address") Then strMsg &= Server.HtmlEncode(Convert.ToString(objDs.Tables(0).Rows(0).Item("Address")))
        ' The &nbsp; keeps the address cell from collapsing when the address is NULL.
        strMsg &= "&nbsp;</TD>" & strStyle
        strMsg &= "</TR>" & strStyle

        strMsg &= "<TR>" & strStyle
        strMsg &= "<TD><STRONG>部门:</STRONG></TD>" & strStyle
        strMsg &= "<TD>" & Server.HtmlEncode(Convert.ToString(objDs.Tables(0).Rows(0).Item("Department"))) & "</TD>" & strStyle
        strMsg &= "</TR>" & strStyle

        strMsg &= "<TR>" & strStyle
        strMsg &= "<TD><STRONG>联络人:</STRONG></TD>" & strStyle
        strMsg &= "<TD>" & Server.HtmlEncode(Me.txtContact.Text) & " (Tel: " & Server.HtmlEncode(Me.txtContactPhone.Text) & ")</TD>" & strStyle
        strMsg &= "</TR>" & strStyle

        strMsg &= "<TR>" & strStyle
        strMsg &= "<TD><STRONG>使用者:</STRONG></TD>" & strStyle
        strMsg &= "<TD>" & Server.HtmlEncode(Me.txtUser.Text) & " (Tel: " & Server.HtmlEncode(Me.txtUserPhone.Text) & ")</TD>" & strStyle
        strMsg &= "</TR>" & strStyle

        strMsg &= "<TR>" & strStyle
        strMsg &= "<TD><STRONG>型号:</STRONG></TD>" & strStyle
        strMsg &= "<TD>" & Server.HtmlEncode(Convert.ToString(objDs.Tables(0).Rows(0).Item("Model"))) & "</TD>" & strStyle
        strMsg &= "</TR>" & strStyle

        strMsg &= "<TR>" & strStyle
        strMsg &= "<TD><STRONG>序号:</STRONG></TD>" & strStyle
        strMsg &= "<TD>"
        If Not objDs.Tables(0).Rows(0).IsNull("SerialNo") Then strMsg &= Server.HtmlEncode(Convert.ToString(objDs.Tables(0).Rows(0).Item("SerialNo")))
        strMsg &= "</TD>" & strStyle
        strMsg &= "</TR>" & strStyle

        strMsg &= "<TR>" & strStyle
        strMsg &= "<TD><STRONG>操作系统:</STRONG></TD>" & strStyle
        strMsg &= "<TD>" & Server.HtmlEncode(Convert.ToString(objDs.Tables(0).Rows(0).Item("OS"))) & "</TD>" & strStyle
        strMsg &= "</TR>" & strStyle

        ' The BIOS row appears only when a version is stored. The BIOS date is appended in
        ' yyyy-MM-dd form when present.
        If Not objDs.Tables(0).Rows(0).IsNull("BiosVersion") Then
            strMsg &= "<TR>" & strStyle
            strMsg &= "<TD><STRONG>BIOS 版本:</STRONG></TD>" & strStyle
            strMsg &= "<TD>" & Server.HtmlEncode(Convert.ToString(objDs.Tables(0).Rows(0).Item("BiosVersion")))
            If Not objDs.Tables(0).Rows(0).IsNull("BiosDate") Then strMsg &= " " & Convert.ToDateTime(objDs.Tables(0).Rows(0).Item("BiosDate")).ToString("yyyy-MM-dd")
            strMsg &= "</TD>" & strStyle
            strMsg &= "</TR>" & strStyle
        End If

        strMsg &= "<TR>" & strStyle
        strMsg &= "<TD><STRONG>问题明細:</STRONG></TD>" & strStyle
        strMsg &= "<TD>"
        If Me.cboAccessory.SelectedIndex > 0 Then strMsg &= Server.HtmlEncode(Me.cboAccessory.SelectedItem.Text) & "<br>"
        ' Encoding happens before line breaks are replaced, so the inserted <br> tags are not
        ' escaped. Inside the cell the order is accessory (if any), problem, then description.
        strMsg &= Server.HtmlEncode(Me.cboProblem.SelectedItem.Text) & "<br>" & _
                    Server.HtmlEncode(Me.txtDescription.Text).Replace(vbCrLf, "<br>")
        strMsg &= "</TD>" & strStyle
        strMsg &= "</TR>" & strStyle

        strMsg &= "<TR>" & strStyle
        strMsg &= "<TD><STRONG>严重系数:</STRONG></TD>" & strStyle
        strMsg &= "<TD>" & Server.HtmlEncode(Me.cboSeverity.SelectedItem.Text) & "</TD>" & strStyle
        strMsg &= "</TR>" & strStyle

        strMsg &= "<TR>" & strStyle
        strMsg &= "<TD><STRONG>优先系数:</STRONG></TD>" & strStyle
        strMsg &= "<TD>" & Server.HtmlEncode(Me.cboPriority.SelectedItem.Text) & "</TD>" & strStyle
        strMsg &= "</TR>" & strStyle

        strMsg &= "</html>"
        Return strMsg
    End Function

    ''' <summary>
    ''' Returns the selected vendor's contact name and email through the ByRef arguments. A vendor
    ''' ID with no SI row makes Rows(0) throw; both arguments then keep their incoming values and
    ''' the error is shown. A NULL Email becomes "" through Convert.ToString.
    ''' </summary>
    Private Function SendMailGetSIInfo(ByRef Name As String, ByRef Email As String) As String
        Dim strSQL As String
        Dim objError As Exception

        Try
            strSQL = "SELECT Contact, Email FROM SI WHERE SID = " & Me.cboSI.SelectedValue
            Dim objRow As DataRow = objHelp.GetDataSet(strSQL).Tables(0).Rows(0)
            Name = Convert.ToString(objRow.Item("Contact"))
            Email = Convert.ToString(objRow.Item("Email"))
            objRow = Nothing
        Catch ex As Exception
            objError = ex
            Me.lblErrorMsg.Text &= objError.Message
            Me.divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Selects each item whose value (when Value is numeric) or text (otherwise) equals Value, and
    ''' deselects the rest. For example, SetIndex(cboStatus, 1) selects the item with value "1",
    ''' while a name like "PC-01" is compared with item text. If nothing matches, every item ends up
    ''' deselected.
    ''' </summary>
    Private Sub SetIndex(ByVal Combo As DropDownList, ByVal Value As Object)
        'This function sets the selected item based on its id
        Dim objItem As ListItem

        For Each objItem In Combo.Items
            If IsNumeric(Value) Then
                objItem.Selected = (objItem.Value = Value)
            Else
                objItem.Selected = (objItem.Text = Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' bResult is set when any required list has no selected item, shown by a negative
    ''' SelectedIndex. Each failing check adds its message to the error panel, and all of them go
    ''' into one Error log entry. The function returns the inverse, so True means the form may be
    ''' saved.
    ''' </summary>
    Private Function ValidateAll() As Boolean
        Dim objLogCat As SysLogCategory
        Dim strMsg As String
        Dim bResult As Boolean

        strMsg = "The process failed because "

        If cboComputer.SelectedIndex < 0 Then
            strMsg &= "计算机未输入" & vbCrLf
            Me.lblErrorMsg.Text &= "计算机未输入<br>"
            Me.divError.Visible = True
            bResult = True
        End If

        If cboProblem.SelectedIndex < 0 Then
            strMsg &= "疑难问题未输入"
            Me.lblErrorMsg.Text &= "疑难问题未输入<br>"
            Me.divError.Visible = True
            bResult = True
        End If

        If cboSI.SelectedIndex < 0 Then
            strMsg &= "服务供货商未输入"
            Me.lblErrorMsg.Text &= "服务供货商未输入<br>"
            Me.divError.Visible = True
            bResult = True
        End If

        If cboStatus.SelectedIndex < 0 Then
            strMsg &= "状态未输入"
            Me.lblErrorMsg.Text &= "状态未输入<br>"
            Me.divError.Visible = True
            bResult = True
        End If

        If bResult Then
            objLogCat = SysLogCategory.Error
            objHelp.AddSysLog(strMsg, objLogCat, UserName)
        End If

        Return Not bResult
    End Function
End Class
End Namespace
