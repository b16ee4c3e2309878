Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace HelpDesk
    ''' <summary>
    ''' Lists help-desk jobs in a pageable, sortable DataGrid, filtered by values held in the page's
    ''' text boxes. On the first request Page_Load copies query-string values into those boxes,
    ''' binds the grid and applies permissions; on postbacks the grid is rebound only when chkReload
    ''' is checked or when the page-size, paging or sort handlers run. Every rebind goes through
    ''' BindGrid, which has BindGridFilter turn the boxes into a SQL WHERE clause, appends an ORDER
    ''' BY taken from lblSort and chkDesc, and fetches rows through the Helper. Failures are logged
    ''' through the Helper under the REMOTE_USER name and shown in divError.
    ''' </summary>
    Public Class Job
        Inherits Page

#Region " Web Form Designer Generated Code "

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub
        Protected WithEvents lblErrorMsg As Label
        ''' <summary>
        ''' Holds the current sort expression across postbacks; BindGrid places its text directly
        ''' after ORDER BY, so it must always name a column of the SELECT list.
        ''' </summary>
        Protected WithEvents lblSort As Label
        ''' <summary>
        ''' Reload flag: when checked on a postback, Page_Load clears it, returns to the first page
        ''' and rebinds the grid.
        ''' </summary>
        Protected WithEvents chkReload As CheckBox
        Protected WithEvents cmdDelete As LinkButton
        Protected WithEvents tblAction As HtmlTable
        Protected WithEvents trNew As HtmlTableRow
        Protected WithEvents trDel As System.Web.UI.HtmlControls.HtmlTableRow
        Protected WithEvents dgItems As DataGrid
        Protected WithEvents dgSolution As DataGrid
        Protected WithEvents txtFrom As TextBox
        Protected WithEvents txtTo As TextBox
        Protected WithEvents txtComputer As TextBox
        Protected WithEvents txtProblem As TextBox
        ''' <summary>
        ''' Solution and SolutionCat filters are read as numbers: a negative value selects jobs
        ''' without any matching solution, zero selects jobs with any solution, and a positive value
        ''' selects one subcategory or category.
        ''' </summary>
        Protected WithEvents txtSolution As TextBox
        Protected WithEvents txtSI As TextBox
        Protected WithEvents txtSeverity As TextBox
        Protected WithEvents txtPriority As TextBox
        ''' <summary>
        ''' Status filter: 0 or a non-numeric value means no status filter, 999 means every status
        ''' above zero, and any other number matches that StatusID exactly.
        ''' </summary>
        Protected WithEvents txtStatus As TextBox
        Protected WithEvents txtProblemCat As TextBox
        Protected WithEvents txtSolutionCat As TextBox
        Protected WithEvents txtPeriod As TextBox
        Protected WithEvents txtDepartment As TextBox
        Protected WithEvents txtUserName As TextBox
        Protected WithEvents txtBIOS As TextBox
        Protected WithEvents txtMachineType As TextBox
        Protected WithEvents txtModel As TextBox
        Protected WithEvents txtOS As TextBox
        Protected WithEvents txtMemory As TextBox
        Protected WithEvents txtSite As TextBox
        Protected WithEvents cboPageSize As DropDownList
        Protected WithEvents lblResult As Label
        ''' <summary>
        ''' Sort direction for lblSort's column; checked adds DESC to the ORDER BY.
        ''' </summary>
        Protected WithEvents chkDesc As CheckBox
        ''' <summary>
        ''' Error panel, shown whenever a handler appends to lblErrorMsg and hidden again at the
        ''' start of each postback.
        ''' </summary>
        Protected WithEvents divError As HtmlGenericControl

#End Region

        ''' <summary>
        ''' Created anew in every Page_Load, because page fields do not survive between requests;
        ''' every database call and log entry goes through it.
        ''' </summary>
        Dim objHelp As Helper
        ''' <summary>
        ''' Authenticated user name from REMOTE_USER, passed to every system-log entry.
        ''' </summary>
        Dim UserName As String

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

