' Lists roles, shows the tasks granted to the selected role, and lets permitted users delete roles
' or revoke tasks from a role. Each action first checks a Security permission, then runs SQL
' through Helper, writes a system log entry, and reports failures in lblErrorMsg inside divError.
' lblRoleID carries the selected role's ID between postbacks, and BindPermissions and Revoke both
' read it, so it must be set before either runs. Page_Load creates objHelp, and ASP.NET runs it
' before any click or grid event, so every handler can rely on objHelp.
Imports System.Web.UI.WebControls

Public Class Roles
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Created afresh in each Page_Load and used for every query, update and log entry on the page.
    ''' </summary>
    Private objHelp As Helper
    ''' <summary>
    ''' Taken from REMOTE_USER on every request and recorded with each log entry and in the alert
    ''' mail.
    ''' </summary>
    Private UserName As String
    ''' <summary>
    ''' Holds the group name of the previous permission row while dgPermissions binds, so repeats
    ''' can be blanked. It starts as Nothing on each request.
    ''' </summary>
    Private sLastGroup As String

    Protected WithEvents cmdDelete As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
    Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
    Protected WithEvents dgPermissions As System.Web.UI.WebControls.DataGrid
    Protected WithEvents cmdRevoke As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblRoleID As System.Web.UI.WebControls.Label
    Protected WithEvents tblAction As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents trNew As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trDel As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents tblPermission As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要使用代码编辑器修改此方法；
        '使用 Web 窗体设计器修改此方法。
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Rebinds the role grid from all rows of Roles, sorted by name. On failure it logs the message
    ''' and stack trace, and appends the message to the error label so earlier errors stay visible.
    ''' </summary>
    Private Sub BindGrid()
        Dim SQL As String

        Try
            SQL = "SELECT * FROM Roles ORDER BY RoleName"

            dgItems.DataSource = objHelp.GetDataSet(SQL)
            dgItems.DataBind()
        Catch ex As Exception
            Const cTitle As String = "读取职务清单失败。"
            Dim sMsg As String = cTitle & vbCrLf & vbCrLf
            sMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Loads the tasks granted to the role in lblRoleID. Sorting by group keeps the rows of one
    ''' group together, which dgPermissions_ItemDataBound needs. When lblRoleID is 0 the grid binds
    ''' with no rows.
    ''' </summary>
    Private Sub BindPermissions()
        Dim SQL As String

        Try
            SQL = "SELECT Tasks.TaskID, TaskName, GroupName "
            SQL &= "FROM Tasks INNER JOIN "
            SQL &= "TaskGroups ON Tasks.GroupID = TaskGroups.GroupID INNER JOIN "
            SQL &= "Permissions ON Tasks.TaskID = Permissions.TaskID "
            SQL &= "WHERE RoleID = " & CInt(lblRoleID.Text)
            SQL &= " ORDER BY TaskGroups.GroupID, Tasks.TaskID"

            dgPermissions.DataSource = objHelp.GetDataSet(SQL)
            dgPermissions.DataBind()
        Catch ex As Exception
            Const cTitle As String = "读取权限清单失败。"
            Dim sMsg As String = cTitle & vbCrLf & vbCrLf
            sMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' When permission is refused, the delete row and the checkbox column are hidden, and the
    ''' action table is re-evaluated in case the new-role row is also hidden.
    ''' </summary>
    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Dim o As New Security

        If o.GetPermission(Task.RoleDelete) Then
            DeleteClick()
        Else
            lblErrorMsg.Text = "删除职务被拒绝"
            divError.Visible = True
            trDel.Visible = False
            dgItems.Columns(0).Visible = trDel.Visible
            ToggleActionTable()

            Dim sMsg As String = "删除职务被拒绝。"
            objHelp.AddSysLog(sMsg, SysLogCategory.Security, UserName)
        End If
    End Sub

    ''' <summary>
    ''' Refusal hides the whole permission action area and its checkbox column, so no further revoke
    ''' can be attempted from this view.
    ''' </summary>
    Private Sub cmdRevoke_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRevoke.Click
        Dim o As New Security

        If o.GetPermission(Task.RolePermissionChange) Then
            RevokeClick()
        Else
            lblErrorMsg.Text = "解除权限被拒绝"
            divError.Visible = True
            tblPermission.Visible = False
            dgPermissions.Columns(0).Visible = tblPermission.Visible

            Dim sMsg As String = "解除权限被拒绝。"
            objHelp.AddSysLog(sMsg, SysLogCategory.Security, UserName)
        End If
    End Sub

    ''' <summary>
    ''' ID is a comma-separated list of role IDs, such as "3,7". If an exception occurs, the
    ''' function ends without a Return and yields False, so DeleteClick logs the attempt as an
    ''' Error.
    ''' </summary>
    Private Function Delete(ByVal ID As String, ByRef ErrMsg As String) As Boolean
        Dim SQL As String

        Try
            SQL = "DELETE FROM Roles WHERE RoleID IN (" & ID & ")"

            Return objHelp.Execute(SQL)
        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Collects the checked rows, deletes them in one statement, logs the outcome with the deleted
    ''' names, then rebinds both grids.
    ''' </summary>
    Private Sub DeleteClick()
        Dim cb As CheckBox
        Dim dgi As DataGridItem
        Dim hl As LinkButton
        Dim sMsg As String
        Dim iID As Integer
        Dim sID As String
        Dim sName As String
        Dim sErrMsg As String = ""
        Dim SysLogCategory As SysLogCategory

        lblErrorMsg.Text = ""
        divError.Visible = False

        ' The checkbox is the second control in cell 0, and the role name is the LinkButton in
        ' cell 2. The role ID comes from DataKeys by row index, not from the cells.
        For Each dgi In dgItems.Items
            cb = dgi.Cells(0).Controls(1)
            hl = dgi.Cells(2).Controls(0)
            iID = dgItems.DataKeys(dgi.ItemIndex)
            If cb.Checked Then
                sID &= iID & ","
                sName &= hl.Text & vbCrLf
            End If
        Next

        ' sID starts as Nothing, and VB treats Nothing as equal to "", so nothing happens when no
        ' box is checked. The trailing comma is then trimmed, turning "3,7," into "3,7".
        If sID <> "" Then
            sID = sID.Substring(0, sID.Length - 1)

            sMsg = "删除以下职务 "
            If Delete(sID, sErrMsg) Then
                sMsg &= "成功。"
                SysLogCategory = SysLogCategory.Modification
            Else
                sMsg &= "失败。"
                SysLogCategory = SysLogCategory.Error
            End If
            sMsg &= vbCrLf & vbCrLf
            sMsg &= sName
            sMsg &= vbCrLf & vbCrLf
            If sErrMsg <> "" Then sMsg &= sErrMsg
            objHelp.AddSysLog(sMsg, SysLogCategory, UserName)

            BindGrid()
            ' Keeps the selection inside the shrunken grid. With 5 roles and row 4 selected,
            ' deleting two leaves 3 rows, so the selection becomes 2. If every role is deleted,
            ' the selection becomes -1 and lblRoleID is set to 0.
            If dgItems.SelectedIndex > dgItems.Items.Count - 1 Then dgItems.SelectedIndex = dgItems.Items.Count - 1
            If dgItems.SelectedIndex < 0 Then
                lblRoleID.Text = 0
            Else
                lblRoleID.Text = dgItems.DataKeys(dgItems.SelectedIndex)
            End If
            BindPermissions()
        End If
    End Sub

    ''' <summary>
    ''' Any command raised from a role row selects that row, then loads its permissions. The revoke
    ''' controls are shown only to users who may change role permissions.
    ''' </summary>
    Private Sub dgItems_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgItems.ItemCommand
        lblErrorMsg.Text = ""
        divError.Visible = False
        dgItems.SelectedIndex = e.Item.ItemIndex
        lblRoleID.Text = dgItems.DataKeys(e.Item.ItemIndex)
        BindPermissions()

        Dim o As New Security
        tblPermission.Visible = o.GetPermission(Task.RolePermissionChange)
        dgPermissions.Columns(0).Visible = tblPermission.Visible
    End Sub

    Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
        ' Header and footer items have an ItemIndex of -1, so only data rows receive the
        ' client-side handlers.
        If e.Item.ItemIndex >= 0 Then
            Dim cb As CheckBox
            Dim hl As HyperLink

            hl = e.Item.Cells(1).Controls(1)
            cb = e.Item.Cells(0).Controls(1)
            cb.Attributes.Add("onclick", "setTDColor(this)")
            hl.Attributes.Add("title", "职务成員")
        End If
    End Sub

    Private Sub dgPermissions_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgPermissions.ItemDataBound
        If e.Item.ItemIndex >= 0 Then
            Dim cb As CheckBox

            cb = e.Item.Cells(0).Controls(1)
            cb.Attributes.Add("onclick", "setTDColor(this)")

            ' Shows each group name only on its first row. For groups A, A, B the cells read A,
            ' blank, B. sLastGroup keeps the real name, because the cell now holds "&nbsp;".
            If e.Item.Cells(1).Text = sLastGroup Then
                e.Item.Cells(1).Text = "&nbsp;"
            Else
                sLastGroup = e.Item.Cells(1).Text
            End If
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.objHelp = New Helper
        Me.UserName = Request.ServerVariables("REMOTE_USER")

        ' Permissions are checked and the UI is trimmed only on the first request. On a postback,
        ' the grid is rebound only when the client has ticked chkReload. The box is cleared so the
        ' next postback does not reload again.
        If Not Page.IsPostBack Then
            Secure()

            BindGrid()

            tblPermission.Visible = False
        Else
            If chkReload.Checked Then
                chkReload.Checked = False
                BindGrid()
                If dgItems.SelectedIndex >= 0 Then BindPermissions()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes only the listed tasks for the role in lblRoleID. As with Delete, an exception makes
    ''' the function return False.
    ''' </summary>
    Private Function Revoke(ByVal TaskID As String, ByRef ErrMsg As String) As Boolean
        Dim SQL As String

        Try
            SQL = "DELETE FROM Permissions WHERE RoleID = " & CInt(lblRoleID.Text) & " AND TaskID IN (" & TaskID & ")"

            Return objHelp.Execute(SQL)
        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    Private Sub RevokeClick()
        Dim cb As CheckBox
        Dim dgi As DataGridItem
        Dim sMsg As String
        Dim iID As Integer
        Dim sID As String
        Dim sName As String
        Dim sErrMsg As String = ""
        Dim SysLogCategory As SysLogCategory
        Dim hl As LinkButton

        ' Taken before the loop so the role name is available for the log message. This step
        ' expects a role row to be selected.
        hl = dgItems.Items(dgItems.SelectedIndex).Cells(2).Controls(0)

        lblErrorMsg.Text = ""
        divError.Visible = False

        For Each dgi In dgPermissions.Items
            cb = dgi.Cells(0).Controls(1)
            iID = dgPermissions.DataKeys(dgi.ItemIndex)
            If cb.Checked Then
                sID &= iID & ","
                ' The third cell's text names the task in the log message and the alert mail.
                sName &= dgi.Cells(2).Text & vbCrLf
            End If
        Next

        If sID <> "" Then
            sID = sID.Substring(0, sID.Length - 1)

            sMsg = "解除职务 '" & hl.Text & "' 权限"
            If Revoke(sID, sErrMsg) Then
                sMsg &= "成功。"
                SysLogCategory = SysLogCategory.Modification

                ' The permission grid is rebound only after a successful revoke, so after a
                ' failure the checked rows stay as they were.
                BindPermissions()
            Else
                sMsg &= "失败。"
                SysLogCategory = SysLogCategory.Error
            End If
            sMsg &= vbCrLf & vbCrLf
            sMsg &= sName
            sMsg &= vbCrLf & vbCrLf
            If sErrMsg <> "" Then sMsg &= sErrMsg
            objHelp.AddSysLog(sMsg, SysLogCategory, UserName)

            ' The alert is sent only after a success.
            If SysLogCategory = SysLogCategory.Modification Then SendMail(sName)
        End If
    End Sub

    ''' <summary>
    ''' Redirects expired sessions and users without the config-edit permission. Otherwise it shows
    ''' or hides the add, delete and revoke controls according to each permission.
    ''' </summary>
    Private Sub Secure()
        Dim o As Security

        Try
            o = New Security
            If o.IsExpired Then
                Response.Redirect("../expired.aspx")
            ElseIf Not o.GetPermission(Task.ConfigEdit) Then
                Response.Redirect("../default.aspx")
            Else
                trNew.Visible = o.GetPermission(Task.RoleAdd)
                trDel.Visible = o.GetPermission(Task.RoleDelete)
                dgItems.Columns(0).Visible = trDel.Visible

                tblPermission.Visible = o.GetPermission(Task.RolePermissionChange)
                dgPermissions.Columns(0).Visible = tblPermission.Visible

                ToggleActionTable()
            End If
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
            Response.Redirect("../default.aspx")
        End Try
    End Sub

    ''' <summary>
    ''' Sends a mail only when the SendEmailAlertIfPermissionChanged setting converts to True. Any
    ''' error replaces the error label text rather than appending to it.
    ''' </summary>
    Private Sub SendMail(ByVal sName As String)
        Dim o As EmailAgent
        Dim hl As LinkButton

        Try
            hl = dgItems.Items(dgItems.SelectedIndex).Cells(2).Controls(0)
            If CBool(objHelp.GetDefaultValue(Config.SendEmailAlertIfPermissionChanged)) Then
                o = New EmailAgent

                o.Subject = "解除职务权限"
                o.AddText("<p>用戶""" & Me.UserName & """解除以下职务权限")
                o.AddText(hl.Text & "</p>")
                ' sName holds one task per line, and the line breaks are turned into <br> for the
                ' HTML body.
                o.AddText(sName.Replace(vbCrLf, "<br>"))

                o.Send()

                o = Nothing
            End If
        Catch ex As Exception
            lblErrorMsg.Text = ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Hides the whole action table when neither the add row nor the delete row is visible.
    ''' </summary>
    Private Sub ToggleActionTable()
        tblAction.Visible = trDel.Visible Or trNew.Visible
    End Sub
End Class
