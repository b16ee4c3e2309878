Imports System.Web.UI.WebControls
Imports cam.Computer

Namespace Computer
    Public Class Search
        Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
            ' Page_Init runs before view state is restored, so lblSort.Text still holds the value
            ' set in the page markup here. Capturing it now gives GetSortExpression a fixed
            ' fallback that later sort clicks cannot change.
            Me.DefaultSort = Me.lblSort.Text
        End Sub

#End Region

        ''' <summary>
        ''' The text boxes without the 4Update suffix are search criteria read by BindGridFilter.
        ''' Those with the suffix, plus txtEmail and txtCc, are read only by the bulk Update
        ''' methods.
        ''' </summary>
        Protected WithEvents txtIP As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtUserName As System.Web.UI.WebControls.TextBox
        Protected WithEvents lblLanguage As System.Web.UI.WebControls.Label
        Protected WithEvents txtOS As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtSerialNo As System.Web.UI.WebControls.TextBox
        ''' <summary>
        ''' lblPeripheralID, lblSoftwareID, lblSoftwareGroupID, lblMakeModel, lblCPU, lblRAM,
        ''' lblLanguage and lblLastScan are filled only from the query string on the first request.
        ''' No handler in this class changes them later, so they act as fixed drill-down filters for
        ''' the whole visit.
        ''' </summary>
        Protected WithEvents lblSoftwareID As System.Web.UI.WebControls.Label
        Protected WithEvents lblSoftwareGroupID As System.Web.UI.WebControls.Label
        Protected WithEvents txtComputerName As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtTypeID As System.Web.UI.WebControls.TextBox
        Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
        Protected WithEvents txtDeptID As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtSiteID4Update As System.Web.UI.WebControls.TextBox
        Protected WithEvents trAdd As System.Web.UI.HtmlControls.HtmlTableRow
        ''' <summary>
        ''' Holds the active sort expression. Its markup value becomes DefaultSort,
        ''' dgItems_SortCommand replaces it, and GetSortExpression checks it before BindGrid places
        ''' it in ORDER BY.
        ''' </summary>
        Protected WithEvents lblSort As System.Web.UI.WebControls.Label
        Protected WithEvents txtTypeID4Update As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtSiteID As System.Web.UI.WebControls.TextBox
        Protected WithEvents lblPeripheralID As System.Web.UI.WebControls.Label
        Protected WithEvents lblCPU As System.Web.UI.WebControls.Label
        ''' <summary>
        ''' Cells and columns are reached by position throughout the class. Index 0 holds the
        ''' selection checkbox, 2 depends on the service-call permission, 3 holds the name hyperlink
        ''' read on delete and update, 5 is the owner/user column, 12 holds the last-scan text and
        ''' 13 the status ball. Reordering columns in the markup changes which data every one of
        ''' these reads.
        ''' </summary>
        Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
        Protected WithEvents txtVendor4Update As System.Web.UI.WebControls.TextBox
        Protected WithEvents lblRAM As System.Web.UI.WebControls.Label
        ''' <summary>
        ''' Posted-back flag. When it arrives checked, Page_Load unchecks it and rebinds from the
        ''' first page.
        ''' </summary>
        Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
        Protected WithEvents txtPODate4Update As System.Web.UI.WebControls.TextBox
        Protected WithEvents lblLastScan As System.Web.UI.WebControls.Label
        Protected WithEvents cmdDelete As System.Web.UI.WebControls.LinkButton
        Protected WithEvents txtInvoiceNo4Update As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtStatusID As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtPO4Update As System.Web.UI.WebControls.TextBox
        Protected WithEvents chkNotInstalled As System.Web.UI.WebControls.CheckBox
        Protected WithEvents txtMAVendor4Update As System.Web.UI.WebControls.TextBox
        Protected WithEvents trConsoleView As System.Web.UI.HtmlControls.HtmlTableRow
        Protected WithEvents trDel As System.Web.UI.HtmlControls.HtmlTableRow
        Protected WithEvents txtMAStartDate4Update As System.Web.UI.WebControls.TextBox
        ''' <summary>
        ''' Posted-back flag. When it arrives checked, Page_Load unchecks it and runs UpdateAll, but
        ''' only if the user still has edit permission.
        ''' </summary>
        Protected WithEvents chkUpdate As System.Web.UI.WebControls.CheckBox
        Protected WithEvents lblMakeModel As System.Web.UI.WebControls.Label
        Protected WithEvents txtAssetNo As System.Web.UI.WebControls.TextBox
        ''' <summary>
        ''' Sort direction for BindGrid: when checked, " DESC" is appended after the ORDER BY
        ''' expression.
        ''' </summary>
        Protected WithEvents chkDesc As System.Web.UI.WebControls.CheckBox
        Protected WithEvents txtMAExpiryDate4Update As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtDeptID4Update As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtMANo4Update As System.Web.UI.WebControls.TextBox
        Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
        ''' <summary>
        ''' Carries the numeric value of a BulkUpdate member, matched in UpdateAll; for example "3"
        ''' selects UpdateMA. It is cleared after an update that passed the permission check.
        ''' </summary>
        Protected WithEvents txtUpdateWhat As System.Web.UI.WebControls.TextBox
        Protected WithEvents cboPageSize As System.Web.UI.WebControls.DropDownList
        Protected WithEvents chkDeptCal As System.Web.UI.WebControls.CheckBox
        Protected WithEvents txtMAVendor As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtMAExpiryDate As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtMANo As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtStatusID4Update As System.Web.UI.WebControls.TextBox
        Protected WithEvents lblResult As System.Web.UI.WebControls.Label
        Protected WithEvents imgGreenBall As System.Web.UI.WebControls.Image
        Protected WithEvents imgYellowBall As System.Web.UI.WebControls.Image
        Protected WithEvents imgRedBall As System.Web.UI.WebControls.Image
        Protected WithEvents txtPO As System.Web.UI.WebControls.TextBox
        Protected WithEvents trScan As System.Web.UI.HtmlControls.HtmlTableRow
        Protected WithEvents trSchedule As System.Web.UI.HtmlControls.HtmlTableRow
        Protected WithEvents trAcc As System.Web.UI.HtmlControls.HtmlTableRow
        Protected WithEvents trBulk As System.Web.UI.HtmlControls.HtmlTableRow
        Protected WithEvents trImport As System.Web.UI.HtmlControls.HtmlTableRow
        Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
        Protected WithEvents txtVendor As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtPODate As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtInvoiceNo As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtCc As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtModel As System.Web.UI.WebControls.TextBox

        ''' <summary>
        ''' Created fresh at the start of every Page_Load. Every query, statement and system-log
        ''' entry in this class goes through it, so no other method can run before it exists.
        ''' </summary>
        Private objHelp As Helper
        ''' <summary>
        ''' Authenticated user name from the REMOTE_USER server variable. It is recorded with every
        ''' AddSysLog entry written here.
        ''' </summary>
        Private UserName As String
        ''' <summary>
        ''' Fallback sort expression captured in Page_Init. GetSortExpression returns it whenever
        ''' lblSort holds something that no grid column offers.
        ''' </summary>
        Private DefaultSort As String

#Region " Page_Load "

        ''' <summary>
        ''' On the first request this sets permissions and the column layout, loads filters from the
        ''' query string and binds the grid. On a postback it clears the old error, then handles the
        ''' update and reload flags in that order, so a bulk update is applied before any reload.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            ' This must come first, because Secure, BindGrid and the logging calls below all
            ' depend on objHelp.
            Me.objHelp = New Helper
            Me.UserName = Request.ServerVariables("REMOTE_USER")

            If Not Page.IsPostBack Then
                Me.divError.Visible = False
                AddAttributes()
                ' Secure may redirect away when the licence has expired or when an error occurs,
                ' in which case nothing after this line matters.
                Secure() 'assign permissions

                'set owner title
                If Me.objHelp.GetDefaultValue(Config.ComputerShowOwnerName) <> "" Then
                    If CBool(Me.objHelp.GetDefaultValue(Config.ComputerShowOwnerName)) Then
                        ' Column 5 must be a BoundColumn for this cast to work. When the setting
                        ' is true, its header and data field are switched so that the grid shows
                        ' the Owner field instead.
                        With CType(Me.dgItems.Columns(5), BoundColumn)
                            .HeaderText = "所有人"
                            .DataField = "Owner"
                        End With
                    End If
                End If

                ' The console row is shown only for Internet Explorer 5, 6 or 7, detected by
                ' substring, so "MSIE 6.0" matches. Every other browser hides it.
                Me.trConsoleView.Visible = ((Request.UserAgent.IndexOf("MSIE 5") >= 0) Or (Request.UserAgent.IndexOf("MSIE 6") >= 0) Or (Request.UserAgent.IndexOf("MSIE 7") >= 0))

                'get querystring - build query string
                If Not Request.QueryString("DeptID") Is Nothing Then
                    If IsNumeric(Request.QueryString("DeptID")) Then
                        Me.txtDeptID.Text = Request.QueryString("DeptID")
                    End If
                End If
                If Not Request.QueryString("SiteID") Is Nothing Then
                    If IsNumeric(Request.QueryString("SiteID")) Then
                        Me.txtSiteID.Text = Request.QueryString("SiteID")
                    End If
                End If
                If Not Request.QueryString("TypeID") Is Nothing Then
                    If IsNumeric(Request.QueryString("TypeID")) Then
                        Me.txtTypeID.Text = Request.QueryString("TypeID")
                    End If
                End If
                If Not Request.QueryString("StatusID") Is Nothing Then
                    If IsNumeric(Request.QueryString("StatusID")) Then
                        Me.txtStatusID.Text = Request.QueryString("StatusID")
                    End If
                End If
                If Not Request.QueryString("PeripheralID") Is Nothing Then
                    If IsNumeric(Request.QueryString("PeripheralID")) Then
                        Me.lblPeripheralID.Text = Request.QueryString("PeripheralID")
                    End If
                End If
                If Not Request.QueryString("SoftwareID") Is Nothing Then
                    If IsNumeric(Request.QueryString("SoftwareID")) Then
                        Me.lblSoftwareID.Text = Request.QueryString("SoftwareID")
                    End If
                End If
                If Not Request.QueryString("GroupID") Is Nothing Then
                    If IsNumeric(Request.QueryString("GroupID")) Then
                        Me.lblSoftwareGroupID.Text = Request.QueryString("GroupID")
                    End If
                End If
                ' Free-text filters (name, OS, model, CPU, RAM, language) are copied without a
                ' numeric check. BindGridFilter doubles their single quotes when it embeds them in
                ' SQL.
                If Not Request.QueryString("name") Is Nothing Then
                    Me.txtComputerName.Text = Request.QueryString("name")
                End If
                If Not Request.QueryString("OS") Is Nothing Then
                    Me.txtOS.Text = Request.QueryString("OS")
                End If
                If Not Request.QueryString("Model") Is Nothing Then
                    Me.lblMakeModel.Text = Request.QueryString("Model")
                End If
                If Not Request.QueryString("CPU") Is Nothing Then
                    Me.lblCPU.Text = Request.QueryString("CPU")
                End If
                If Not Request.QueryString("RAM") Is Nothing Then
                    Me.lblRAM.Text = Request.QueryString("RAM")
                End If
                If Not Request.QueryString("Language") Is Nothing Then
                    Me.lblLanguage.Text = Request.QueryString("Language")
                End If
                ' Only values from 0 to 5 are kept, which is the numeric range of LastScanDays
                ' (All = 0 through Never = 5). Anything else leaves lblLastScan at its markup
                ' value.
                If Not Request.QueryString("LastScan") Is Nothing Then
                    If IsNumeric(Request.QueryString("LastScan")) Then
                        If CDbl(Request.QueryString("LastScan")) >= 0 And CDbl(Request.QueryString("LastScan")) <= 5 Then
                            Me.lblLastScan.Text = Request.QueryString("LastScan")
                        End If
                    End If
                End If
                ' ex=1 turns the software filter into NOT IN, meaning computers without the
                ' software. Any other value unchecks the box.
                If Not Request.QueryString("ex") Is Nothing Then
                    Me.chkNotInstalled.Checked = (Request.QueryString("ex") = "1")
                End If
                If Not Request.QueryString("DeptCal") Is Nothing Then
                    Me.chkDeptCal.Checked = (Request.QueryString("DeptCal") = "1")
                End If
                ' The page size must be set before the first bind, because BindGrid compares the
                ' row count with PageSize to decide whether paging is on.
                Me.dgItems.PageSize = CInt(Me.cboPageSize.SelectedValue)
                BindGrid()
            Else
                ' Each postback starts with no error showing. The handlers below append to
                ' lblErrorMsg and make the div visible again when needed.
                Me.divError.Visible = False
                Me.lblErrorMsg.Text = ""

                'update all 
                If Me.chkUpdate.Checked Then
                    Dim objSecurity As New Security
                    ' The flag is cleared before any work, so the checkbox renders unchecked and
                    ' the next postback does not repeat the update.
                    Me.chkUpdate.Checked = False

                    ' Permission is checked again on the server, because the bulk row's visibility
                    ' only hides the controls and does not stop a posted flag.
                    If objSecurity.GetPermission(Task.ComputerEdit) Then
                        UpdateAll()
                        ' After the update the bulk inputs are emptied, so the next bulk edit
                        ' starts blank instead of reusing these values.
                        Me.txtDeptID4Update.Text = ""
                        Me.txtVendor4Update.Text = ""
                        Me.txtPODate4Update.Text = ""
                        Me.txtInvoiceNo4Update.Text = ""
                        Me.txtEmail.Text = ""
                        Me.txtCc.Text = ""
                        Me.txtMAVendor4Update.Text = ""
                        Me.txtMAStartDate4Update.Text = ""
                        Me.txtMAExpiryDate4Update.Text = ""
                        Me.txtMANo4Update.Text = ""
                        Me.txtStatusID4Update.Text = ""
                        Me.txtUpdateWhat.Text = ""
                    Else
                        Me.lblErrorMsg.Text = "编辑计算机记录被拒绝."
                        Me.divError.Visible = True
                        ' On denial, the delete row and column 0 are hidden together. Column 0
                        ' holds the selection checkboxes that both delete and update read, so no
                        ' rows can be picked afterwards.
                        Me.trDel.Visible = False
                        Me.dgItems.Columns(0).Visible = Me.trDel.Visible

                        Dim sMsg As String
                        sMsg = "编辑计算机记录被拒绝。"
                        ' The denial is written to the system log under the Security category with
                        ' the current user name.
                        Me.objHelp.AddSysLog(sMsg, SysLogCategory.Security, Me.UserName)
                    End If
                End If

                'reload
                If Me.chkReload.Checked Then
                    Me.chkReload.Checked = False
                    ' A reload can shrink the result set, so paging restarts at page 0 to avoid an
                    ' index past the last page.
                    Me.dgItems.CurrentPageIndex = 0
                    BindGrid()
                End If
            End If
        End Sub

#End Region

#Region " Secure "

        ''' <summary>
        ''' This runs only on the first request. Each action row is made visible only when the
        ''' matching Security permission is granted, and an expired licence redirects to the expiry
        ''' page instead.
        ''' </summary>
        Private Sub Secure()
            Try
                Dim objSecurity As New Security
                If objSecurity.IsExpired Then
                    ' Response.Redirect ends the response by raising ThreadAbortException, which
                    ' the first Catch below lets through.
                    Response.Redirect("../expired.aspx")
                Else
                    'add
                    Me.trAdd.Visible = objSecurity.GetPermission(Task.ComputerAdd)

                    'delete
                    Me.trDel.Visible = objSecurity.GetPermission(Task.ComputerDelete)
                    ' The grid's column 2 depends on the service-call add permission rather than
                    ' on any computer permission.
                    Me.dgItems.Columns(2).Visible = objSecurity.GetPermission(Task.ServiceCallAdd)

                    'scan
                    Me.trScan.Visible = objSecurity.GetPermission(Task.ComputerEdit)
                    ' Schedule and bulk update share the scan row's visibility, so all three
                    ' depend on the computer edit permission.
                    Me.trSchedule.Visible = Me.trScan.Visible
                    Me.trBulk.Visible = Me.trScan.Visible

                    'import
                    Me.trImport.Visible = Me.trAdd.Visible

                    'acc
                    Me.trAcc.Visible = objSecurity.GetPermission(Task.PeripheralAdd)
                End If
            Catch ex As System.Threading.ThreadAbortException
                ' The abort raised by a redirect inside the Try is rethrown, so it is not treated
                ' as an error and sent on to the default page.
                Throw
            Catch ex As Exception
                Me.lblErrorMsg.Text &= ex.Message
                Me.divError.Visible = True
                ' Any other failure while reading permissions sends the user to the default page.
                Response.Redirect("../default.aspx")
            End Try
        End Sub

