' Shows the roles held by the user whose numeric "id" arrives in the query string, and lets a
' permitted operator remove roles or add roles the user lacks. On first load Page_Load runs
' Secure, stores the id in lblUserID, then BindUser and BindGrid fill the name and the current
' roles; every query reads the id back from lblUserID through UserIDLiteral. The add button
' rebinds the same grid with the missing roles and shows the save button; saving inserts each
' checked role, logs, mails and redirects back to the page. Deleting removes all checked roles in
' one statement, then rebinds. Each button handler checks the RoleMemberChange permission again,
' and denials and changes are written to the system log.
Imports System.Globalization
Imports System.Web.UI.WebControls

Public Class UserRoles
    Inherits System.Web.UI.Page

    Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents cmdDelete As System.Web.UI.WebControls.Button
    Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblUserID As System.Web.UI.WebControls.Label
    Protected WithEvents lblUserName As System.Web.UI.WebControls.Label
    Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
    Protected WithEvents chkGoUserRole As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdAddRoles As System.Web.UI.WebControls.Button
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

    ''' <summary>
    ''' Created anew by Page_Load on every request; it runs every query and statement and writes
    ''' every log entry.
    ''' </summary>
    Private objHelp As Helper
    ''' <summary>
    ''' Taken from the REMOTE_USER server variable and recorded as the acting user in log entries
    ''' and alert mails.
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

    ''' <summary>
    ''' The inner join returns only roles the user already belongs to. DeleteClick and SaveClick
    ''' later read each row's DataKeys entry as an integer role ID and cell 1 as the role name.
    ''' </summary>
    Private Sub BindGrid()
        Try
            Dim s As String
            s = "SELECT Roles.RoleID, RoleName "
            s &= "FROM Roles INNER JOIN RoleMembers ON Roles.RoleID = RoleMembers.RoleID "
            ' UserIDLiteral re-parses the label text, so only a formatted integer is placed in the
            ' SQL; if the parse throws, the handler below reports it.
            s &= "WHERE RoleMembers.MemberID = " & UserIDLiteral()

            dgItems.DataSource = objHelp.GetDataSet(s)
            dgItems.DataBind()
        Catch ex As Exception
            Dim sMsg As String
            sMsg = "读取用戶 '" & lblUserName.Text & "' 取职务清单失败。"
            sMsg &= vbNewLine & vbNewLine
            sMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)

            ' Appended with &=, so several failures in one request all appear in the error area.
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub


    Private Sub BindGrid4NewRoles()
        Try
            Dim s As String
            s = "SELECT Roles.RoleID, RoleName "
            ' The member test sits in the ON clause, so a role with no membership row for this
            ' user keeps NULL RoleMembers columns. Example: roles 1, 2 and 3, with the user in
            ' role 2, yield rows 1 and 3. Moving the test into WHERE would drop every row, because
            ' it would contradict the IS NULL test.
            s &= "FROM Roles LEFT OUTER JOIN RoleMembers ON Roles.RoleID = RoleMembers.RoleID "
            s &= "AND RoleMembers.MemberID = " & UserIDLiteral() & " "
            s &= "WHERE RoleMembers.RoleID IS NULL "

            dgItems.DataSource = objHelp.GetDataSet(s)
            dgItems.DataBind()
        Catch ex As Exception
            Dim sMsg As String
            sMsg = "读取职务清单失败。"
            sMsg &= vbNewLine & vbNewLine
            sMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub


    Private Sub BindUser()
        Try
            Dim sSQL As String
            sSQL = "SELECT DisplayName FROM Users WHERE UserID = " & UserIDLiteral()
            Dim ds As DataSet = objHelp.GetDataSet(sSQL)

            With ds.Tables(0)
                ' With no matching user the label keeps whatever text it already had.
                If .Rows.Count > 0 Then
                    lblUserName.Text = .Rows(0).Item(0)
                End If
            End With
        Catch ex As Exception
            Dim sMsg As String
            sMsg = "读取用戶资料失败。"
            sMsg &= vbNewLine & vbNewLine
            sMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Switches the grid into add mode. The delete and add buttons are hidden and save is shown, so
    ''' only SaveClick can act on the newly listed rows.
    ''' </summary>
    Private Sub cmdAddRoles_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddRoles.Click
        Dim objSec As New Security

        If objSec.GetPermission(Task.RoleMemberChange) Then
            lblErrorMsg.Text = ""
            divError.Visible = False
            BindGrid4NewRoles()
            chkGoUserRole.Checked = True
            cmdDelete.Visible = False
            cmdAddRoles.Visible = False
            cmdSave.Visible = True
        Else
            lblErrorMsg.Text = "新增职务成员被拒绝"
            divError.Visible = True
            cmdAddRoles.Visible = False
            cmdDelete.Visible = False
            cmdSave.Visible = False
            ' Column 0 holds the row checkboxes, so hiding it leaves nothing selectable.
            dgItems.Columns(0).Visible = False
        End If
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Dim objSec As New Security

        ' Permission is checked at click time as well, not only when Secure set the button
        ' visibility on first load; a denial is also logged in the Security category.
        If objSec.GetPermission(Task.RoleMemberChange) Then
            DeleteClick()
        Else
            lblErrorMsg.Text = "删除职务成员被拒绝"
            divError.Visible = True
            cmdAddRoles.Visible = False
            cmdDelete.Visible = False
            cmdSave.Visible = False
            dgItems.Columns(0).Visible = False

            Dim s As String = "删除职务成员被拒绝。"
            objHelp.AddSysLog(s, SysLogCategory.Security, UserName)
        End If
    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Dim objSec As New Security

        If objSec.GetPermission(Task.RoleMemberChange) Then
            SaveClick()
        Else
            lblErrorMsg.Text = "新增职务成员被拒绝"
            divError.Visible = True
            cmdAddRoles.Visible = False
            cmdDelete.Visible = False
            cmdSave.Visible = False
            dgItems.Columns(0).Visible = False

            Dim s As String = "新增职务成员被拒绝。"
            objHelp.AddSysLog(s, SysLogCategory.Security, UserName)
        End If
    End Sub

    Private Function Delete(ByVal RoleID As String, ByRef ErrMsg As String) As Boolean
        Try
            Dim sSQL As String
            ' RoleID is the comma-separated list of integers built by DeleteClick, so one
            ' statement removes every checked role.
            sSQL = "DELETE FROM RoleMembers WHERE MemberID = " & UserIDLiteral() & " AND RoleID IN (" & RoleID & ")"
            Return objHelp.Execute(sSQL)
        Catch ex As Exception
            ' On an exception the function falls through and returns False, the default value for
            ' Boolean, after the details have been appended for the caller's log entry.
            ErrMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    Private Sub DeleteClick()
        Dim sErrMsg As String = ""
        lblErrorMsg.Text = ""
        divError.Visible = False

        Dim chk As CheckBox
        Dim dgi As DataGridItem
        Dim sSuccess As String
        Dim IDs As String
        Dim sNames As String
        For Each dgi In dgItems.Items
            ' The checkbox is taken as the second control in cell 0; the same index is used in
            ' SaveClick and dgItems_ItemDataBound.
            chk = CType(dgi.Cells(0).Controls(1), CheckBox)
            Dim id As Integer = CType(dgItems.DataKeys(dgi.ItemIndex), Integer)

            If chk.Checked Then
                ' IDs starts as Nothing, which &= treats as empty and which compares equal to ""
                ' in the test below. Example: checking roles 3 and 7 builds "3,7,".
                IDs &= id & ","
                sNames &= dgi.Cells(1).Text & vbNewLine
            End If
        Next
        If IDs <> "" Then
            Dim lvType As SysLogCategory

            ' Drops the trailing comma, so "3,7," becomes "3,7" for the IN list.
            IDs = IDs.Substring(0, IDs.Length - 1)

            sSuccess = "删除以下职务於用戶 '" & lblUserName.Text & "' "
            If Delete(IDs, sErrMsg) Then
                sSuccess &= "成功。"
                lvType = SysLogCategory.Modification

                'email to administrator if this has been set
                SendMail(sNames, "删除")
                ' The grid is rebound only on success so that it shows the remaining roles; on
                ' failure it keeps its posted rows.
                BindGrid()
            Else
                sSuccess &= "失败。"
                lvType = SysLogCategory.Error
            End If

            sSuccess &= vbNewLine & vbNewLine
            sSuccess &= sNames
            sSuccess &= vbNewLine & vbNewLine
            If sErrMsg <> "" Then
                sSuccess &= sErrMsg
            End If
            objHelp.AddSysLog(sSuccess, lvType, UserName)
        End If
    End Sub

    Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
        ' Header and footer items have ItemIndex -1, have no row checkbox, and are skipped.
        If e.Item.ItemIndex >= 0 Then
            Dim chk As CheckBox
            chk = CType(e.Item.Cells(0).Controls(1), CheckBox)
            chk.Attributes.Add("onclick", "setTDColor(this)")
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        If Page.IsPostBack Then
            ' A postback with chkReload checked rebinds the grid once; clearing the box stops the
            ' next postback from rebinding again.
            If chkReload.Checked Then
                chkReload.Checked = False
                BindGrid()
            End If
        Else
            Secure()

            ' When the client checkSelect function returns false, the form is not submitted.
            cmdDelete.Attributes.Add("onclick", "return checkSelect()")
            cmdSave.Attributes.Add("onclick", "return checkSelect()")
            ' This must follow Secure, which has just set the save button's visibility from the
            ' permission; save stays hidden until add mode.
            cmdSave.Visible = False

            If Not Request.QueryString("id") Is Nothing Then
                ' A missing or non-numeric id leaves lblUserID unset and nothing bound. A value
                ' such as "1.5" passes IsNumeric but makes UserIDLiteral throw, which the Bind
                ' methods' handlers show as an error.
                If IsNumeric(Request.QueryString("id")) Then
                    lblUserID.Text = Request.QueryString("id")
                    BindUser()
                    BindGrid()
                End If
            End If
        End If
    End Sub

    Private Function Save(ByVal RoleID As String, ByRef ErrMsg As String) As Boolean
        Try
            Dim sSQL As String
            sSQL = "INSERT INTO RoleMembers (RoleID, MemberID) "
            ' SaveClick passes an Integer that is converted implicitly to text; parsing it back as
            ' Long keeps the statement to digits and a sign.
            sSQL &= "VALUES (" & Long.Parse(RoleID, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture) & ", " & UserIDLiteral() & ")"

            Return objHelp.Execute(sSQL)
        Catch ex As Exception
            ErrMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row per checked role, so one failure does not stop the rest. The log entry is
    ''' marked Error if any insert failed, and only the successful names are mailed.
    ''' </summary>
    Private Sub SaveClick()
        Dim sErrMsg As String = ""
        Dim chk As CheckBox
        Dim dgi As DataGridItem
        Dim sSuccess As String = "新增以下职务於用戶 '" & lblUserName.Text & "'" & vbNewLine
        Dim sNames As String
        Dim lvType As SysLogCategory = SysLogCategory.Modification

        lblErrorMsg.Text = ""
        divError.Visible = False

        For Each dgi In dgItems.Items
            chk = CType(dgi.Cells(0).Controls(1), CheckBox)
            Dim id As Integer = CType(dgItems.DataKeys(dgi.ItemIndex), Integer)

            If chk.Checked Then
                sSuccess &= dgi.Cells(1).Text & " --> "

                If Save(id, sErrMsg) Then
                    sNames &= dgi.Cells(1).Text & vbNewLine
                    sSuccess &= "成功。"
                Else
                    sSuccess &= "失败。"
                    lvType = SysLogCategory.Error
                End If
                sSuccess &= vbNewLine
            End If
        Next
        sSuccess &= vbNewLine & vbNewLine
        If sErrMsg <> "" Then
            sSuccess &= sErrMsg
        End If
        objHelp.AddSysLog(sSuccess, lvType, UserName)

        'email to administrator if this has been set
        If sNames <> "" Then SendMail(sNames, "新增")

        ' The log entry and the mail are written before this redirect, which ends the request and
        ' reloads the page with a GET. That leaves add mode and shows the user's current roles.
        Response.Redirect("user-roles.aspx?id=" & lblUserID.Text)
    End Sub

    Private Sub Secure()
        Try
            Dim objSec As New Security

            ' An expired session is sent to the expired page before any control is set.
            If objSec.IsExpired Then
                Response.Redirect("../expired.aspx")
            Else
                ' The three buttons and the checkbox column all follow this one permission result.
                cmdAddRoles.Visible = objSec.GetPermission(Task.RoleMemberChange)
                cmdDelete.Visible = cmdAddRoles.Visible
                cmdSave.Visible = cmdAddRoles.Visible
                dgItems.Columns(0).Visible = cmdAddRoles.Visible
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
    ''' Parses lblUserID with invariant culture and integer style, so " 42 " yields "42". An empty
    ''' or non-integer label throws, and each caller's handler deals with the exception.
    ''' </summary>
    Private Function UserIDLiteral() As String
        Return Long.Parse(lblUserID.Text, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

    Private Sub SendMail(ByVal sName As String, ByVal Action As String)
        Try
            ' Mail is sent only when the configured default converts to True; a value CBool cannot
            ' convert throws into the handler below.
            If CBool(objHelp.GetDefaultValue(Config.SendEmailAlertIfRoleMemberChanged)) Then
                Dim objMail As EmailAgent = New EmailAgent
                objMail.Subject = Action & "职务成员"
                With objMail
                    .AddText("<p>用戶""" & UserName & """ " & Action & " 以下职务 ")
                    .AddText("於用戶 """ & lblUserName.Text & """</p>")
                    ' The names arrive one per line and become HTML line breaks in the body.
                    .AddText(sName.Replace(vbNewLine, "<br>"))
                    .Send()
                End With
                objMail = Nothing
            End If
        Catch ex As Exception
            ' Overwrites rather than appends the message; a mail failure does not undo the
            ' database change already made.
            lblErrorMsg.Text = ex.Message
            divError.Visible = True
        End Try
    End Sub

End Class
