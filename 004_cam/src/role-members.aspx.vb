' Shows the members of one role and lets a permitted user add or remove them. On the first request
' the role id comes from the query string and is kept in lblRoleID, which every later query reads.
' Secure decides whether the action buttons and the checkbox column are visible. Add Users rebinds
' the same grid to users outside the role, and Save inserts the checked users and then redirects
' back to member view. Delete removes the checked members and rebinds. Each change is written to
' the system log and may trigger an email.
Imports System.Web.UI.WebControls

Public Class RoleMembers
    Inherits System.Web.UI.Page
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
    Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
    Protected WithEvents cmdDelete As System.Web.UI.WebControls.Button
    Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblRoleID As System.Web.UI.WebControls.Label
    Protected WithEvents lblRoleName As System.Web.UI.WebControls.Label
    Protected WithEvents chkGoUserRole As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdAddUsers As System.Web.UI.WebControls.Button
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

    ''' <summary>
    ''' objHelp and UserName are set again at the start of every Page_Load, which runs before the
    ''' button handlers on a postback, so the handlers can use both.
    ''' </summary>
    Private objHelp As Helper
    Private UserName As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region "Private Methods"

    ''' <summary>
    ''' Inner join keeps only users with a RoleMembers row for this role. CInt on the label text
    ''' throws for a non-numeric id, and the catch logs it. The message is appended to lblErrorMsg,
    ''' not assigned, so earlier messages in the same request stay visible.
    ''' </summary>
    Private Sub BindGrid()
        Dim strSQL As String

        Try
            strSQL = "SELECT Users.UserID, DisplayName "
            strSQL &= "FROM Users INNER JOIN RoleMembers ON Users.UserID = RoleMembers.MemberID "
            strSQL &= "WHERE RoleMembers.RoleID = " & CStr(CInt(lblRoleID.Text))

            dgItems.DataSource = objHelp.GetDataSet(strSQL)
            dgItems.DataBind()
        Catch ex As Exception
            Dim strPrompt As String
            strPrompt = "读取职务 '" & lblRoleName.Text & "' 成員清单失败。"
            strPrompt &= vbCrLf & vbCrLf
            strPrompt &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(strPrompt, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' The RoleID test sits in the ON clause, so the left join only matches this role's rows, and
    ''' IS NULL keeps users with no such match. Moving the RoleID test into WHERE would make the two
    ''' conditions exclusive and return no rows.
    ''' </summary>
    Private Sub BindGrid4NewUsers()
        Dim strSQL As String

        Try
            strSQL = "SELECT Users.UserID, DisplayName "
            strSQL &= "FROM Users LEFT OUTER JOIN RoleMembers ON Users.UserID = RoleMembers.MemberID "
            strSQL &= "AND RoleMembers.RoleID = " & CStr(CInt(lblRoleID.Text))
            strSQL &= " WHERE RoleMembers.MemberID IS NULL "

            dgItems.DataSource = objHelp.GetDataSet(strSQL)
            dgItems.DataBind()
        Catch ex As Exception
            Dim strPrompt As String
            strPrompt = "读取用戶清单失败。"
            strPrompt &= vbCrLf & vbCrLf
            strPrompt &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(strPrompt, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' If no role has this id, lblRoleName keeps its previous text. The name feeds the log text and
    ''' emails.
    ''' </summary>
    Private Sub BindRole()
        Dim strSQL As String
        Dim ds As DataSet

        Try
            strSQL = "SELECT RoleName FROM Roles WHERE RoleID = " & CStr(CInt(lblRoleID.Text))
            ds = objHelp.GetDataSet(strSQL)
            With ds.Tables(0)
                If .Rows.Count > 0 Then
                    lblRoleName.Text = CStr(.Rows(0)(0))
                End If
            End With

        Catch ex As Exception
            Dim strPrompt As String
            strPrompt = "读取职务资料失败。"
            strPrompt &= vbCrLf & vbCrLf
            strPrompt &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(strPrompt, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Add mode binds non-members and leaves only Save visible. Without permission every action and
    ''' the checkbox column are hidden; unlike Delete and Save, this denial writes no log entry.
    ''' </summary>
    Private Sub cmdAddUsers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddUsers.Click
        Dim objSecure As New Security

        If objSecure.GetPermission(Task.RoleMemberChange) Then
            lblErrorMsg.Text = ""
            divError.Visible = False
            BindGrid4NewUsers()
            chkGoUserRole.Checked = True
            cmdDelete.Visible = False
            cmdAddUsers.Visible = False
            cmdSave.Visible = True
        Else
            lblErrorMsg.Text = "新增职务成员被拒绝"
            divError.Visible = True
            cmdAddUsers.Visible = False
            cmdDelete.Visible = False
            cmdSave.Visible = False
            dgItems.Columns(0).Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Permission is checked again at click time, independent of the visibility Secure set on first
    ''' load. A denial hides all actions and writes a Security log entry.
    ''' </summary>
    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Dim objSecure As New Security

        If objSecure.GetPermission(Task.RoleMemberChange) Then
            DeleteClick()
        Else
            lblErrorMsg.Text = "删除职务成员被拒绝"
            divError.Visible = True
            cmdAddUsers.Visible = False
            cmdDelete.Visible = False
            cmdSave.Visible = False
            dgItems.Columns(0).Visible = False
            Dim strPrompt As String
            strPrompt = "删除职务成员被拒绝。"
            objHelp.AddSysLog(strPrompt, SysLogCategory.Security, UserName)
        End If
    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Dim objSecure As New Security

        If objSecure.GetPermission(Task.RoleMemberChange) Then
            SaveClick()
        Else
            lblErrorMsg.Text = "新增职务成员被拒绝"
            divError.Visible = True
            cmdAddUsers.Visible = False
            cmdDelete.Visible = False
            cmdSave.Visible = False
            dgItems.Columns(0).Visible = False
            Dim strPrompt As String
            strPrompt = "新增职务成员被拒绝。"
            objHelp.AddSysLog(strPrompt, SysLogCategory.Security, UserName)
        End If
    End Sub

    ''' <summary>
    ''' Deletes every id in the comma-separated list with one statement, e.g. "3,7" gives MemberID
    ''' IN (3,7). On an exception, message and stack trace are appended to ErrMsg and, since no
    ''' Return runs, the function yields False.
    ''' </summary>
    Private Function Delete(ByVal UserID As String, _
    ByRef ErrMsg As String) As Boolean
        Dim strSQL As String

        Try
            strSQL = "DELETE FROM RoleMembers WHERE RoleID = "
            strSQL &= CStr(CInt(lblRoleID.Text))
            strSQL &= " AND MemberID IN (" & UserID & ")"

            Return objHelp.Execute(strSQL)
        Catch ex As Exception
            ErrMsg = ErrMsg & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Each row's id comes from DataKeys at its ItemIndex, and its display name from the second
    ''' cell. Controls(1) of the first cell must be the row's CheckBox or the cast throws.
    ''' </summary>
    Private Sub DeleteClick()
        Dim chk As CheckBox
        Dim dgi As DataGridItem
        Dim strUserID, strUserName, strPrompt, strErr As String
        Dim intUserID As Integer
        Dim sc As SysLogCategory

        strErr = ""
        lblErrorMsg.Text = ""
        divError.Visible = False

        For Each dgi In dgItems.Items
            chk = CType(dgi.Cells(0).Controls(1), CheckBox)
            intUserID = CInt(dgItems.DataKeys.Item(dgi.ItemIndex))
            If chk.Checked = True Then
                ' strUserID starts as Nothing; & treats that as an empty string, and Nothing <> ""
                ' is False, so with no row checked nothing is deleted or logged.
                strUserID &= intUserID & ","
                strUserName &= dgi.Cells(1).Text & vbCrLf
            End If
        Next

        If strUserID <> "" Then
            ' Drops the trailing comma: "3,7," becomes "3,7".
            strUserID = strUserID.Substring(0, strUserID.Length - 1)

            strPrompt = "解除以下用戶职务 '" & lblRoleName.Text & "' "
            If Delete(strUserID, strErr) Then
                strPrompt &= "成功。"
                sc = SysLogCategory.Modification
                ' Mail and rebind only follow a successful delete; the log entry is written either
                ' way, with the category chosen here.
                SendMail(strUserName, "解除")
                BindGrid()
            Else
                strPrompt &= "失败。"
                sc = SysLogCategory.Error
            End If
            strPrompt &= vbCrLf & vbCrLf
            strPrompt &= strUserName
            strPrompt &= vbCrLf & vbCrLf
            If strErr <> "" Then
                strPrompt &= strErr
            End If
            objHelp.AddSysLog(strPrompt, sc, UserName)
        End If

    End Sub

    ''' <summary>
    ''' Header and footer have ItemIndex -1, so only data rows get the client-side click handler.
    ''' </summary>
    Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
        Dim chk As CheckBox

        If e.Item.ItemIndex >= 0 Then
            chk = CType(e.Item.Cells(0).Controls(1), CheckBox)
            chk.Attributes.Add("onclick", "setTDColor(this)")
        End If
    End Sub

    ''' <summary>
    ''' On a postback the grid is only rebound when chkReload is checked, and clearing it makes that
    ''' a single reload. On the first request Secure runs before any data is loaded, and an id that
    ''' is missing or not numeric leaves the role and grid unbound.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        If Page.IsPostBack Then
            If chkReload.Checked Then
                chkReload.Checked = False
                BindGrid()
            End If
        Else
            Secure()
            cmdDelete.Attributes.Add("onclick", "return checkSelect()")
            cmdSave.Attributes.Add("onclick", "return checkSelect()")
            ' Overrides the visibility Secure just gave cmdSave, so Save only appears in add mode.
            cmdSave.Visible = False

            If Not Request.QueryString("id") Is Nothing Then
                If IsNumeric(Request.QueryString("id")) Then
                    lblRoleID.Text = Request.QueryString("id")
                    BindRole()
                    BindGrid()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inserts one membership per call; CInt on UserID throws for a non-numeric value, which is
    ''' caught, and the function then yields False.
    ''' </summary>
    Private Function Save(ByVal UserID As String, _
    ByRef ErrMsg As String) As Boolean
        Dim strSQL As String

        Try
            strSQL = "INSERT INTO RoleMembers (RoleID, MemberID) "
            strSQL &= "VALUES (" & CStr(CInt(lblRoleID.Text)) & ", " & CStr(CInt(UserID)) & ")"

            Return objHelp.Execute(strSQL)
        Catch ex As Exception
            ErrMsg = ErrMsg & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Users are inserted one at a time, so some can succeed while others fail. Any failure turns
    ''' the whole log entry into Error. Example: A succeeds, B fails gives lines "A --&gt; 成功。" and
    ''' "B --&gt; 失败。", category Error, and the mail lists only A.
    ''' </summary>
    Private Sub SaveClick()
        Dim chk As CheckBox
        Dim dgi As DataGridItem
        Dim strErr As String
        Dim strLog, strUserIDs As String
        Dim intUserID As Integer
        Dim sc As SysLogCategory

        strErr = ""
        strLog = "新增以下用戶职务 '" & lblRoleName.Text & "'" & vbCrLf
        sc = SysLogCategory.Modification
        lblErrorMsg.Text = ""
        divError.Visible = False

        For Each dgi In dgItems.Items
            chk = CType(dgi.Cells(0).Controls(1), CheckBox)
            intUserID = CInt(dgItems.DataKeys.Item(dgi.ItemIndex))
            If chk.Checked = True Then
                strLog &= dgi.Cells(1).Text & " --> "
                If Save(CStr(intUserID), strErr) Then
                    ' Despite its name, strUserIDs collects display names of successful inserts,
                    ' one per line, for the mail.
                    strUserIDs &= dgi.Cells(1).Text & vbCrLf
                    strLog &= "成功。"
                Else
                    strLog &= "失败。"
                    sc = SysLogCategory.Error
                End If
                strLog &= vbCrLf
            End If
        Next

        strLog &= vbCrLf
        If strErr <> "" Then
            strLog &= strErr
        End If
        objHelp.AddSysLog(strLog, sc, UserName)
        If strUserIDs <> "" Then
            SendMail(strUserIDs, "新增")
        End If

        ' The redirect ends the response and reloads the page by GET, so the first-request path
        ' runs again and the grid returns to member view.
        Response.Redirect("role-members.aspx?id=" & lblRoleID.Text)
    End Sub

    ''' <summary>
    ''' An expired session goes to the expired page. Otherwise the single permission result sets the
    ''' three buttons and the checkbox column together.
    ''' </summary>
    Private Sub Secure()
        Dim objSecure As Security

        Try
            objSecure = New Security
            If objSecure.IsExpired() Then
                Response.Redirect("../expired.aspx")
            Else
                cmdAddUsers.Visible = objSecure.GetPermission(Task.RoleMemberChange)
                cmdDelete.Visible = cmdAddUsers.Visible
                cmdSave.Visible = cmdAddUsers.Visible
                dgItems.Columns(0).Visible = cmdAddUsers.Visible
            End If
        Catch ex As System.Threading.ThreadAbortException
            ' Response.Redirect aborts the thread with ThreadAbortException; rethrowing it keeps
            ' the general catch below from turning the expired redirect into a redirect to the
            ' default page.
            Throw
        Catch ex As Exception
            lblErrorMsg.Text = lblErrorMsg.Text & ex.Message
            divError.Visible = True
            Response.Redirect("../default.aspx")
        End Try
    End Sub

    ''' <summary>
    ''' Sends only when the configured value converts to True. sName is a CRLF-separated list that
    ''' becomes HTML line breaks, and Action fills both the subject and the body. A failure replaces
    ''' the label text instead of appending to it.
    ''' </summary>
    Private Sub SendMail(ByVal sName As String, ByVal Action As String)
        Try
            If CBool(objHelp.GetDefaultValue(Config.SendEmailAlertIfRoleMemberChanged)) Then
                Dim email As New EmailAgent
                email.Subject = "职务成员" & Action
                email.AddText("<p>用戶""" & UserName & """ " & Action & " 以下用戶 ")
                email.AddText("予职务""" & lblRoleName.Text & """</p>")
                email.AddText(sName.Replace(vbCrLf, "<br>"))
                email.Send()
                email = Nothing
            End If
        Catch ex As Exception
            lblErrorMsg.Text = ex.Message
            divError.Visible = True
        End Try
    End Sub

#End Region
End Class
