''' <summary>
''' Creates a role or renames an existing one: a RoleID of 0 in lblRoleID selects an insert, and any
''' other value an update of that row. Page_Load loads the current name into txtName and lblName and
''' shows the save button only with permission. The click checks permission again, rejects a blank
''' name, runs ValidateName for duplicates, then calls Save, which executes the statement from
''' GetSQL. Each attempt that passes the permission and blank-name checks ends in one system log
''' entry of category Modification or Error.
''' </summary>
Public Class RoleEdit
    Inherits System.Web.UI.Page

    Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblRoleID As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lblName As System.Web.UI.WebControls.Label
    Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label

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

    Private objHelp As Helper
    Private UserName As String

    Private Sub BindRole()
        Dim sSQL As String
        Dim ds As DataSet

        Try
            sSQL = "SELECT RoleName FROM Roles WHERE RoleID = " & _
                    lblRoleID.Text

            ds = (New Helper).GetDataSet(sSQL)
            With ds.Tables(0)
                ' With no matching row, Rows(0) throws, and the failure is logged and shown.
                txtName.Text = .Rows(0).Item("RoleName")
                ' lblName keeps the name as loaded across postbacks, so the change log can show
                ' the old name next to the new one.
                lblName.Text = txtName.Text
            End With
        Catch oExcept As Exception
            Dim ErrMsg As String

            ErrMsg = "读取职务纪录 (编号 " & lblRoleID.Text & ") " & _
                     "失败。"
            ErrMsg += ControlChars.NewLine & ControlChars.NewLine
            ErrMsg += oExcept.Message & ControlChars.NewLine & _
                      ControlChars.NewLine & oExcept.StackTrace

            objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text += oExcept.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Dim ErrMsg, Log As String
        Dim UL As SysLogCategory

        ' The error panel is reset before any check, so its visibility after ValidateName reflects
        ' an error from this click only.
        lblErrorMsg.Text = ""
        divError.Visible = False

        If Not Secure() Then
            cmdSave.Visible = False
            Exit Sub
        End If

        ' A blank or all-space name ends the click with no message and no log entry.
        If txtName.Text.Trim = "" Then Exit Sub

        ' RoleID 0 gives an add log line; RoleID 7 gives a modify line naming both the old lblName
        ' and the new text.
        If CType(lblRoleID.Text, Double) = 0 Then
            Log = "新增职务纪录 "
            Log += ControlChars.NewLine
            Log += "职务名称 - '" & txtName.Text & "'."
        Else
            Log = "修改职务纪录 (编号 " & lblRoleID.Text & "). "
            Log += ControlChars.NewLine
            Log += "职务名称由 '" & lblName.Text & _
                   "' 修改为 '" & txtName.Text & "'."
        End If

        Log += ControlChars.NewLine

        ' The duplicate check runs before Save, so nothing is written for a taken name.
        ' ValidateName also returns False on a query error; its error panel then tells that case
        ' apart from a duplicate.
        If ValidateName() Then
            If Save(ErrMsg) Then
                chkClose.Checked = True
                UL = SysLogCategory.Modification
                Log += "成功。"
            Else
                UL = SysLogCategory.Error
                Log += "失败。"
                Log += ControlChars.NewLine & ControlChars.NewLine
                Log += ErrMsg
            End If
        ElseIf divError.Visible Then
            UL = SysLogCategory.Error
            Log += "失败。"
            Log += ControlChars.NewLine & ControlChars.NewLine & lblErrorMsg.Text
        Else
            UL = SysLogCategory.Error
            Log += "失败。职务名称 "
            Log += "'" & txtName.Text & "' 已经存在。"

            lblErrorMsg.Text += "职务名称已经存在"
            divError.Visible = True
        End If

        objHelp.AddSysLog(Log, UL, UserName)
    End Sub

    Private Function GetSQL() As String
        Dim sSQL As String

        If CType(lblRoleID.Text, Double) = 0 Then
            sSQL = "INSERT INTO Roles (RoleID, RoleName)"
            sSQL += "VALUES ("
            ' GetNextID supplies the new key value, because the insert sets RoleID explicitly.
            sSQL += objHelp.GetNextID("Roles", "RoleID", 1, 1) & ", "
            ' Single quotes are doubled inside the N-prefixed Unicode literal, so O'Neil becomes
            ' N'O''Neil'. The name is trimmed here, but the log in cmdSave_Click records it
            ' untrimmed.
            sSQL += "N'" & txtName.Text.Trim.Replace("'", "''") & "'"
            sSQL += ")"
        Else
            sSQL = "UPDATE Roles SET "
            sSQL += "RoleName = N'" & txtName.Text.Trim.Replace("'", "''") & _
                    "' "
            sSQL += "WHERE RoleID = " & lblRoleID.Text
        End If

        Return sSQL
    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        If Not Page.IsPostBack Then
            txtName.Attributes.Add("style", "width:100%")

            If Not Request.QueryString("RoleID") Is Nothing Then
                If IsNumeric(Request.QueryString("RoleID")) Then
                    lblRoleID.Text = Request.QueryString("RoleID")

                    BindRole()
                End If
            End If

            ' The button's visibility is decided once, on first load; a refusal here also writes a
            ' Security log entry.
            cmdSave.Visible = Secure()
        End If
    End Sub

    Private Function Save(ByRef ErrMsg As String) As Boolean
        Try
            Dim sSQL As String = GetSQL()

            ' On an exception nothing is returned, so Save yields False, and cmdSave_Click logs
            ' the appended message and stack trace.
            Return objHelp.Execute(sSQL)

        Catch oExcept As Exception
            ErrMsg += oExcept.Message & ControlChars.NewLine & _
                      ControlChars.NewLine & oExcept.StackTrace

            lblErrorMsg.Text += oExcept.Message
            divError.Visible = True
        End Try
    End Function

    Private Function Secure() As Boolean
        Try
            Dim Sec As New Security

            ' The same RoleAdd permission guards both new roles and renames; each refused call
            ' shows a message and writes its own Security entry.
            Secure = Sec.GetPermission(Task.RoleAdd)

            If Not Secure Then
                lblErrorMsg.Text = "新增职务被拒绝"
                divError.Visible = True

                Dim ErrMsg As String

                ErrMsg = "新增职务被拒绝。"

                objHelp.AddSysLog(ErrMsg, SysLogCategory.Security, UserName)

                Exit Function
            End If

            ' An exception before this point leaves the result False, which callers treat as a
            ' refusal.
            Secure = True

        Catch oExcept As Exception
            lblErrorMsg.Text += oExcept.Message
            divError.Visible = True
        End Try
    End Function

    Private Function ValidateName() As Boolean
        Dim sSQL As String
        Dim ds As DataSet

        Try
            sSQL = "SELECT RoleID FROM Roles "
            sSQL += "WHERE RoleName = " & _
                    "N'" & txtName.Text.Trim.Replace("'", "''") & "' AND "
            ' Excluding the role's own ID lets an unchanged name be saved again. With RoleID 0,
            ' every row whose RoleID is not 0 is compared.
            sSQL += "RoleID <> " & lblRoleID.Text

            ds = objHelp.GetDataSet(sSQL)
            ' True only when no other role already has the trimmed name.
            ValidateName = (ds.Tables(0).Rows.Count = 0)
        Catch oExcept As Exception
            lblErrorMsg.Text += oExcept.Message
            divError.Visible = True
        End Try
    End Function

End Class
