Imports System.Web.UI.WebControls

Namespace HelpDesk

''' <summary>
''' Shows one help-desk job from the database, with its header fields in labels and its activity log
''' and solutions in two grids, and lets permitted users delete the checked grid rows. Page_Load
''' creates the Helper and reads the caller's name. On the first request it copies a numeric JobID
''' from the query string into lblJobID, and every later query and delete in the page builds on that
''' label text. Edit links, delete buttons and checkbox columns are shown only when Secure reports
''' the ServiceCallEdit permission. The delete buttons recheck that permission, gather the checked
''' grid keys into a comma list, run the delete, rebind the grid on success and write an audit entry
''' through Helper.AddSysLog, while load or delete failures are logged and their messages appended
''' to lblErrorMsg inside divError.
''' </summary>
Public Class JobLog
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' When this box is posted back checked, Page_Load unchecks it and rebinds all three sections
    ''' of the page.
    ''' </summary>
    Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
    Protected WithEvents dgSolutions As System.Web.UI.WebControls.DataGrid
    Protected WithEvents dgActivities As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblSI As System.Web.UI.WebControls.Label
    Protected WithEvents lblSeverity As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Holds the current job ID across postbacks; it stays empty if the first request had no
    ''' numeric JobID, and every SQL statement here concatenates its text.
    ''' </summary>
    Protected WithEvents lblJobID As System.Web.UI.WebControls.Label
    Protected WithEvents lblOS As System.Web.UI.WebControls.Label
    Protected WithEvents lblSerialNo As System.Web.UI.WebControls.Label
    Protected WithEvents lblUserName As System.Web.UI.WebControls.Label
    Protected WithEvents lblSite As System.Web.UI.WebControls.Label
    Protected WithEvents lblDeptName As System.Web.UI.WebControls.Label
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents lnkClose As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lnkPrint As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lnkEdit As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblStatus As System.Web.UI.WebControls.Label
    Protected WithEvents lblMachineType As System.Web.UI.WebControls.Label
    Protected WithEvents lblComputerName As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblBIOSDate As System.Web.UI.WebControls.Label
    Protected WithEvents lblBIOSVersion As System.Web.UI.WebControls.Label
    Protected WithEvents lblPriority As System.Web.UI.WebControls.Label
    Protected WithEvents lblProblem As System.Web.UI.WebControls.Label
    Protected WithEvents lblContact As System.Web.UI.WebControls.Label
    Protected WithEvents lblContactPhone As System.Web.UI.WebControls.Label
    Protected WithEvents lblUserPhone As System.Web.UI.WebControls.Label
    Protected WithEvents lblMemory As System.Web.UI.WebControls.Label
    Protected WithEvents lblModel As System.Web.UI.WebControls.Label
    Protected WithEvents lnkAddActivity As System.Web.UI.WebControls.HyperLink
    Protected WithEvents cmdDeleteActivity As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkAddSolution As System.Web.UI.WebControls.HyperLink
    Protected WithEvents cmdDeleteSolution As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblDescription As System.Web.UI.WebControls.Label
    Protected WithEvents lblAddress As System.Web.UI.WebControls.Label
    Protected WithEvents lblRefNo As System.Web.UI.WebControls.Label
    Protected WithEvents lblResponsible As System.Web.UI.WebControls.Label
    Protected WithEvents lblUserNote As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Created anew in each Page_Load, so Page_Load must run before any bind, delete or log call
    ''' that uses it.
    ''' </summary>
    Private objHelp As Helper
    ''' <summary>
    ''' Taken from the REMOTE_USER server variable and recorded as the actor on every system-log
    ''' entry.
    ''' </summary>
    Private UserName As String

    ''' <summary>
    ''' Loads the single job row joined to its status, problem subcategory and SI names, and copies
    ''' each column into its label, HTML-encoded.
    ''' </summary>
    Private Sub BindJob()
        Try
            Dim strSQL As String
            strSQL = "SELECT Jobs.*, "
            strSQL &= "SubCatName, SIName, Status "
            strSQL &= "FROM Jobs INNER JOIN "
            strSQL &= "JobStatuses ON Jobs.StatusID = JobStatuses.StatusID INNER JOIN "
            strSQL &= "ProblemSubCats ON Jobs.ProblemSubCatID = ProblemSubCats.SubCatID INNER JOIN "
            strSQL &= "SI ON Jobs.SID = SI.SID "
            ' Only Page_Load sets this label, and only after IsNumeric accepted the query-string
            ' value.
            strSQL &= "WHERE JobID = " & lblJobID.Text

            'fillin row
            With objHelp.GetDataSet(strSQL).Tables(0).Rows(0)
                ' Rows(0) throws when no job matches, sending control to the Catch; these first
                ' nine columns use CStr with no null check, so a DBNull in any of them also ends
                ' there and leaves the later labels unfilled.
                lblComputerName.Text = Server.HtmlEncode(CStr(.Item("ComputerName")))
                lblMachineType.Text = Server.HtmlEncode(CStr(.Item("MachineType")))
                lblOS.Text = Server.HtmlEncode(CStr(.Item("OS")))
                lblMemory.Text = Server.HtmlEncode(CStr(.Item("Memory")))
                lblStatus.Text = Server.HtmlEncode(CStr(.Item("Status")))
                lblSeverity.Text = Server.HtmlEncode(CStr(.Item("Severity")))
                lblPriority.Text = Server.HtmlEncode(CStr(.Item("Priority")))
                lblSI.Text = Server.HtmlEncode(CStr(.Item("SIName")))
                lblProblem.Text = Server.HtmlEncode(CStr(.Item("SubCatName")))
                ' Encoding runs before carriage returns become <br>, so the inserted tags survive
                ' while user text stays escaped; "a<b" CR LF "c" renders as "a&lt;b<br>" LF "c".
                If Not .IsNull("Symptom") Then lblDescription.Text = Server.HtmlEncode(Convert.ToString(.Item("Symptom"))).Replace(Chr(13), "<br>")
                ' Optional columns are tested with IsNull first; a null leaves the label with
                ' whatever text the markup gave it.
                If Not .IsNull("Contact") Then lblContact.Text = Server.HtmlEncode(CStr(.Item("Contact")))
                If Not .IsNull("ContactPhone") Then lblContactPhone.Text = Server.HtmlEncode(CStr(.Item("ContactPhone")))
                If Not .IsNull("UserName") Then lblUserName.Text = Server.HtmlEncode(CStr(.Item("UserName")))
                If Not .IsNull("UserPhone") Then lblUserPhone.Text = Server.HtmlEncode(CStr(.Item("UserPhone")))
                If Not .IsNull("Department") Then lblDeptName.Text = Server.HtmlEncode(CStr(.Item("Department")))
                If Not .IsNull("Site") Then lblSite.Text = Server.HtmlEncode(CStr(.Item("Site")))
                If Not .IsNull("Model") Then lblModel.Text = Server.HtmlEncode(CStr(.Item("Model")))
                If Not .IsNull("SerialNo") Then lblSerialNo.Text = Server.HtmlEncode(CStr(.Item("SerialNo")))
                If Not .IsNull("BiosDate") Then lblBIOSDate.Text = Server.HtmlEncode(CStr(.Item("BiosDate")))
                If Not .IsNull("BiosVersion") Then lblBIOSVersion.Text = Server.HtmlEncode(CStr(.Item("BiosVersion")))
                If Not .IsNull("Address") Then lblAddress.Text = Server.HtmlEncode(CStr(.Item("Address")))
                If Not .IsNull("RefNo") Then lblRefNo.Text = Server.HtmlEncode(CStr(.Item("RefNo")))
                If Not .IsNull("Responsible") Then lblResponsible.Text = Server.HtmlEncode(CStr(.Item("Responsible")))
            End With
        Catch ex As Exception
            ' The log entry gets a fixed message plus the exception message and stack trace, while
            ' the user sees only the message.
            Dim strErrMsg As String = "读取服务记录失败。"
            strErrMsg &= vbCrLf & vbCrLf
            strErrMsg = strErrMsg & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)

            ' Appends rather than replaces, so when several binds fail on one request all their
            ' messages show; Page_Load clears the label on each postback.
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Loads every JobLog row for the job with its status name; with no ORDER BY, row order is
    ''' whatever the database returns.
    ''' </summary>
    Private Sub BindLog()
        Try
            Dim strSQL As String
            strSQL = "SELECT JobLog.*, Status "
            strSQL &= "FROM JobLog INNER JOIN "
            strSQL &= "JobStatuses ON JobLog.StatusID = JobStatuses.StatusID "
            strSQL &= "WHERE JobID = " & lblJobID.Text

            'fillin rows
            dgActivities.DataSource = objHelp.GetDataSet(strSQL)
            ' DataBind raises dgActivities_ItemDataBound once per item, which wires each row's
            ' checkbox script.
            dgActivities.DataBind()
        Catch ex As Exception
            Dim strErrMsg As String = "读取服务记录失败。"
            strErrMsg &= vbCrLf & vbCrLf
            strErrMsg = strErrMsg & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Loads the job's solutions with their subcategory names, sorted by that name.
    ''' </summary>
    Private Sub BindSolution()
        Try
            Dim strSQL As String
            strSQL = "SELECT JobSolutions.*, SubCatName "
            strSQL &= "FROM JobSolutions INNER JOIN "
            strSQL &= "SolutionSubCats ON JobSolutions.SubCatID = SolutionSubCats.SubCatID "
            strSQL &= "WHERE JobID = " & lblJobID.Text
            strSQL &= " ORDER BY SubCatName"

            'fillin rows
            dgSolutions.DataSource = objHelp.GetDataSet(strSQL)
            dgSolutions.DataBind()
        Catch ex As Exception
            Dim strErrMsg As String = "读取解决方案失败。"
            strErrMsg &= vbCrLf & vbCrLf
            strErrMsg = strErrMsg & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Rechecks ServiceCallEdit on the server whatever the first load showed; on denial it deletes
    ''' nothing, hides the checkbox column and writes a Security log entry.
    ''' </summary>
    Private Sub cmdDeleteActivity_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeleteActivity.Click
        'security
        Dim objSecurity As New Security
        If objSecurity.GetPermission(Task.ServiceCallEdit) Then
            DeleteLogClick()
        Else
            lblErrorMsg.Text = "删除服务记录被拒绝"
            divError.Visible = True
            dgActivities.Columns(0).Visible = False

            Dim strErrMsg As String = "删除服务记录被拒绝。"
            objHelp.AddSysLog(strErrMsg, SysLogCategory.Security, UserName)
        End If
    End Sub

    ''' <summary>
    ''' Same permission gate as the activity delete, applied to the solutions grid.
    ''' </summary>
    Private Sub cmdDeleteSolution_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeleteSolution.Click
        'security
        Dim objSecurity As New Security
        If objSecurity.GetPermission(Task.ServiceCallEdit) Then
            DeleteSolutionClick()
        Else
            lblErrorMsg.Text = "删除解决方案被拒绝"
            divError.Visible = True
            dgSolutions.Columns(0).Visible = False

            Dim strErrMsg As String = "删除解决方案被拒绝。"
            objHelp.AddSysLog(strErrMsg, SysLogCategory.Security, UserName)
        End If
    End Sub

    ''' <summary>
    ''' Collects the keys and link texts of checked activity rows, deletes them in one statement,
    ''' and records the outcome with the deleted names.
    ''' </summary>
    Private Sub DeleteLogClick()
        Dim strErrMsg As String = ""
        lblErrorMsg.Text = ""
        divError.Visible = False

        'validation
        Dim strID As String
        Dim strNames As String
        Dim nID As Integer
        Dim chkDelete As CheckBox
        Dim dgItem As DataGridItem
        Dim lnkLog As HyperLink
        For Each dgItem In dgActivities.Items
            ' Expects the checkbox as the second control of cell 0 and the hyperlink as the first
            ' control of cell 1; changing the grid template's layout breaks these casts.
            chkDelete = dgItem.Cells(0).Controls(1)
            lnkLog = dgItem.Cells(1).Controls(0)
            ' DataKeys indexed by ItemIndex yields the row's key, which DeleteLog uses as a LogID.
            nID = dgActivities.DataKeys(dgItem.ItemIndex)
            If chkDelete.Checked = True Then
                ' strID starts as Nothing, which &= treats as empty; with rows keyed 5 and 9
                ' checked, strID becomes "5,9," and strNames holds two lines.
                strID &= nID & ","
                strNames &= lnkLog.Text & vbCrLf
            End If
        Next

        'delete 
        If strID <> "" Then
            Dim strSubject As String
            Dim nLogType As SysLogCategory

            ' Drops the trailing comma, turning "5,9," into "5,9" for the IN list.
            strID = strID.Substring(0, strID.Length - 1)
            strSubject = "删除以下服务记录"
            If DeleteLog(strID, strErrMsg) Then
                strSubject &= "成功"
                nLogType = SysLogCategory.Modification

                ' Rebinds only after a successful delete; on failure the grid keeps the rows it
                ' already had.
                BindLog()
            Else
                strSubject &= "失败。"
                nLogType = SysLogCategory.Error
            End If
            ' The audit text is the subject with its outcome, the deleted names, then any error
            ' detail gathered by DeleteLog.
            strSubject &= vbCrLf & vbCrLf & strNames & vbCrLf & vbCrLf
            If strErrMsg <> "" Then strSubject &= strErrMsg

            objHelp.AddSysLog(strSubject, nLogType, UserName)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors DeleteLogClick for the solutions grid, taking each name from cell 1's plain text
    ''' instead of a hyperlink.
    ''' </summary>
    Private Sub DeleteSolutionClick()
        Dim strErrMsg As String = ""
        lblErrorMsg.Text = ""
        divError.Visible = False

        'validation
        Dim strID As String
        Dim strNames As String
        Dim nID As Integer
        Dim chkDelete As CheckBox
        Dim dgItem As DataGridItem
        For Each dgItem In dgSolutions.Items
            chkDelete = dgItem.Cells(0).Controls(1)
            ' These keys are passed to DeleteSolution, which matches them against SubCatID.
            nID = dgSolutions.DataKeys(dgItem.ItemIndex)
            If chkDelete.Checked = True Then
                strID &= nID & ","
                strNames &= dgItem.Cells(1).Text & vbCrLf
            End If
        Next

        'delete 
        If strID <> "" Then
            Dim strSubject As String
            Dim nLogType As SysLogCategory

            strID = strID.Substring(0, strID.Length - 1)
            strSubject = "删除以下解决方案"
            ' On success only, the grid is rebound so removed solutions disappear.
            If DeleteSolution(strID, strErrMsg) Then
                strSubject &= "成功"
                nLogType = SysLogCategory.Modification

                BindSolution()
            Else
                strSubject &= "失败"
                nLogType = SysLogCategory.Error
            End If
            strSubject &= vbCrLf & vbCrLf & strNames & vbCrLf & vbCrLf
            If strErrMsg <> "" Then strSubject &= strErrMsg

            objHelp.AddSysLog(strSubject, nLogType, UserName)
        End If
    End Sub

    ''' <summary>
    ''' Deletes every listed LogID in one statement and returns Helper.Execute's result; on an
    ''' exception no Return runs, so VB yields False after adding the error to ErrMsg and showing
    ''' it.
    ''' </summary>
    Private Function DeleteLog(ByVal nID As String, ByRef ErrMsg As String) As Boolean
        Try
            Dim strSQL As String
            strSQL = "DELETE FROM JobLog WHERE LogID IN (" + nID + ")"
            Return objHelp.Execute(strSQL)
        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Catches and reports errors the same way as DeleteLog, which also makes the result False on
    ''' an exception.
    ''' </summary>
    Private Function DeleteSolution(ByVal nID As String, ByRef ErrMsg As String) As Boolean
        Try
            Dim strSQL As String
            ' Scoped to the current job, so each listed key removes all of this job's solution
            ' rows in that subcategory.
            strSQL = "DELETE FROM JobSolutions WHERE JobID = " & lblJobID.Text _
                        & " AND SubCatID IN (" + nID + ")"
            Return objHelp.Execute(strSQL)
        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    Private Sub dgActivities_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgActivities.ItemDataBound
        ' Header and footer items have ItemIndex -1, so only data rows get the script.
        If e.Item.ItemIndex >= 0 Then
            Dim chkDelete As CheckBox
            chkDelete = e.Item.Cells(0).Controls(1)
            ' The second argument names the selection group, so activity and solution checkboxes
            ' are handled as separate groups by the client script.
            chkDelete.Attributes.Add("onclick", "setTDColor(this, 'selectAllLog')")
        End If
    End Sub

    Private Sub dgSolutions_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgSolutions.ItemDataBound
        If e.Item.ItemIndex >= 0 Then
            Dim chkDelete As CheckBox
            chkDelete = e.Item.Cells(0).Controls(1)
            ' Uses the 'selectAllSolutions' group so these checkboxes stay apart from the activity
            ' ones.
            chkDelete.Attributes.Add("onclick", "setTDColor(this, 'selectAllSolutions')")
        End If
    End Sub

    ''' <summary>
    ''' Handles two paths: postbacks clear old errors and may rebind, while the first load reads the
    ''' job ID, binds and sets what is visible.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        objHelp = New Helper
        ' Read before any branch so both the postback and first-load paths can log under this
        ' name.
        UserName = Request.ServerVariables("REMOTE_USER")

        ' On postback the grids are rebound only when chkReload was checked; otherwise they show
        ' their persisted rows.
        If Page.IsPostBack Then
            lblErrorMsg.Text = ""
            divError.Visible = False

            If chkReload.Checked Then
                chkReload.Checked = False

                BindJob()
                BindLog()
                BindSolution()
            End If
        Else
            'security
            cmdDeleteActivity.Attributes.Add("onclick", "return checkDelete('dgActivities');")
            ' Both delete buttons get a client onclick that returns checkDelete for their grid; a
            ' false result cancels the postback.
            cmdDeleteSolution.Attributes.Add("onclick", "return checkDelete('dgSolutions');")

            If Not Request.QueryString("JobID") Is Nothing Then
                ' A missing or non-numeric JobID leaves lblJobID empty and skips all binding.
                If IsNumeric(Request.QueryString("JobID")) Then
                    lblJobID.Text = Request.QueryString("JobID")
                    BindJob()
                    BindLog()
                    BindSolution()
                End If
            End If

            ' Secure is called once; its result is copied to the add, delete and checkbox-column
            ' controls, and it is set only on first load, so later requests rely on the persisted
            ' visibility.
            lnkEdit.Visible = Secure()
            lnkAddActivity.Visible = lnkEdit.Visible
            lnkAddSolution.Visible = lnkEdit.Visible
            cmdDeleteActivity.Visible = lnkEdit.Visible
            cmdDeleteSolution.Visible = lnkEdit.Visible

            dgActivities.Columns(0).Visible = lnkEdit.Visible
            dgSolutions.Columns(0).Visible = lnkEdit.Visible
        End If

    End Sub

    ''' <summary>
    ''' Returns the ServiceCallEdit permission; on an exception it shows the message and, with no
    ''' Return, yields False, which hides the edit controls.
    ''' </summary>
    Private Function Secure() As Boolean
        Try
            'security
            Dim objSecurity As New Security
            Return objSecurity.GetPermission(Task.ServiceCallEdit)
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

End Class

End Namespace