#Region " Bind Data Grid "

        Private Sub BindGrid()
            Try

                Dim strFilter As String
                Dim ds As DataSet
                Dim strSQL As String

                ' An empty filter string means no filter box is set, so no WHERE keyword is added.
                strFilter = BindGridFilter()

                strSQL = "SELECT JobID, RefNo, CreateOn, ComputerName, Severity, "
                strSQL &= "Priority, Symptom, SubCatName, SIName, Status, Responsible "
                strSQL &= "FROM Jobs INNER JOIN "
                strSQL &= "JobStatuses ON Jobs.StatusID = JobStatuses.StatusID INNER JOIN "
                strSQL &= "ProblemSubCats ON Jobs.ProblemSubCatID = ProblemSubCats.SubCatID INNER JOIN "
                strSQL &= "SI ON Jobs.SID = SI.SID "
                ' Every clause BindGridFilter emits ends with a space, and the join line above
                ' does too, which is why ORDER BY can be appended with no leading space.
                If strFilter <> "" Then strSQL &= "WHERE " & strFilter
                strSQL &= "ORDER BY " & lblSort.Text
                If chkDesc.Checked Then strSQL &= " DESC"

                ds = objHelp.GetDataSet(strSQL)

                ' Shows the total row count of the whole result, not just the rows on the current
                ' page.
                lblResult.Text = "发现 " & ds.Tables(0).Rows.Count & " 个纪录"

                With dgItems
                    ' Paging is switched on only when the rows overflow one page; with PageSize
                    ' 10, 25 rows give three pages, while 10 rows give one page and no pager.
                    .AllowPaging = (ds.Tables(0).Rows.Count > .PageSize)
                    .DataSource = ds
                    .DataBind()
                End With

            Catch ex As Exception
                Dim strmsg As String
                strmsg = "读取服务记录失败。"
                strmsg &= vbNewLine & vbNewLine
                ' The log entry carries the message and the full stack trace; the page shows the
                ' same text with carriage returns turned into HTML breaks.
                strmsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
                objHelp.AddSysLog(strmsg, SysLogCategory.Error, UserName)
                ' Appended rather than assigned, so several failures in one request all appear;
                ' each postback clears the label first.
                lblErrorMsg.Text &= ex.Message & "<br>" & ex.StackTrace.Replace(vbCr, "<br>")
                divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Builds the WHERE clause one filter box at a time; each non-empty box adds a
        ''' parenthesized clause, joined to earlier ones with AND, and an empty or zero box adds
        ''' nothing.
        ''' </summary>
        Private Function BindGridFilter() As String
            Dim strFilter As String

            'Status
            If IsNumeric(txtStatus.Text) Then
                ' CDbl lets values such as "999.0" count as 999 here, though Page_Load's reset
                ' test compares the text with "999" exactly.
                If CDbl(txtStatus.Text) = 999 Then
                    strFilter = "(Jobs.StatusID > 0) "
                ElseIf CDbl(txtStatus.Text) <> 0 Then
                    strFilter = "(Jobs.StatusID = " & txtStatus.Text & ") "
                End If
            End If
            'Problem
            If IsNumeric(txtProblem.Text) Then
                If CDbl(txtProblem.Text) <> 0 Then
                    If strFilter <> "" Then strFilter &= "AND "
                    strFilter &= "(Jobs.ProblemSubCatID = " & txtProblem.Text & ") "
                End If
            End If
            'ProblemCat
            If IsNumeric(txtProblemCat.Text) Then
                If CDbl(txtProblemCat.Text) <> 0 Then
                    If strFilter <> "" Then strFilter &= "AND "
                    strFilter &= "(ProblemSubCats.CatID = " & txtProblemCat.Text & ") "
                End If
            End If
            'Solution Cat/Subcat
            If IsNumeric(txtSolution.Text) Or IsNumeric(txtSolutionCat.Text) Then
                ' The AND is written before the NOT IN or IN is chosen, so the subquery clause is
                ' joined like every other filter.
                If strFilter <> "" Then strFilter &= "AND "

                ' txtSolution takes precedence: when both boxes are numeric, txtSolutionCat is
                ' ignored entirely.
                If IsNumeric(txtSolution.Text) Then
                    If CDbl(txtSolution.Text) < 0 Then
                        strFilter &= "(Jobs.JobID NOT IN("
                    Else
                        strFilter &= "(Jobs.JobID IN("
                    End If
                ElseIf IsNumeric(txtSolutionCat.Text) Then
                    If CDbl(txtSolutionCat.Text) < 0 Then
                        strFilter &= "(Jobs.JobID NOT IN("
                    Else
                        strFilter &= "(Jobs.JobID IN("
                    End If
                Else
                    strFilter &= "(Jobs.JobID IN("
                End If
                ' With no WHERE added below, this subquery returns every job that has at least one
                ' solution; for example txtSolution "-1" yields "(Jobs.JobID NOT IN(SELECT JobID
                ' FROM JobSolutions ... )) ", which keeps only jobs with no solution at all.
                strFilter &= "SELECT JobID "
                strFilter &= "FROM JobSolutions INNER JOIN "
                strFilter &= "SolutionSubCats ON JobSolutions.SubCatID = SolutionSubCats.SubCatID "
                strFilter &= ""

                ' The WHERE is added only for positive values, so zero and negative values leave
                ' the subquery covering every solution, as the sign test above relies on.
                If IsNumeric(txtSolution.Text) Then
                    If CDbl(txtSolution.Text) > 0 Then
                        strFilter &= "WHERE (JobSolutions.SubCatID = " & txtSolution.Text & ")"
                    End If
                ElseIf IsNumeric(txtSolutionCat.Text) Then
                    If CDbl(txtSolutionCat.Text) > 0 Then
                        strFilter &= "WHERE (SolutionSubCats.CatID = " & txtSolutionCat.Text & ")"
                    End If
                End If

                strFilter &= ")) "
            End If
            'Service Imp
            If IsNumeric(txtSI.Text) Then
                If CDbl(txtSI.Text) <> 0 Then
                    If strFilter <> "" Then strFilter &= "AND "
                    strFilter &= "(Jobs.SID = " & txtSI.Text & ") "
                End If
            End If
            'Severity
            If IsNumeric(txtSeverity.Text) Then
                If CDbl(txtSeverity.Text) <> 0 Then
                    If strFilter <> "" Then strFilter &= "AND "
                    strFilter &= "(Jobs.Severity = " & txtSeverity.Text & ") "
                End If
            End If
            'Priority
            If IsNumeric(txtPriority.Text) Then
                If CDbl(txtPriority.Text) <> 0 Then
                    If strFilter <> "" Then strFilter &= "AND "
                    strFilter &= "(Jobs.Priority = " & txtPriority.Text & ") "
                End If
            End If
            'BIOS
            If txtBIOS.Text.Trim <> "" Then
                If strFilter <> "" Then strFilter &= "AND "
                ' The word "null" in any letter case asks for rows where the column is NULL
                ' instead of a text match; only BIOS, Department, Model, Site and UserName offer
                ' this.
                If txtBIOS.Text.Trim.ToLower = "null" Then
                    strFilter &= "(Jobs.BiosVersion IS NULL) "
                Else
                    strFilter &= "(Jobs.BiosVersion LIKE N'%" & txtBIOS.Text.Trim.Replace("'", "''") & "%') "
                End If
            End If
            'Computer
            If txtComputer.Text.Trim <> "" Then
                If strFilter <> "" Then strFilter &= "AND "
                strFilter &= "(Jobs.ComputerName LIKE N'%" & txtComputer.Text.Trim.Replace("'", "''") & "%') "
            End If
            'Department
            If txtDepartment.Text.Trim <> "" Then
                If strFilter <> "" Then strFilter &= "AND "
                If txtDepartment.Text.Trim.ToLower = "null" Then
                    strFilter &= "(Jobs.Department IS NULL) "
                Else
                    strFilter &= "(Jobs.Department LIKE N'%" & txtDepartment.Text.Trim.Replace("'", "''") & "%') "
                End If
            End If
            'MachineType
            If txtMachineType.Text.Trim <> "" Then
                If strFilter <> "" Then strFilter &= "AND "
                strFilter &= "(Jobs.MachineType LIKE N'%" & txtMachineType.Text.Trim.Replace("'", "''") & "%') "
            End If
            'Memory
            If txtMemory.Text.Trim <> "" Then
                If strFilter <> "" Then strFilter &= "AND "
                strFilter &= "(Jobs.Memory LIKE N'%" & txtMemory.Text.Trim.Replace("'", "''") & "%') "
            End If
            'Model
            If txtModel.Text.Trim <> "" Then
                If strFilter <> "" Then strFilter &= "AND "
                If txtModel.Text.Trim.ToLower = "null" Then
                    strFilter &= "(Jobs.Model IS NULL) "
                Else
                    strFilter &= "(Jobs.Model LIKE N'%" & txtModel.Text.Trim.Replace("'", "''") & "%') "
                End If
            End If
            'OS
            If txtOS.Text.Trim <> "" Then
                If strFilter <> "" Then strFilter &= "AND "
                strFilter &= "(Jobs.OS LIKE N'%" & txtOS.Text.Trim.Replace("'", "''") & "%') "
            End If
            'Period
            If txtPeriod.Text.Trim <> "" Then
                If strFilter <> "" Then strFilter &= "AND "
                ' Style 120 renders CreateOn as yyyy-mm-dd hh:mi:ss, and keeping the first seven
                ' characters leaves yyyy-mm, so the box must hold a year and month in exactly that
                ' form for any row to match.
                strFilter &= "(CONVERT(VARCHAR(7), Jobs.CreateOn, 120) = '" & txtPeriod.Text.Replace("'", "''") & "') "
            End If
            'Site
            If txtSite.Text.Trim <> "" Then
                If strFilter <> "" Then strFilter &= "AND "
                If txtSite.Text.Trim.ToLower = "null" Then
                    strFilter &= "(Jobs.Site IS NULL) "
                Else
                    strFilter &= "(Jobs.Site LIKE N'%" & txtSite.Text.Trim.Replace("'", "''") & "%') "
                End If
            End If
            'User
            If txtUserName.Text.Trim <> "" Then
                If strFilter <> "" Then strFilter &= "AND "
                If txtUserName.Text.Trim.ToLower = "null" Then
                    strFilter &= "(Jobs.UserName IS NULL) "
                Else
                    strFilter &= "(Jobs.UserName LIKE N'%" & txtUserName.Text.Trim.Replace("'", "''") & "%') "
                End If
            End If
            'Create Date
            If IsDate(txtFrom.Text) Or IsDate(txtTo.Text) Then
                ' A single date is copied into the other box, so one date filters to that one day
                ' and the box shows the copied value after the postback.
                If IsDate(txtFrom.Text) And Not IsDate(txtTo.Text) Then
                    txtTo.Text = txtFrom.Text
                ElseIf Not IsDate(txtFrom.Text) And IsDate(txtTo.Text) Then
                    txtFrom.Text = txtTo.Text
                End If

                Dim date1 As Date
                Dim date2 As Date
                date1 = Convert.ToDateTime(txtFrom.Text)
                date2 = Convert.ToDateTime(txtTo.Text)
                Dim tmp As Date
                ' Dates entered in reverse order are swapped, so BETWEEN always runs from the
                ' earlier to the later date.
                If Date.Compare(date1, date2) > 0 Then
                    tmp = date1
                    date1 = date2
                    date2 = tmp
                End If

                If strFilter <> "" Then strFilter &= "AND "
                ' The range runs from midnight of the first day to 23:59:59 of the last, so both
                ' end days are included whole; with both boxes on the same day the filter covers
                ' that whole day.
                strFilter &= "(Jobs.CreateOn BETWEEN "
                strFilter &= "'" & date1.ToString("yyyy-MM-dd") & "' AND "
                strFilter &= "'" & date2.ToString("yyyy-MM-dd 23:59:59") & "'"
                strFilter &= ") "
            End If

            ' Returns an empty string when no filter applies.
            Return strFilter
        End Function

#End Region

#Region " Solution select for the job "

        ''' <summary>
        ''' Returns the solution subcategory names recorded for one job, sorted by name; on failure
        ''' the error is logged and shown, and the function returns Nothing.
        ''' </summary>
        Public Function GetSolutionDS(ByVal JobID As Integer) As DataSet
            Try
                Dim strSQL As String
                strSQL = "SELECT SubCatName "
                strSQL &= "FROM JobSolutions INNER JOIN "
                strSQL &= "SolutionSubCats ON JobSolutions.SubCatID = SolutionSubCats.SubCatID "
                strSQL &= "WHERE JobID = " & JobID
                strSQL &= " ORDER BY SubCatName"
                Return (objHelp.GetDataSet(strSQL))
            Catch ex As Exception
                Dim strmsg As String
                strmsg = "读取解决方案失败。"
                strmsg &= vbNewLine & vbNewLine
                strmsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
                objHelp.AddSysLog(strmsg, SysLogCategory.Error, UserName)
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function

#End Region

#Region " Secure access "

        'Sub secure access to object
        Private Sub Secure()
            'Check for permission
            Try
                Dim objSecure As Security
                objSecure = New Security()

                ' Columns 0 to 2 hold the per-row add-work-record, add-solution and edit links, so
                ' all three follow the ServiceCallEdit permission together.
                dgItems.Columns(0).Visible = objSecure.GetPermission(Task.ServiceCallEdit)
                dgItems.Columns(1).Visible = dgItems.Columns(0).Visible
                dgItems.Columns(2).Visible = dgItems.Columns(0).Visible
                ' The row for creating a new job appears only with ServiceCallAdd permission.
                trNew.Visible = objSecure.GetPermission(Task.ServiceCallAdd)

            Catch ex As Exception
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Sub
#End Region

#Region "Event Handlers"

        Private Sub cboPageSize_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboPageSize.SelectedIndexChanged
            ' SelectedValue is text and is converted implicitly to the integer page size.
            dgItems.PageSize = cboPageSize.SelectedValue
            ' The page index goes back to 0 because the old index may lie past the last page once
            ' the page size grows.
            dgItems.CurrentPageIndex = 0
            BindGrid()
        End Sub

        Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
            Dim hyp As HyperLink
            ' Header, footer and pager items have an ItemIndex of -1, so only data rows get
            ' tooltips.
            If e.Item.ItemIndex >= 0 Then
                ' Controls(1) assumes the hyperlink is the second control in each of the first
                ' three cells; the tooltips read add work record, add solution and edit.
                hyp = e.Item.Cells(0).Controls(1)
                hyp.ToolTip = "新增工作记录"
                hyp = e.Item.Cells(1).Controls(1)
                hyp.ToolTip = "新增解决方案"
                hyp = e.Item.Cells(2).Controls(1)
                hyp.ToolTip = "编辑"
            End If
        End Sub

        Private Sub dgItems_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgItems.PageIndexChanged
            'Reset label errors
            lblErrorMsg.Text = ""
            divError.Visible = False

            ' Only the page index changes; BindGrid reruns the full query with the same filters
            ' and sort.
            dgItems.CurrentPageIndex = e.NewPageIndex
            BindGrid()
        End Sub

        Private Sub dgItems_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgItems.SortCommand
            'Reset label errors
            lblErrorMsg.Text = ""
            divError.Visible = False

            ' Clicking the current sort column flips its direction, while a new column always
            ' starts ascending; clicking CreateOn twice gives ascending, then descending.
            If lblSort.Text.Equals(e.SortExpression) Then
                chkDesc.Checked = Not chkDesc.Checked
            Else
                chkDesc.Checked = False
                lblSort.Text = e.SortExpression
            End If

            BindGrid()
        End Sub

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            ' Both fields must be set before any bind or handler runs, since BindGrid and the
            ' logging use them.
            objHelp = New Helper()
            UserName = Request.ServerVariables("REMOTE_USER")

            If Page.IsPostBack Then
                'Reset label errors
                lblErrorMsg.Text = ""
                divError.Visible = False

                ' Without the reload flag, a postback does not rebind here; the paging, sort and
                ' page-size handlers rebind on their own.
                If chkReload.Checked Then
                    ' Cleared at once so a later postback does not reload again unless the flag is
                    ' set anew.
                    chkReload.Checked = False
                    dgItems.CurrentPageIndex = 0

                    ' Status text of exactly "999" acts as a reset: every other filter box is
                    ' cleared, so the grid lists all jobs with a status above zero.
                    If txtStatus.Text = "999" Then
                        txtFrom.Text = ""
                        txtTo.Text = ""
                        txtComputer.Text = ""
                        txtProblem.Text = ""
                        txtSolution.Text = ""
                        txtSI.Text = ""
                        txtSeverity.Text = ""
                        txtPriority.Text = ""
                        txtProblemCat.Text = ""
                        txtSolutionCat.Text = ""
                        txtPeriod.Text = ""
                        txtBIOS.Text = ""
                        txtDepartment.Text = ""
                        txtMachineType.Text = ""
                        txtModel.Text = ""
                        txtOS.Text = ""
                        txtMemory.Text = ""
                        txtUserName.Text = ""
                        txtSite.Text = ""
                    End If

                    BindGrid()
                End If
            Else
                'Check for any filter passed from other page
                If Not Request.QueryString("BIOS") Is Nothing Then
                    Me.txtBIOS.Text = Request.QueryString("BIOS")
                End If
                If Not Request.QueryString("ComputerName") Is Nothing Then
                    Me.txtComputer.Text = Request.QueryString("ComputerName")
                End If
                If Not Request.QueryString("Department") Is Nothing Then
                    Me.txtDepartment.Text = Request.QueryString("Department")
                End If
                If Not Request.QueryString("MachineType") Is Nothing Then
                    Me.txtMachineType.Text = Request.QueryString("MachineType")
                End If
                If Not Request.QueryString("Memory") Is Nothing Then
                    Me.txtMemory.Text = Request.QueryString("Memory")
                End If
                If Not Request.QueryString("Model") Is Nothing Then
                    Me.txtModel.Text = Request.QueryString("Model")
                End If
                If Not Request.QueryString("OS") Is Nothing Then
                    Me.txtOS.Text = Request.QueryString("OS")
                End If
                If Not Request.QueryString("Priority") Is Nothing Then
                    If IsNumeric(Request.QueryString("Priority")) Then
                        Me.txtPriority.Text = Request.QueryString("Priority")
                    End If
                End If
                If Not Request.QueryString("Period") Is Nothing Then
                    Me.txtPeriod.Text = Request.QueryString("Period")
                End If
                If Not Request.QueryString("Problem") Is Nothing Then
                    If IsNumeric(Request.QueryString("Problem")) Then
                        Me.txtProblem.Text = Request.QueryString("Problem")
                    End If
                End If
                If Not Request.QueryString("ProblemCat") Is Nothing Then
                    If IsNumeric(Request.QueryString("ProblemCat")) Then
                        Me.txtProblemCat.Text = Request.QueryString("ProblemCat")
                    End If
                End If
                If Not Request.QueryString("Severity") Is Nothing Then
                    If IsNumeric(Request.QueryString("Severity")) Then
                        Me.txtSeverity.Text = Request.QueryString("Severity")
                    End If
                End If
                If Not Request.QueryString("SI") Is Nothing Then
                    If IsNumeric(Request.QueryString("SI")) Then
                        Me.txtSI.Text = Request.QueryString("SI")
                    End If
                End If
                If Not Request.QueryString("Site") Is Nothing Then
                    Me.txtSite.Text = Request.QueryString("Site")
                End If
                If Not Request.QueryString("Solution") Is Nothing Then
                    If IsNumeric(Request.QueryString("Solution")) Then
                        Me.txtSolution.Text = Request.QueryString("Solution")
                    End If
                End If
                If Not Request.QueryString("SolutionCat") Is Nothing Then
                    If IsNumeric(Request.QueryString("SolutionCat")) Then
                        Me.txtSolutionCat.Text = Request.QueryString("SolutionCat")
                    End If
                End If
                If Not Request.QueryString("StatusID") Is Nothing Then
                    If IsNumeric(Request.QueryString("StatusID")) Then
                        Me.txtStatus.Text = Request.QueryString("StatusID")
                    End If
                End If
                If Not Request.QueryString("UserName") Is Nothing Then
                    Me.txtUserName.Text = Request.QueryString("UserName")
                End If
                If Not Request.QueryString("DateFrom") Is Nothing Then
                    If IsDate(Request.QueryString("DateFrom")) Then
                        Me.txtFrom.Text = Request.QueryString("DateFrom")
                    End If
                End If
                If Not Request.QueryString("DateTo") Is Nothing Then
                    If IsDate(Request.QueryString("DateTo")) Then
                        Me.txtTo.Text = Request.QueryString("DateTo")
                    End If
                End If

                ' Takes the initial page size from the dropdown's default selection before the
                ' first bind.
                dgItems.PageSize = cboPageSize.SelectedValue

                BindGrid()

                ' Permissions are applied only on the first request; later postbacks do not call
                ' Secure.
                Secure()
            End If
        End Sub

#End Region

    End Class
End Namespace
