' Lists the tasks not yet granted to one role, named by a numeric RoleID in the query string, and
' grants the ones the user ticks. Page_Load copies the ID into lblRoleID, which keeps it across
' postbacks, then fills the page through BindRole and BindTasks once the permission check passes.
' On save, each ticked row goes to Grant as its own insert, and the results are gathered into one
' system log entry and an optional alert mail. The permission check runs again on the click.
Imports System.Web.UI.WebControls

Public Class RoleAddTasks
    Inherits System.Web.UI.Page

    Protected WithEvents lblRole As System.Web.UI.WebControls.Label
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
    Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
    Protected WithEvents lblRoleID As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox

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
    ''' Both are set in Page_Load at the start of every request, before any other handler uses them;
    ''' UserName is stamped on each log entry.
    ''' </summary>
    Private objHelp As Helper
    Private UserName As String

    Private Sub BindRole()
        Dim ds As DataSet
        Dim sSQL As String

        Try
            sSQL = "SELECT RoleName FROM Roles WHERE RoleID = " & _
                    lblRoleID.Text

            ds = objHelp.GetDataSet(sSQL)

            With ds.Tables(0)
                If .Rows.Count > 0 Then
                    ' If no role has this ID, lblRole keeps its markup text, and that text then
                    ' appears in the log entries and the mail.
                    lblRole.Text = .Rows(0).Item(0)
                End If
            End With
        Catch oExcept As Exception
            Dim ErrMsg As String

            ErrMsg = "读取职务清单失败。"
            ErrMsg += ControlChars.NewLine & ControlChars.NewLine
            ErrMsg += oExcept.Message & ControlChars.NewLine & _
                      ControlChars.NewLine & oExcept.StackTrace

            objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text += oExcept.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub BindTasks()
        Dim sSQL As String

        Try
            sSQL = "SELECT Tasks.TaskID, TaskName, GroupName "
            sSQL += "FROM Tasks INNER JOIN "
            sSQL += "TaskGroups ON Tasks.GroupID = TaskGroups.GroupID LEFT OUTER JOIN "
            ' The role filter sits in the join condition, not in WHERE; together with the IS NULL
            ' test it keeps exactly the tasks with no Permissions row for this role. In WHERE it
            ' would reject every unmatched row, and the grid would be empty.
            sSQL += "Permissions ON Tasks.TaskID = Permissions.TaskID AND RoleID = " & _
                    lblRoleID.Text
            sSQL += " WHERE Permissions.TaskID Is NULL "
            ' Ordering by group first keeps each group's rows together, which the group-name
            ' blanking in dgItems_ItemDataBound depends on.
            sSQL += "ORDER BY TaskGroups.GroupID, Tasks.TaskID"

            dgItems.DataSource = objHelp.GetDataSet(sSQL)
            dgItems.DataBind()
        Catch oExcept As Exception
            Dim ErrMsg As String

            ErrMsg = "读取权限清单失败。"
            ErrMsg += ControlChars.NewLine & ControlChars.NewLine
            ErrMsg += oExcept.Message & ControlChars.NewLine & _
                      ControlChars.NewLine & oExcept.StackTrace

            objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text += oExcept.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        If Secure() Then
            Save()
        Else
            cmdSave.Visible = False
            dgItems.Visible = False

            lblErrorMsg.Text = "授权被拒绝"
            divError.Visible = True

            Dim ErrMsg As String

            ErrMsg = "授权予职务'" & lblRole.Text & "' 被拒绝。"

            objHelp.AddSysLog(ErrMsg, SysLogCategory.Security, UserName)
        End If
    End Sub

    Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
        ' A Static local keeps its value between calls on the same page object, so it holds the
        ' previous row's group name during one bind.
        Static GroupName As String

        ' Header and footer items have an ItemIndex of -1 and are skipped.
        If e.Item.ItemIndex >= 0 Then
            Dim oCheckBox As CheckBox

            ' The checkbox is the second control of the first cell; Save reads it at the same
            ' position, so both must change together.
            oCheckBox = e.Item.Cells(0).Controls(1)
            oCheckBox.Attributes.Add("onclick", "setTDColor(this)")

            ' Only the first row of each group shows its name. For groups A, A, B the cells read
            ' A, blank, B.
            If e.Item.Cells(1).Text = GroupName Then
                e.Item.Cells(1).Text = "&nbsp;"
            Else
                GroupName = e.Item.Cells(1).Text
            End If

        End If
    End Sub

    Private Function Grant(ByVal TaskID As String, _
                           ByRef ErrMsg As String) As Boolean
        Dim sSQL As String

        Try
            sSQL = "INSERT INTO Permissions (RoleID, TaskID) "
            sSQL += "VALUES (" & lblRoleID.Text & ", " & TaskID & ")"
            ' On an exception no value is assigned, so Grant returns False; the message and stack
            ' trace are appended to the caller's ErrMsg, which builds up across all rows of one
            ' save.
            Grant = objHelp.Execute(sSQL)
        Catch oExcept As Exception
            ErrMsg += oExcept.Message & ControlChars.NewLine & _
                      ControlChars.NewLine & oExcept.StackTrace

            lblErrorMsg.Text += oExcept.Message
            divError.Visible = True
        End Try
    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        If Not Page.IsPostBack Then
            ' When this client script returns false, the browser does not submit the form.
            cmdSave.Attributes.Add("onclick", "return checkSelect()")

            If Not Request.QueryString("RoleID") Is Nothing Then
                ' Only a numeric RoleID is copied into lblRoleID, whose text is concatenated into
                ' every query on this page.
                If IsNumeric(Request.QueryString("RoleID")) Then
                    lblRoleID.Text = Request.QueryString("RoleID")

                    BindRole()
                End If
            End If

            If Secure() Then
                BindTasks()
            Else
                cmdSave.Visible = False

                lblErrorMsg.Text = "授权被拒绝"
                divError.Visible = True

                Dim ErrMsg As String

                ErrMsg = "授权予职务 '" & _
                         lblRole.Text & "' 被拒绝。"

                objHelp.AddSysLog(ErrMsg, SysLogCategory.Security, UserName)
            End If
        End If
    End Sub

    Private Sub Save()
        Dim ChkBox As CheckBox
        Dim ErrMsg, ModLog As String
        Dim dgItem As DataGridItem
        Dim sMail As String
        Dim TaskID As Integer
        Dim LogCategory As SysLogCategory
        Dim Failed As Boolean = False

        ModLog = "授权以下权限予职务 '" & lblRole.Text & "' " & _
                 ControlChars.NewLine & ControlChars.NewLine

        ErrMsg = ""
        sMail = ""
        ' Clearing the error label first makes the final chkClose test reflect only errors from
        ' this save.
        lblErrorMsg.Text = ""
        divError.Visible = False

        For Each dgItem In dgItems.Items
            ChkBox = dgItem.Cells(0).Controls(1)

            ' The task ID comes from the grid's data key for the row; cell 2 supplies the task
            ' name used in the log and the mail.
            TaskID = dgItems.DataKeys(dgItem.ItemIndex)
            If ChkBox.Checked Then
                ModLog += dgItem.Cells(2).Text & " --> "
                If Grant(TaskID, ErrMsg) Then
                    ModLog += "成功。"
                    sMail += dgItem.Cells(2).Text & "<br>"
                    ' Once Failed is set, later successes leave the category at Error. For results
                    ' success, fail, success, the entry is logged as Error.
                    If Not Failed Then LogCategory = SysLogCategory.Modification
                Else
                    ModLog += "失败。"
                    LogCategory = SysLogCategory.Error
                    Failed = True
                End If
                ModLog += ControlChars.NewLine
            End If
        Next

        If ErrMsg <> "" Then
            ModLog += ErrMsg
        End If

        ' The category is Error if any ticked task failed, otherwise Modification. With nothing
        ' ticked, it is the enum's zero value.
        objHelp.AddSysLog(ModLog, LogCategory, UserName)

        ' sMail holds the granted task names, one per HTML line. SendMail checks the config flag
        ' itself.
        If sMail <> "" Then SendMail(sMail)

        ' chkClose is ticked only when neither Grant nor SendMail wrote error text during this
        ' save.
        chkClose.Checked = (lblErrorMsg.Text = "")
    End Sub

    ''' <summary>
    ''' On an expired session the user is redirected instead of being checked; an exception leaves
    ''' the result False, which callers treat as a refusal.
    ''' </summary>
    Private Function Secure() As Boolean
        Try
            Dim Sec As New Security

            If Sec.IsExpired Then
                Response.Redirect("../expired.aspx")
                Exit Function
            End If

            Secure = Sec.GetPermission(Task.RolePermissionChange)
        Catch oExcept As Exception
            lblErrorMsg.Text += oExcept.Message
            divError.Visible = True
        End Try
    End Function

    Private Sub SendMail(ByVal sName As String)
        Try
            ' The alert is sent only when the configured value converts to True.
            If CType(objHelp.GetDefaultValue(Config.SendEmailAlertIfPermissionChanged), Boolean) Then
                Dim oEmail As New EmailAgent

                oEmail.Subject = "授权"
                oEmail.AddText("<p>用戶""" & UserName & """授权以下权限予职务")
                oEmail.AddText(lblRole.Text & "</p>")
                oEmail.AddText(sName)

                oEmail.Send()
                oEmail = Nothing
            End If
        Catch oExcept As Exception
            lblErrorMsg.Text = oExcept.Message
            divError.Visible = True
        End Try
    End Sub

End Class
