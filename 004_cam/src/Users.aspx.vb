' Lists users in a data grid and lets a permitted user delete the checked rows, writing each
' outcome to the system log. Page_Load first creates the helper and reads the caller's name, then
' Secure either redirects the caller away or shows only the add and delete rows they are allowed
' to use. On the first request the password link column is set up and the grid is bound. On a
' postback the grid is rebound only when chkReload is checked. A delete click checks permission
' again, joins the checked row keys into a list, deletes those users, rebinds the grid and logs
' the result.
Imports System.Web
Imports System.Web.Mail
Imports cam.Helper
Imports System.Web.UI.WebControls

Public Class Users
    Inherits System.Web.UI.Page

    Protected WithEvents cmdDelete As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
    Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblSort As System.Web.UI.WebControls.Label
    Protected WithEvents tblAction As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents trNew As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trDel As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents dgRoles As System.Web.UI.WebControls.DataGrid
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Created on every Page_Load; all data access and logging goes through it, so it must be set
    ''' before any other method runs.
    ''' </summary>
    Private objHelp As Helper
    ''' <summary>
    ''' Taken from the REMOTE_USER server variable and recorded as the actor in every log entry.
    ''' </summary>
    Private UserName As String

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
    Private Sub BindGrid()
        Try
            ' The sort expression comes straight from lblSort.Text, so that label must hold a
            ' valid ORDER BY column; Status is 'expired' when Expired is 1 and NULL otherwise.
            Dim sSQL As String = "SELECT *, CASE Expired WHEN 1 THEN 'expired' END AS Status FROM Users ORDER BY " & lblSort.Text
            dgItems.DataSource = objHelp.GetDataSet(sSQL)
            dgItems.DataBind()
        Catch ex As Exception
            Dim ErrDesc As String
            ErrDesc = "读取用戶清单失败。"
            ErrDesc &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(ErrDesc, SysLogCategory.Error, UserName)
            ' Appends rather than replaces, so several failures in one request accumulate in the
            ' label.
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing if the query throws, because the return value is never assigned in the
    ''' Catch.
    ''' </summary>
    Public Function GetRolesDS(ByVal UserID As Integer) As DataSet
        Try
            Dim sSQL As String = "SELECT RoleName FROM RoleMembers rm INNER JOIN Roles r ON rm.RoleID = r.RoleID WHERE MemberID = " & UserID
            GetRolesDS = objHelp.GetDataSet(sSQL)
        Catch ex As Exception
            Dim ErrDesc As String
            ErrDesc = "读取职务成员清单失败。"
            ErrDesc &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(ErrDesc, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function


    Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Dim s As New Security
        ' Permission is checked again here, even though Secure already hides the delete row from
        ' users who lack it.
        If s.GetPermission(Task.UserDelete) Then
            DeleteClick()
        Else
            lblErrorMsg.Text = "删除用戶被拒绝"
            divError.Visible = True
            ' On denial, hides the delete row and the checkbox column, then recomputes whether the
            ' action table shows.
            trDel.Visible = False
            dgItems.Columns(0).Visible = False
            ToggleActionTable()
            Dim ErrDesc As String
            ErrDesc = "User attempts to 删除用戶被拒绝。"
            objHelp.AddSysLog(ErrDesc, SysLogCategory.Security, UserName)
        End If
    End Sub

    ''' <summary>
    ''' ID is a comma-separated key list; the result stays False when an exception occurs, and the
    ''' error text is appended to ErrMsg.
    ''' </summary>
    Private Function Delete(ByVal ID As String, ByRef ErrMsg As String) As Boolean
        Try
            Dim sSQL As String = "DELETE FROM Users WHERE UserID IN (" & ID & ")"
            Delete = objHelp.Execute(sSQL)
        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    Private Sub DeleteClick()
        Dim item As DataGridItem
        Dim cb As CheckBox
        Dim lnk As HyperLink
        Dim lID As Integer
        Dim ID As String
        Dim UserList As String
        Dim msg As String
        Dim ErrMsg As String = ""
        Dim LogType As SysLogCategory

        lblErrorMsg.Text = ""
        divError.Visible = False

        For Each item In dgItems.Items
            ' The checkbox is the second control in cell 0, and the link in cell 2 supplies the
            ' user name for the log.
            cb = item.Cells(0).Controls(1)
            lnk = item.Cells(2).Controls(0)
            lID = dgItems.DataKeys(item.ItemIndex)

            If cb.Checked Then
                ' For example, checked keys 3 and 7 build "3,7,", and the trailing comma is
                ' trimmed below to give "3,7".
                ID &= lID & ","
                UserList &= lnk.Text & vbCrLf
            End If
        Next

        ' ID starts as Nothing, which VB treats as equal to "", so when no rows are checked
        ' nothing is deleted or logged.
        If ID <> "" Then
            ID = ID.Substring(0, ID.Length - 1)

            ' Delete them.
            msg = "删除以下用戶"
            If Delete(ID, ErrMsg) Then
                msg &= "成功。"
                LogType = SysLogCategory.Modification
                ' The grid is rebound only on success, so deleted rows disappear from it.
                BindGrid()
            Else
                msg &= "失败。"
                LogType = SysLogCategory.Error
            End If

            msg &= vbCrLf & vbCrLf
            msg &= UserList
            msg &= vbCrLf & vbCrLf
            If ErrMsg <> "" Then
                msg &= ErrMsg
            End If
            objHelp.AddSysLog(msg, LogType, UserName)

        End If
    End Sub

    Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
        ' Header and footer items have negative indexes and lack these controls.
        If e.Item.ItemIndex >= 0 Then
            Dim cb As CheckBox
            Dim lnk As HyperLink
            lnk = e.Item.Cells(1).Controls(1)
            cb = e.Item.Cells(0).Controls(1)
            cb.Attributes.Add("onclick", "setTDColor(this)")
            lnk.ToolTip = "编辑用户"
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")
        Secure()

        If Page.IsPostBack Then
            ' Works as a one-shot flag: it is cleared and the grid is rebound; otherwise the grid
            ' keeps its view-state rows.
            If chkReload.Checked Then
                chkReload.Checked = False
                BindGrid()
            End If
        Else
            ' Column 7 must be a HyperLinkColumn or this cast fails; {0} is filled per row from
            ' that column's navigate field.
            Dim hl As HyperLinkColumn = dgItems.Columns(7)
            hl.DataNavigateUrlFormatString = "javascript:setPass('" & Request.ApplicationPath & "/security/setpass.aspx?id={0}')"
            BindGrid()
        End If
    End Sub

    Private Sub Secure()
        Try
            Dim s As New Security
            ' Expiry is checked before permission, so an expired user is sent to the expired page
            ' first.
            If s.IsExpired Then
                Response.Redirect("../expired.aspx")
            ElseIf Not s.GetPermission(Task.ConfigEdit) Then
                Response.Redirect("../default.aspx")
            Else
                trNew.Visible = s.GetPermission(Task.UserAdd)
                trDel.Visible = s.GetPermission(Task.UserDelete)
                dgItems.Columns(0).Visible = trDel.Visible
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
    Private Sub ToggleActionTable()
        ' The action table is hidden when neither the add row nor the delete row is visible.
        tblAction.Visible = trDel.Visible Or trNew.Visible
    End Sub

End Class