#End Region

#Region " Private Function/Sub/Properties "

        ''' <summary>
        ''' The values 0 to 5 are compared directly with the number in lblLastScan, so reordering
        ''' these members changes what every stored or linked value means. For example, LastScan=2
        ''' selects Days8To14.
        ''' </summary>
        Private Enum LastScanDays
            All
            Days0To7
            Days8To14
            Days15To30
            Over30
            Never
        End Enum

        ''' <summary>
        ''' The values 0 to 6 are matched against the posted text of txtUpdateWhat in UpdateAll.
        ''' Inserting or reordering members silently redirects existing values to a different
        ''' update.
        ''' </summary>
        Private Enum BulkUpdate
            AssetInfo
            Department
            EmailAddress
            MA
            Status
            Site
            MachineType
        End Enum

        ''' <summary>
        ''' lblSort is returned only when it equals DefaultSort or matches a non-empty
        ''' SortExpression of some grid column; otherwise DefaultSort is returned. For example, if
        ''' lblSort somehow held "Foo" and no column sorts by "Foo", the query sorts by the default.
        ''' This keeps ORDER BY limited to known expressions.
        ''' </summary>
        Private Function GetSortExpression() As String
            If Me.lblSort.Text = Me.DefaultSort Then
                Return Me.lblSort.Text
            End If
            Dim col As DataGridColumn
            For Each col In Me.dgItems.Columns
                If col.SortExpression <> "" AndAlso col.SortExpression = Me.lblSort.Text Then
                    Return Me.lblSort.Text
                End If
            Next
            Return Me.DefaultSort
        End Function

        ''' <summary>
        ''' CDbl parses the text using the current culture, and the result is written with the
        ''' invariant culture, so SQL always gets a '.' decimal separator. For example, "7" gives
        ''' "7", and "1,5" read under a comma-decimal culture gives "1.5". Non-numeric text throws
        ''' InvalidCastException, so callers check IsNumeric first or rely on their own Try.
        ''' </summary>
        Private Function ToSqlNumber(ByVal Value As String) As String
            Return CDbl(Value).ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Runs on first load only. When the onclick script returns false, the browser cancels the
        ''' delete postback. The script function itself is expected to be defined in the page.
        ''' </summary>
        Private Sub AddAttributes()
            Me.cmdDelete.Attributes.Add("onclick", "return checkDelete()")
            Me.cmdDelete.Attributes.Add("style", "width:100%")
        End Sub

        ''' <summary>
        ''' Builds one SELECT from the fixed column list and joins, the WHERE text from
        ''' BindGridFilter, and the sort from GetSortExpression and chkDesc. It then binds the
        ''' result to dgItems and reports the row count. Every filter, sort, page and update path
        ''' ends by calling it.
        ''' </summary>
        Private Sub BindGrid()
            Try
                Dim strSQL As String
                strSQL = "SELECT "
                strSQL &= "ComputerID, ComputerName, TypeName, UserName, Owner, DeptName, SiteName, OS, "
                strSQL &= "Computers.DeptID, Computers.SiteID, Computers.TypeID, Status, "
                ' Several IP addresses stored in one space-separated field are turned into line
                ' breaks, so each address shows on its own line in the grid cell.
                strSQL &= "REPLACE(IP, ' ', '<br>') AS IP, "
                ' A correlated subquery takes the newest LogTime for the computer's name across
                ' all ScanLog rows of any status. The LastScan filter in BindGridFilter, by
                ' contrast, counts only 'Computer Scan' rows.
                strSQL &= "("
                strSQL &= "SELECT MAX(LogTime) AS LastScan "
                strSQL &= "FROM ScanLog "
                strSQL &= "WHERE ComputerName = Computers.ComputerName"
                strSQL &= ") AS LastScan "

                ' The inner joins drop computers without a matching status or type. The left joins
                ' keep computers that have no department or site, leaving DeptName or SiteName
                ' empty for them.
                strSQL &= "FROM Computers INNER JOIN "
                strSQL &= "ComputerStatuses ON Computers.StatusID = ComputerStatuses.StatusID INNER JOIN "
                strSQL &= "MachineTypes ON Computers.TypeID = MachineTypes.TypeID LEFT OUTER JOIN "
                strSQL &= "Depts ON Computers.DeptID = Depts.DeptID LEFT OUTER JOIN "
                strSQL &= "Sites ON Computers.SiteID = Sites.SiteID "

                ' BindGridFilter returns Nothing when no filter applies. VB's & treats Nothing as
                ' an empty string, so the query then goes straight to ORDER BY.
                strSQL &= BindGridFilter()

                strSQL &= "ORDER BY " & GetSortExpression()
                ' The trailing space in each earlier fragment and the leading space here keep the
                ' SQL tokens separated.
                If Me.chkDesc.Checked Then
                    strSQL &= " DESC"
                End If

                Dim ds As DataSet
                ds = Me.objHelp.GetDataSet(strSQL)
                With Me.dgItems
                    ' Paging is enabled only when there are more rows than one page holds. For
                    ' example, 25 rows with PageSize 20 gives two pages, while exactly 20 rows
                    ' turns paging off.
                    .AllowPaging = (ds.Tables(0).Rows.Count > .PageSize)
                    .DataSource = ds
                    .DataBind()
                End With

                '顯示紀錄數
                Me.lblResult.Text = "发现 " & ds.Tables(0).Rows.Count & "个纪录."
            Catch ex As Exception
                ' The system log gets the full message and stack trace, while the page shows only
                ' ex.Message.
                Dim ErrMsg As String
                ErrMsg = "读取计算机列表失败。"
                ErrMsg &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                Me.objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, Me.UserName)

                Me.lblErrorMsg.Text &= ex.Message
                Me.divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Combines each active criterion into one AND-joined condition. Every fragment ends with a
        ''' space, and "AND " is added only when strWhere already has text, so the first clause
        ''' never starts with AND. The result is "WHERE ..." or Nothing when no criterion applies.
        ''' </summary>
        Private Function BindGridFilter() As String
            Dim strWhere As String

            '地點
            If CDbl(Me.txtSiteID.Text) > 0 Then
                strWhere = "(Computers.SiteID = " & ToSqlNumber(Me.txtSiteID.Text) & ") "
            ElseIf CDbl(Me.txtSiteID.Text) < 0 Then
                strWhere = "(Computers.SiteID IS NULL) "
            End If

            '部門
            If CDbl(Me.txtDeptID.Text) > 0 Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                strWhere &= "(Computers.DeptID = " & ToSqlNumber(Me.txtDeptID.Text) & ") "
            ElseIf CDbl(Me.txtDeptID.Text) < 0 Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                strWhere &= "(Computers.DeptID IS NULL) "
            ElseIf Me.chkDeptCal.Checked Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                strWhere &= "(Computers.DeptID IS NOT NULL) "
            End If

            '機器類別
            If CDbl(Me.txtTypeID.Text) > 0 Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                strWhere &= "(Computers.TypeID = " & ToSqlNumber(Me.txtTypeID.Text) & ") "
            End If

            '機器狀態
            If CDbl(Me.txtStatusID.Text) > 0 Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                strWhere &= "(Computers.StatusID = " & ToSqlNumber(Me.txtStatusID.Text) & ") "
            End If

            '電腦名稱
            If Me.txtComputerName.Text.Trim <> "" Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                strWhere &= "(ComputerName LIKE N'%" & Me.txtComputerName.Text.Trim().Replace("'", "''") & "%') "
            End If

            '使用者名稱
            If Me.txtUserName.Text.Trim <> "" Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                strWhere &= "(UserName LIKE N'%" & Me.txtUserName.Text.Trim().Replace("'", "''") & "%') "
            End If

            '型號
            If Me.txtModel.Text.Trim <> "" Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                ' Typing "null", in any case, finds computers whose make and model are both
                ' missing or empty, instead of matching the word itself.
                If Me.txtModel.Text.Trim.ToLower.Equals("null") Then
                    strWhere &= "(NULLIF(ISNULL(Make + ' ', '') + ISNULL(Model, ''), '') IS NULL) "
                Else
                    strWhere &= "(Make + ' ' + Model LIKE N'%" & Me.txtModel.Text.Trim().Replace("'", "''") & "%') "
                End If
            End If

            '序号
            If Me.txtSerialNo.Text.Trim <> "" Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                strWhere &= "(SerialNo LIKE N'%" & Me.txtSerialNo.Text.Trim().Replace("'", "''") & "%') "
            End If

            '作業系統
            If Me.txtOS.Text.Trim <> "" Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                ' For "null", this matches a blank or NULL OS. Otherwise the text is matched
                ' against the OS with its service pack appended after a space.
                If Me.txtOS.Text.ToLower = "null" Then
                    strWhere &= "(NULLIF(RTRIM(OS), '') IS NULL) "
                Else
                    strWhere &= "(OS + ISNULL(' ' + ServicePack, '') LIKE N'%" & Me.txtOS.Text.Trim().Replace("'", "''") & "%') "
                End If
            End If

            '網絡地址
            If Me.txtIP.Text.Trim <> "" Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                strWhere &= "(IP LIKE N'%" & Me.txtIP.Text.Trim().Replace("'", "''") & "%') "
            End If

            '資產編號, 發票日期, 發票編號, 供應商, 保用服務供貨商, 保用期屆滿日期, 保用協議編號
            Dim strQ As String
            ' The block runs when any asset or warranty criterion was given. Its conditions are
            ' gathered in strQ so that the same text can be applied both to the computer row and
            ' to its peripheral rows below.
            If Me.txtAssetNo.Text.Trim() <> "" Or Me.txtVendor.Text.Trim() <> "" Or Me.txtInvoiceNo.Text.Trim() <> "" _
                Or IsDate(Me.txtPODate.Text) Or Me.txtPO.Text.Trim() <> "" Or Val(Me.txtMAVendor.Text) <> 0 _
                Or IsDate(Me.txtMAExpiryDate.Text) Or Me.txtMANo.Text.Trim() <> "" Then
                '資產編號
                If Me.txtAssetNo.Text.Trim() <> "" Then
                    ' Inside the block, each condition is ANDed within strQ, so all asset criteria
                    ' must hold on the same row.
                    strQ = "(AssetNo LIKE N'%" & Me.txtAssetNo.Text.Trim().Replace("'", "''") & "%') "
                End If

                '供應商
                If Me.txtVendor.Text.Trim() <> "" Then
                    If strQ <> "" Then
                        strQ &= "AND "
                    End If
                    strQ &= "(Vendor LIKE N'%" & Me.txtVendor.Text.Trim().Replace("'", "''") & "%') "
                End If

                '發票日期
                If Me.txtPODate.Text <> "" Then
                    If IsDate(Me.txtPODate.Text) Then
                        If strQ <> "" Then
                            strQ &= "AND "
                        End If
                        ' Dates are upper bounds: a purchase date returns rows bought on or before
                        ' that day. The yyyy-MM-dd format keeps the literal independent of the
                        ' server culture.
                        strQ &= "(PurchaseDate <= '" & Convert.ToDateTime(Me.txtPODate.Text).ToString("yyyy-MM-dd") & "') "
                    End If
                End If

                '發票編號
                If Me.txtInvoiceNo.Text.Trim() <> "" Then
                    If strQ <> "" Then
                        strQ &= "AND "
                    End If
                    strQ &= "(InvoiceNo LIKE N'%" & Me.txtInvoiceNo.Text.Trim().Replace("'", "''") & "%') "
                End If

                '購買編號
                If Me.txtPO.Text.Trim() <> "" Then
                    If strQ <> "" Then
                        strQ &= "AND "
                    End If
                    strQ &= "(PONo LIKE N'%" & Me.txtPO.Text.Trim().Replace("'", "''") & "%') "
                End If

                '保用服務供货商
                If Me.txtMAVendor.Text.Trim() <> "" Then
                    ' The warranty vendor is matched exactly as a numeric ID, and only when the
                    ' value is numeric and not zero.
                    If IsNumeric(Me.txtMAVendor.Text) Then
                        If Val(Me.txtMAVendor.Text) <> 0 Then
                            If strQ <> "" Then
                                strQ &= "AND "
                            End If
                            strQ &= "(MAVendor = " & ToSqlNumber(Me.txtMAVendor.Text) & ") "
                        End If
                    End If
                End If

                '保用期屆滿日期
                If Me.txtMAExpiryDate.Text <> "" Then
                    If IsDate(Me.txtMAExpiryDate.Text) Then
                        If strQ <> "" Then
                            strQ &= "AND "
                        End If
                        ' This is another on-or-before upper bound, applied to the warranty expiry
                        ' date.
                        strQ &= "(MAExpiryDate <= '" & Convert.ToDateTime(Me.txtMAExpiryDate.Text).ToString("yyyy-MM-dd") & "') "
                    End If
                End If

                '保用協議編號
                If Me.txtMANo.Text.Trim() <> "" Then
                    If strQ <> "" Then
                        strQ &= "AND "
                    End If
                    strQ &= "(MANo LIKE N'%" & Me.txtMANo.Text.Trim().Replace("'", "''") & "%') "
                End If

                ' A computer matches when strQ holds on its own row, or when any
                ' ComputerPeripherals row for it satisfies the same strQ. The columns used in strQ
                ' must therefore exist in both tables.
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                strWhere &= "("
                strWhere &= strQ
                strWhere &= "OR "
                strWhere &= "(ComputerID IN ("
                strWhere &= "SELECT ComputerID FROM ComputerPeripherals WHERE " & strQ
                strWhere &= "))"
                strWhere &= ") "
            End If

            'peripherals
            If Me.lblPeripheralID.Text <> "" Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                strWhere &= "(ComputerID IN ("
                strWhere &= "SELECT ComputerID FROM ComputerPeripherals WHERE PeripheralID = " & ToSqlNumber(Me.lblPeripheralID.Text)
                strWhere &= ")) "
            End If

            ' Keeps computers that have the software installed, or, when chkNotInstalled is
            ' checked, those without it.
            If Me.lblSoftwareID.Text <> "" Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                strWhere &= "(ComputerID "
                If Me.chkNotInstalled.Checked Then
                    strWhere &= "NOT IN "
                Else
                    strWhere &= "IN "
                End If
                strWhere &= "("
                strWhere &= "SELECT ComputerID FROM ComputerSoftware INNER JOIN "
                strWhere &= "Software ON ComputerSoftware.SoftwareID = Software.SoftwareID "
                strWhere &= "WHERE ComputerSoftware.SoftwareID = " & ToSqlNumber(Me.lblSoftwareID.Text)
                ' With chkDeptCal, only software rows with CAL above 0 count in the subquery, and
                ' the outer condition also requires the computer to have a department.
                If Me.chkDeptCal.Checked Then
                    strWhere &= " AND Software.CAL > 0"
                End If
                strWhere &= ")) "
                If Me.chkDeptCal.Checked Then
                    strWhere &= "AND (Computers.DeptID IS NOT NULL) "
                End If
            End If

            ' Group filter: the computer must have at least one installed product whose software
            ' belongs to the group. chkDeptCal adds the same CAL and department conditions as the
            ' software filter, here using the group's CAL value.
            If Me.lblSoftwareGroupID.Text <> "" Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                strWhere &= "(ComputerID IN ("
                strWhere &= "SELECT ComputerID "
                strWhere &= "FROM ComputerSoftware cs INNER JOIN "
                strWhere &= "Software s ON cs.SoftwareID = s.SoftwareID INNER JOIN "
                strWhere &= "SoftwareGroups g ON s.GroupID = g.GroupID "
                strWhere &= "WHERE s.GroupID = " & ToSqlNumber(Me.lblSoftwareGroupID.Text)
                If Me.chkDeptCal.Checked Then
                    strWhere &= " AND g.CAL > 0"
                End If
                strWhere &= ")) "
                If Me.chkDeptCal.Checked Then
                    strWhere &= "AND (Computers.DeptID IS NOT NULL) "
                End If
            End If


            ' The drill-down make/model is an exact match on make, a space and model, with NULL
            ' parts treated as empty. This differs from the LIKE search used for txtModel.
            If Me.lblMakeModel.Text <> "" Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                If Me.lblMakeModel.Text.ToLower = "null" Then
                    strWhere &= "(NULLIF(ISNULL(Make + ' ', '') + ISNULL(Model, ''), '') IS NULL) "
                Else
                    strWhere &= "(ISNULL(Make + ' ', '') + ISNULL(Model, '') = N'" & Me.lblMakeModel.Text.Trim().Replace("'", "''") & "') "
                End If
            End If

            If Me.lblCPU.Text <> "" Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                ' For "null", the filter keeps computers that have no row in CPUs at all.
                ' Otherwise the CPU description must match exactly.
                If Me.lblCPU.Text.ToLower = "null" Then
                    strWhere &= "(ComputerID NOT IN ("
                    strWhere &= "SELECT ComputerID FROM CPUs"
                    strWhere &= ")) "
                Else
                    strWhere &= "(ComputerID IN ("
                    strWhere &= "SELECT ComputerID FROM CPUs WHERE Description = N'" & Me.lblCPU.Text.Trim().Replace("'", "''") & "'"
                    strWhere &= ")) "
                End If
            End If

            ' RAM and language use the same "null" convention: "null" matches NULL or empty, and
            ' any other value is an exact match with NULL treated as empty.
            If Me.lblRAM.Text <> "" Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                If Me.lblRAM.Text.ToLower = "null" Then
                    strWhere &= "(NULLIF(Memory, '') IS NULL) "
                Else
                    strWhere &= "(ISNULL(Memory, '') = N'" & Me.lblRAM.Text.Trim().Replace("'", "''") & "') "
                End If
            End If

            If Me.lblLanguage.Text <> "" Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If
                If Me.lblLanguage.Text.ToLower = "null" Then
                    strWhere &= "(NULLIF(Language, '') IS NULL) "
                Else
                    strWhere &= "(ISNULL(Language, '') = N'" & Me.lblLanguage.Text.Trim().Replace("'", "''") & "') "
                End If
            End If

            ' Both bounds are set in the Select Case below. The end bound is widened to the last
            ' second of its day when it is written into the SQL.
            Dim DateBetweenStart, DateBetweenEnd As Date
            ' 0 is LastScanDays.All, meaning no scan filter. lblLastScan must always hold a
            ' number, because CDbl runs on it unconditionally.
            If CDbl(Me.lblLastScan.Text) > 0 Then
                If strWhere <> "" Then
                    strWhere &= "AND "
                End If

                ' Never (5) keeps computers whose name has no 'Computer Scan' entry in ScanLog at
                ' all.
                If CDbl(Me.lblLastScan.Text) = LastScanDays.Never Then
                    strWhere &= "(ComputerName NOT IN ("
                    strWhere &= "SELECT ComputerName FROM ScanLog "
                    strWhere &= "WHERE Status = 'Computer Scan' "
                    strWhere &= ")) "
                Else
                    ' Each case sets an inclusive window, in days before today, on the newest
                    ' 'Computer Scan' time. For example, Days8To14 on day D runs from D-14 at
                    ' midnight through D-8 at 23:59:59. The windows for cases 1 to 3 are 0–7, 8–14
                    ' and 15–30 days.
                    Select Case Integer.Parse(Me.lblLastScan.Text)
                        Case LastScanDays.Days0To7
                            DateBetweenStart = System.DateTime.Today.AddDays(-7)
                            DateBetweenEnd = System.DateTime.Today
                        Case LastScanDays.Days8To14
                            DateBetweenStart = System.DateTime.Today.AddDays(-14)
                            DateBetweenEnd = System.DateTime.Today.AddDays(-8)
                        Case LastScanDays.Days15To30
                            DateBetweenStart = System.DateTime.Today.AddDays(-30)
                            DateBetweenEnd = System.DateTime.Today.AddDays(-15)
                        Case LastScanDays.Over30
                            ' Over30 starts at a fixed early date and ends 31 days ago, which
                            ' covers every older scan.
                            DateBetweenStart = Convert.ToDateTime("2000-01-01")
                            DateBetweenEnd = System.DateTime.Today.AddDays(-31)
                    End Select
                    strWhere &= "(ComputerName IN ("
                    strWhere &= "SELECT ComputerName FROM ScanLog "
                    strWhere &= "WHERE Status = 'Computer Scan' "
                    strWhere &= "GROUP BY ComputerName HAVING MAX(LogTime) BETWEEN "
                    ' Adding 23:59:59 to the end date makes the last day of the window count in
                    ' full.
                    strWhere &= "'" & DateBetweenStart.ToString("yyyy-MM-dd") & "' AND '" & DateBetweenEnd.ToString("yyyy-MM-dd 23:59:59") & "'"
                    strWhere &= ")) "
                End If
            End If

            ' When no criterion applied, the function ends without a Return and so yields Nothing.
            If strWhere <> "" Then
                Return "WHERE " & strWhere
            End If
        End Function

#End Region

#Region " Event Handler "

        ''' <summary>
        ''' Paging restarts at 0, because the current page index may not exist once the page size
        ''' changes.
        ''' </summary>
        Private Sub cboPageSize_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboPageSize.SelectedIndexChanged
            Me.dgItems.PageSize = CInt(Me.cboPageSize.SelectedValue)
            Me.dgItems.CurrentPageIndex = 0
            BindGrid()
        End Sub

        ''' <summary>
        ''' Permission is checked again on the server before any row is deleted. A denial hides the
        ''' delete controls and writes a Security log entry.
        ''' </summary>
        Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
            Dim objSecurity As New Security
            If objSecurity.GetPermission(Task.ComputerDelete) Then
                DeleteClick()
            Else
                'security
                Me.lblErrorMsg.Text = "删除计算机记录被拒绝."
                Me.divError.Visible = True
                Me.trDel.Visible = False
                Me.dgItems.Columns(0).Visible = Me.trDel.Visible

                Dim sMsg As String
                sMsg = "删除计算机记录被拒绝。"
                Me.objHelp.AddSysLog(sMsg, SysLogCategory.Security, Me.UserName)
            End If
        End Sub

        ''' <summary>
        ''' Resets department, site and type to 0, which BindGridFilter treats as no filter. All
        ''' other criteria stay as entered.
        ''' </summary>
        Private Sub cmdSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs)
            Me.divError.Visible = False
            Me.lblErrorMsg.Text = ""
            Me.dgItems.CurrentPageIndex = 0
            Me.txtDeptID.Text = 0
            Me.txtSiteID.Text = 0
            Me.txtTypeID.Text = 0
            BindGrid()
        End Sub

        ''' <summary>
        ''' ID is a comma-separated list of integer keys built by DeleteClick, such as "12,15". The
        ''' method returns the result of Execute. If an exception is thrown, the error is appended
        ''' to ErrMsg and shown, and the function falls through to the Boolean default, False.
        ''' </summary>
        Private Function Delete(ByVal ID As String, ByRef ErrMsg As String) As Boolean
            Try
                Dim strSQL As String = "DELETE FROM Computers WHERE ComputerID IN (" & ID & ")"
                Return Me.objHelp.Execute(strSQL)
            Catch ex As Exception
                ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                Me.lblErrorMsg.Text &= ex.Message
                Me.divError.Visible = True
            End Try
        End Function

        ''' <summary>
        ''' Collects the checked rows from the page currently shown, deletes them in one statement,
        ''' and logs the outcome together with the computer names. Rows on other pages are never
        ''' included.
        ''' </summary>
        Private Sub DeleteClick()
            Dim ErrMsg As String = ""

            Me.divError.Visible = False
            Me.lblErrorMsg.Text = ""

            Dim cellCheckBox, cellHyperLink As TableCell
            Dim chkDelete As CheckBox
            Dim hyperComputerName As HyperLink
            Dim item As DataGridItem
            Dim ID, ComputerNames As String
            Dim ComputerID As Integer

            For Each item In Me.dgItems.Items
                cellCheckBox = item.Cells(0)
                cellHyperLink = item.Cells(3)

                ' The checkbox is the second control in cell 0, and the name link is the first
                ' control in cell 3. The numeric key comes from DataKeys at the row's ItemIndex.
                chkDelete = CType(cellCheckBox.Controls(1), CheckBox)
                hyperComputerName = CType(cellHyperLink.Controls(0), HyperLink)
                ComputerID = CType(Me.dgItems.DataKeys.Item(item.ItemIndex), Integer)
                If chkDelete.Checked Then
                    ' The trailing comma is cut below. For example, "12,15," becomes "12,15",
                    ' which is placed inside the IN list.
                    ID &= ComputerID & ","
                    ComputerNames &= hyperComputerName.Text & vbCrLf
                End If
            Next

            If ID <> "" Then
                ID = ID.Substring(0, ID.Length - 1) 'remove trailing comma

                Dim ErrCat As SysLogCategory
                Dim szErr As String = "删除以下计算机记录"
                ' The grid is rebound only on success. A failed delete leaves the current rows and
                ' checkboxes as they were.
                If Delete(ID, ErrMsg) Then
                    szErr &= "成功。"
                    ErrCat = SysLogCategory.Modification

                    'refresh grid
                    BindGrid()
                Else
                    szErr &= "失败。"
                    ErrCat = SysLogCategory.Error
                End If

                'add to log
                szErr &= vbCrLf & vbCrLf
                szErr &= ComputerNames & vbCrLf & vbCrLf

                If ErrMsg <> "" Then
                    szErr &= ErrMsg
                End If
                Me.objHelp.AddSysLog(szErr, ErrCat, Me.UserName)
            End If
        End Sub

        ''' <summary>
        ''' For each data row, this wires the row-highlight script to the checkbox and picks a
        ''' status ball from the age of the last scan.
        ''' </summary>
        Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
            ' Header, footer and pager items have an ItemIndex of -1, so only data rows are
            ' processed.
            If e.Item.ItemIndex >= 0 Then
                Dim chkDelete As CheckBox
                Dim cellCheckBox, cellComputerName, cellLastScan, cellBall As TableCell
                Dim imgBall As Image
                Dim hyperComputerName As HyperLink

                cellCheckBox = e.Item.Cells(0)
                cellComputerName = e.Item.Cells(1)
                cellLastScan = e.Item.Cells(12)
                cellBall = e.Item.Cells(13)

                imgBall = CType(cellBall.FindControl("imgBall"), Image)
                chkDelete = CType(cellCheckBox.Controls(1), CheckBox)
                hyperComputerName = CType(cellComputerName.Controls(1), HyperLink)

                chkDelete.Attributes.Add("onclick", "setTDColor(this)")

                ' A blank or unparsable last-scan cell leaves the ball untouched.
                If IsDate(cellLastScan.Text) Then
                    Dim LastScan As Date = CDate(cellLastScan.Text)
                    ' DateDiff counts day boundaries crossed. Over 60 days gives red, 31–60
                    ' yellow, and 15–30 green; 14 or fewer sets nothing. For example, a scan 45
                    ' days ago shows the yellow ball with the scan time in its tooltip.
                    If DateDiff(DateInterval.Day, LastScan, DateTime.Now) > 60 Then
                        imgBall.ImageUrl = "../images/red-ball.gif"
                        imgBall.Visible = True
                        imgBall.ToolTip = "最後扫瞄" & LastScan.ToString("d MMM yyyy HH:mm")
                    ElseIf DateDiff(DateInterval.Day, LastScan, DateTime.Now) > 30 Then
                        imgBall.ImageUrl = "../images/yellow-ball.gif"
                        imgBall.Visible = True
                        imgBall.ToolTip = "最後扫瞄" & LastScan.ToString("d MMM yyyy HH:mm")
                    ElseIf DateDiff(DateInterval.Day, LastScan, DateTime.Now) > 14 Then
                        imgBall.ImageUrl = "../images/green-ball.gif"
                        imgBall.Visible = True
                        imgBall.ToolTip = "最後扫瞄" & LastScan.ToString("d MMM yyyy HH:mm")
                    End If
                End If
            End If
        End Sub

        Private Sub dgItems_PageIndexChanged(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgItems.PageIndexChanged
            Me.divError.Visible = False
            Me.lblErrorMsg.Text = ""
            ' The grid reports the requested page, and the data must be bound again for the new
            ' index to take effect.
            Me.dgItems.CurrentPageIndex = e.NewPageIndex
            BindGrid()
        End Sub

        ''' <summary>
        ''' Clicking the column already sorted on flips its direction. Clicking a different column
        ''' sorts it ascending. For example, clicking Name twice gives ascending and then
        ''' descending.
        ''' </summary>
        Private Sub dgItems_SortCommand(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgItems.SortCommand
            Me.lblErrorMsg.Text = ""
            Me.divError.Visible = False

            If Me.lblSort.Text.Equals(e.SortExpression) Then
                Me.chkDesc.Checked = Not Me.chkDesc.Checked
            Else
                Me.chkDesc.Checked = False
                Me.lblSort.Text = e.SortExpression
            End If

            BindGrid()
        End Sub

        ''' <summary>
        ''' Looks up the department name for the log text of UpdateDepartment. Non-numeric input
        ''' returns "". When no row is found or the query fails, the function falls through to
        ''' Nothing, which appears empty when concatenated.
        ''' </summary>
        Private Function GetDeptName() As String
            If IsNumeric(Me.txtDeptID4Update.Text) Then
                Try
                    Dim strSQL As String
                    strSQL = "SELECT DeptName FROM Depts WHERE DeptID = " & ToSqlNumber(Me.txtDeptID4Update.Text)
                    Dim dt As DataTable
                    dt = Me.objHelp.GetDataSet(strSQL).Tables(0)
                    If dt.Rows.Count > 0 Then
                        Return CStr(dt.Rows(0).Item(0))
                    End If
                Catch ex As Exception
                    Me.lblErrorMsg.Text &= ex.Message
                    Me.divError.Visible = True
                End Try
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Same lookup pattern for the site name logged by UpdateSite.
        ''' </summary>
        Private Function GetSiteName() As String
            If IsNumeric(Me.txtSiteID4Update.Text) Then
                Try
                    Dim strSQL As String
                    strSQL = "SELECT SiteName FROM Sites WHERE SiteID = " & ToSqlNumber(Me.txtSiteID4Update.Text)
                    Dim dt As DataTable
                    dt = Me.objHelp.GetDataSet(strSQL).Tables(0)
                    If dt.Rows.Count > 0 Then
                        Return CStr(dt.Rows(0).Item(0))
                    End If
                Catch ex As Exception
                    Me.lblErrorMsg.Text &= ex.Message
                    Me.divError.Visible = True
                End Try
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Same lookup pattern for the status name logged by UpdateStatus.
        ''' </summary>
        Private Function GetStatusName() As String
            If IsNumeric(Me.txtStatusID4Update.Text) Then
                Try
                    Dim strSQL As String
                    strSQL = "SELECT Status FROM ComputerStatuses WHERE StatusID = " & ToSqlNumber(Me.txtStatusID4Update.Text)
                    Dim dt As DataTable
                    dt = Me.objHelp.GetDataSet(strSQL).Tables(0)
                    If dt.Rows.Count > 0 Then
                        Return CStr(dt.Rows(0).Item(0))
                    End If
                Catch ex As Exception
                    Me.lblErrorMsg.Text &= ex.Message
                    Me.divError.Visible = True
                End Try
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Same lookup pattern for the machine type name logged by UpdateType.
        ''' </summary>
        Private Function GetTypeName() As String
            If IsNumeric(Me.txtTypeID4Update.Text) Then
                Try
                    Dim strSQL As String
                    strSQL = "SELECT TypeName FROM MachineTypes WHERE TypeID = " & ToSqlNumber(Me.txtTypeID4Update.Text)
                    Dim dt As DataTable
                    dt = Me.objHelp.GetDataSet(strSQL).Tables(0)
                    If dt.Rows.Count > 0 Then
                        Return CStr(dt.Rows(0).Item(0))
                    End If
                Catch ex As Exception
                    Me.lblErrorMsg.Text &= ex.Message
                    Me.divError.Visible = True
                End Try
            Else
                Return ""
            End If
        End Function

#End Region

#Region " Update "

        ''' <summary>
        ''' Sets one department ID on every listed computer. CInt throws on non-numeric input, and
        ''' the Catch then logs a failure. When Execute returns False, nothing is logged or shown.
        ''' </summary>
        Private Sub UpdateDepartment(ByVal IDs As String, ByVal Computers As String)
            Dim ErrMsg As String = "修改以下计算机记录"
            Try
                Dim strSQL As String
                strSQL = "UPDATE Computers SET "
                strSQL &= "DeptID = " & CInt(Me.txtDeptID4Update.Text) & " "
                strSQL &= " WHERE ComputerID IN (" & IDs & ")"
                If Me.objHelp.Execute(strSQL) Then
                    ErrMsg &= "成功。"
                    ErrMsg &= vbCrLf
                    ErrMsg &= Computers
                    ErrMsg &= vbCrLf
                    ' The name is looked up after the update only so the log shows a readable
                    ' department instead of its ID.
                    ErrMsg &= "部门变更为'" & GetDeptName() & "'" & vbCrLf
                    Me.objHelp.AddSysLog(ErrMsg, SysLogCategory.Modification, Me.UserName)

                    Me.lblErrorMsg.Text &= "计算机记录已修改."
                    Me.divError.Visible = True
                End If
            Catch ex As Exception
                ErrMsg &= "失败。"
                ErrMsg &= vbCrLf
                ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                Me.objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, Me.UserName)

                Me.lblErrorMsg.Text &= ex.Message
                Me.divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Writes To and Cc together. A blank box stores NULL instead of an empty string, so both
        ''' fields are always overwritten.
        ''' </summary>
        Private Sub UpdateEmail(ByVal IDs As String, ByVal Computers As String)
            Dim ErrMsg As String = "修改以下计算机记录"
            Try
                Dim strSQL As String
                strSQL = "UPDATE Computers SET "

                If Me.txtEmail.Text.Trim <> "" Then
                    strSQL &= "MailTo = N'" & Me.txtEmail.Text.Trim.Replace("'", "''") & "', "
                Else
                    strSQL &= "MailTo = NULL, "
                End If
                If Me.txtCc.Text.Trim <> "" Then
                    strSQL &= "Cc = N'" & Me.txtCc.Text.Trim.Replace("'", "''") & "' "
                Else
                    strSQL &= "Cc = NULL "
                End If
                strSQL &= " WHERE ComputerID IN (" & IDs & ")"

                If Me.objHelp.Execute(strSQL) Then
                    ErrMsg &= "成功。"
                    ErrMsg &= vbCrLf
                    ErrMsg &= Computers
                    ErrMsg &= vbCrLf
                    ErrMsg &= "收信人变更为'" & Me.txtEmail.Text.Trim & "'" & vbCrLf
                    ErrMsg &= "副本变更为'" & Me.txtCc.Text.Trim & "'"
                    Me.objHelp.AddSysLog(ErrMsg, SysLogCategory.Modification, Me.UserName)

                    Me.lblErrorMsg.Text &= "计算机记录已修改."
                    Me.divError.Visible = True
                End If
            Catch ex As Exception
                ErrMsg &= "失败。"
                ErrMsg &= vbCrLf
                ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                Me.objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, Me.UserName)

                Me.lblErrorMsg.Text &= ex.Message
                Me.divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Every warranty field is overwritten at once. Non-numeric vendor input, unparsable dates
        ''' and blank numbers all store NULL, so leaving a box empty clears that field on every
        ''' selected computer.
        ''' </summary>
        Private Sub UpdateMA(ByVal IDs As String, ByVal Computers As String)
            Dim ErrMsg As String = "修改以下计算机记录"
            Try
                Dim strSQL As String
                strSQL = "UPDATE Computers SET "
                If IsNumeric(Me.txtMAVendor4Update.Text) Then
                    strSQL &= "MAVendor = " & ToSqlNumber(Me.txtMAVendor4Update.Text) & ", "
                Else
                    strSQL &= "MAVendor = NULL, "
                End If
                If IsDate(Me.txtMAStartDate4Update.Text) Then
                    strSQL &= "MAStartDate = '" & Convert.ToDateTime(Me.txtMAStartDate4Update.Text).ToString("yyyy-MM-dd") & "', "
                Else
                    strSQL &= "MAStartDate = NULL, "
                End If
                If IsDate(Me.txtMAExpiryDate4Update.Text) Then
                    strSQL &= "MAExpiryDate = '" & Convert.ToDateTime(Me.txtMAExpiryDate4Update.Text).ToString("yyyy-MM-dd") & "', "
                Else
                    strSQL &= "MAExpiryDate = NULL, "
                End If
                If Me.txtMANo4Update.Text.Trim <> "" Then
                    strSQL &= "MANo = N'" & Me.txtMANo4Update.Text.Trim.Replace("'", "''") & "' "
                Else
                    strSQL &= "MANo = NULL "
                End If
                strSQL &= " WHERE ComputerID IN (" & IDs & ")"

                If Me.objHelp.Execute(strSQL) Then
                    ErrMsg &= "成功。"
                    ErrMsg &= vbCrLf
                    ErrMsg &= Computers
                    ErrMsg &= vbCrLf
                    ErrMsg &= "服务供货商 变更为'" & Me.txtMAVendor4Update.Text.Trim & "'" & vbCrLf
                    ErrMsg &= "保修合约开始日期变更为'" & Me.txtMAStartDate4Update.Text.Trim & "'" & vbCrLf
                    ErrMsg &= "保修合约终止日期变更为'" & Me.txtMAExpiryDate4Update.Text.Trim & "'" & vbCrLf
                    ErrMsg &= "保修合约编号变更为'" & Me.txtMANo4Update.Text.Trim & "'"
                    Me.objHelp.AddSysLog(ErrMsg, SysLogCategory.Modification, Me.UserName)

                    Me.lblErrorMsg.Text &= "计算机记录已修改."
                    Me.divError.Visible = True
                End If
            Catch ex As Exception
                ErrMsg &= "失败。"
                ErrMsg &= vbCrLf & vbCrLf
                ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                Me.objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, Me.UserName)

                Me.lblErrorMsg.Text &= ex.Message
                Me.divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Every purchase field is overwritten together. Blank text or an unparsable date stores
        ''' NULL, and dates are written as yyyy-MM-dd.
        ''' </summary>
        Private Sub UpdatePurchaseInfo(ByVal IDs As String, ByVal Computers As String)
            Dim ErrMsg As String = "修改以下计算机记录"
            Try
                Dim strSQL As String
                strSQL = "UPDATE Computers SET "
                If Me.txtVendor4Update.Text.Trim <> "" Then
                    strSQL &= "Vendor = N'" & Me.txtVendor4Update.Text.Trim.Replace("'", "''") & "', "
                Else
                    strSQL &= "Vendor = NULL, "
                End If
                If IsDate(Me.txtPODate4Update.Text) Then
                    strSQL &= "PurchaseDate = '" & Convert.ToDateTime(Me.txtPODate4Update.Text).ToString("yyyy-MM-dd") & "', "
                Else
                    strSQL &= "PurchaseDate = NULL, "
                End If

                If Me.txtPO4Update.Text.Trim <> "" Then
                    strSQL &= "PONo = N'" & Me.txtPO4Update.Text.Trim.Replace("'", "''") & "', "
                Else
                    strSQL &= "PONo = NULL, "
                End If

                If Me.txtInvoiceNo4Update.Text.Trim <> "" Then
                    strSQL &= "InvoiceNo = N'" & Me.txtInvoiceNo4Update.Text.Trim.Replace("'", "''") & "' "
                Else
                    strSQL &= "InvoiceNo = NULL "
                End If

                strSQL &= " WHERE ComputerID IN (" & IDs & ")"

                If Me.objHelp.Execute(strSQL) Then
                    ErrMsg &= "成功。"
                    ErrMsg &= vbCrLf
                    ErrMsg &= Computers
                    ErrMsg &= vbCrLf
                    ErrMsg &= "锁售商变更为'" & Me.txtVendor4Update.Text.Trim & "'" & vbCrLf
                    ErrMsg &= "发票日期变更为'" & Me.txtPODate4Update.Text.Trim & "'" & vbCrLf
                    ErrMsg &= "发票编号变更为'" & Me.txtInvoiceNo4Update.Text.Trim & "'"
                    Me.objHelp.AddSysLog(ErrMsg, SysLogCategory.Modification, Me.UserName)

                    Me.lblErrorMsg.Text &= "计算机记录已修改."
                    Me.divError.Visible = True
                End If
            Catch ex As Exception
                ErrMsg &= "失败。"
                ErrMsg &= vbCrLf & vbCrLf
                ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                Me.objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, Me.UserName)

                Me.lblErrorMsg.Text &= ex.Message
                Me.divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Sets one site ID on every listed computer. Non-numeric input makes CInt throw, and the
        ''' failure is logged through the Catch.
        ''' </summary>
        Private Sub UpdateSite(ByVal IDs As String, ByVal Computers As String)
            Dim ErrMsg As String = "修改以下计算机地点记录 "
            Try
                Dim strSQL As String
                strSQL = "UPDATE Computers SET "
                strSQL &= "SiteID = " & CInt(Me.txtSiteID4Update.Text) & " "
                strSQL &= " WHERE ComputerID IN (" & IDs & ")"
                If Me.objHelp.Execute(strSQL) Then
                    ErrMsg &= "成功."
                    ErrMsg &= vbCrLf
                    ErrMsg &= Computers
                    ErrMsg &= vbCrLf
                    ErrMsg &= "地点变更为'" & GetSiteName() & "'" & vbCrLf
                    Me.objHelp.AddSysLog(ErrMsg, SysLogCategory.Modification, Me.UserName)

                    Me.lblErrorMsg.Text &= "计算机记录已修改."
                    Me.divError.Visible = True
                End If
            Catch ex As Exception
                ErrMsg &= "失败。"
                ErrMsg &= vbCrLf
                ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                Me.objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, Me.UserName)

                Me.lblErrorMsg.Text &= ex.Message
                Me.divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Sets one status ID on every listed computer and logs the status name read back by
        ''' GetStatusName.
        ''' </summary>
        Private Sub UpdateStatus(ByVal IDs As String, ByVal Computers As String)
            Dim ErrMsg As String = "修改以下计算机记录"
            Try
                Dim strSQL As String
                strSQL = "UPDATE Computers SET "
                strSQL &= "StatusID = " & CInt(Me.txtStatusID4Update.Text)
                strSQL &= " WHERE ComputerID IN (" & IDs & ")"
                If Me.objHelp.Execute(strSQL) Then
                    ErrMsg &= "成功。"
                    ErrMsg &= vbCrLf
                    ErrMsg &= Computers
                    ErrMsg &= vbCrLf
                    ErrMsg &= "状态变更为'" & GetStatusName() & "'" & vbCrLf
                    Me.objHelp.AddSysLog(ErrMsg, SysLogCategory.Modification, Me.UserName)

                    Me.lblErrorMsg.Text &= "计算机记录已修改."
                    Me.divError.Visible = True
                End If
            Catch ex As Exception
                ErrMsg &= "失败。"
                ErrMsg &= vbCrLf
                ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                Me.objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, Me.UserName)

                Me.lblErrorMsg.Text &= ex.Message
                Me.divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Sets one machine type on every listed computer and logs the type name read back by
        ''' GetTypeName.
        ''' </summary>
        Private Sub UpdateType(ByVal IDs As String, ByVal Computers As String)
            Dim ErrMsg As String = "修改以下计算机记录 "
            Try
                Dim strSQL As String
                strSQL = "UPDATE Computers SET "
                strSQL &= "TypeID = " & CInt(Me.txtTypeID4Update.Text) & " "
                strSQL &= " WHERE ComputerID IN (" & IDs & ")"
                If Me.objHelp.Execute(strSQL) Then
                    ErrMsg &= "成功。"
                    ErrMsg &= vbCrLf
                    ErrMsg &= Computers
                    ErrMsg &= vbCrLf
                    ErrMsg &= "计算机类型变更为'" & GetTypeName() & "'" & vbCrLf
                    Me.objHelp.AddSysLog(ErrMsg, SysLogCategory.Modification, Me.UserName)

                    Me.lblErrorMsg.Text &= "计算机记录已修改."
                    Me.divError.Visible = True
                End If
            Catch ex As Exception
                ErrMsg &= "失败。"
                ErrMsg &= vbCrLf
                ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                Me.objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, Me.UserName)

                Me.lblErrorMsg.Text &= ex.Message
                Me.divError.Visible = True
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Gathers the checked rows of the current page the same way DeleteClick does, and passes
        ''' their IDs and names to the update chosen in txtUpdateWhat. It then rebinds the grid.
        ''' Each Update method logs its own result, and this Catch logs only failures in the
        ''' gathering and dispatch.
        ''' </summary>
        Private Sub UpdateAll()
            Try
                Dim cellCheckBox, cellComputerName As TableCell
                Dim chkUpdate As CheckBox
                Dim item As DataGridItem
                Dim hyperComputerName As HyperLink
                Dim ID, Computers As String
                Dim ComputerID As Integer

                ID = ""
                Computers = ""
                For Each item In Me.dgItems.Items
                    cellCheckBox = item.Cells(0)
                    cellComputerName = item.Cells(3)

                    ' The same column-0 checkbox serves both delete and bulk update, so one
                    ' selection drives whichever action is posted.
                    chkUpdate = CType(cellCheckBox.Controls(1), CheckBox)
                    hyperComputerName = CType(cellComputerName.Controls(0), HyperLink)
                    ComputerID = CType(Me.dgItems.DataKeys.Item(item.ItemIndex), Integer)
                    If chkUpdate.Checked Then
                        ID &= ComputerID & ","
                        Computers &= hyperComputerName.Text & vbCrLf
                    End If
                Next

                If ID <> "" Then
                    ID = ID.Substring(0, ID.Length - 1) 'remove trailing comma

                    ' The posted text is compared with the numeric enum values, so "0" selects
                    ' purchase info and "6" selects machine type. A number outside 0 to 6 matches
                    ' no case and only rebinds the grid.
                    Select Case Me.txtUpdateWhat.Text
                        Case BulkUpdate.AssetInfo
                            UpdatePurchaseInfo(ID, Computers)
                        Case BulkUpdate.Department
                            UpdateDepartment(ID, Computers)
                        Case BulkUpdate.EmailAddress
                            UpdateEmail(ID, Computers)
                        Case BulkUpdate.MA
                            UpdateMA(ID, Computers)
                        Case BulkUpdate.Status
                            UpdateStatus(ID, Computers)
                        Case BulkUpdate.Site
                            UpdateSite(ID, Computers)
                        Case BulkUpdate.MachineType
                            UpdateType(ID, Computers)
                    End Select

                    'refresh grid
                    BindGrid()
                End If
            Catch ex As Exception
                Dim ErrMsg As String
                ErrMsg = "集体修改以下计算机记录失败。"
                ErrMsg &= vbCrLf
                ErrMsg &= vbCrLf
                ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
                Me.objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, Me.UserName)

                Me.lblErrorMsg.Text &= ex.Message
                Me.divError.Visible = True
            End Try
        End Sub

    End Class
End Namespace
