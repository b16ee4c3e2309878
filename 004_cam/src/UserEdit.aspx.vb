''' <summary>
''' Web form that adds a user record, or loads and edits an existing one when the query string
''' carries a numeric UserID. The value in lblUserID picks the mode everywhere: zero means add, any
''' other number means edit. On the first request BindUser copies the stored values into both the
''' text boxes and the labels and chkExpiredOld, so a later save can log the old and new values. On
''' save, cmdSave_Click checks permission through Secure and checks that the login name is unique
''' through ValidateName. Save then runs the statement built by GetSQL, and every outcome is written
''' to the system log under the REMOTE_USER name.
''' </summary>
Public Class UserEdit
  Inherits System.Web.UI.Page

#Region "Web Form Designer Generated Code"

  'This call is required by the Web Form Designer.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

  End Sub

  Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
    'CODEGEN: This method call is required by the Web Form Designer
    'Do not modify it using the code editor.
    InitializeComponent()
  End Sub

#End Region

  Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
  Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
  Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
  Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
  Protected WithEvents lblName As System.Web.UI.WebControls.Label
  Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
  Protected WithEvents lblUserID As System.Web.UI.WebControls.Label
  Protected WithEvents txtPhone As System.Web.UI.WebControls.TextBox
  Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox
  Protected WithEvents chkExpired As System.Web.UI.WebControls.CheckBox
  Protected WithEvents lblPhone As System.Web.UI.WebControls.Label
  Protected WithEvents lblEmail As System.Web.UI.WebControls.Label
  Protected WithEvents chkExpiredOld As System.Web.UI.WebControls.CheckBox
  Protected WithEvents txtLoginName As System.Web.UI.WebControls.TextBox
  Protected WithEvents lblLoginName As System.Web.UI.WebControls.Label
  Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
  Protected WithEvents trPassword As System.Web.UI.HtmlControls.HtmlTableRow
  Protected WithEvents trExpired As System.Web.UI.HtmlControls.HtmlTableRow
  Protected WithEvents txtPassword2 As System.Web.UI.WebControls.TextBox
  Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
  Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
  Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
  Protected WithEvents trPassword2 As System.Web.UI.HtmlControls.HtmlTableRow
  Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

  ''' <summary>
  ''' Created again on each request in Page_Load, before any handler or BindUser uses it.
  ''' </summary>
  Private objHelp As Helper
  Private UserName As String
  ''' <summary>
  ''' Set only when ValidateName throws, so that cmdSave_Click can tell a failed query apart from a
  ''' login name that is already taken.
  ''' </summary>
  Private ValidateError As String

  Private Sub AddAttributes()

    txtName.Attributes.Add("style", "width:100%")
    txtLoginName.Attributes.Add("style", "width:100%")
    txtPhone.Attributes.Add("style", "width:100%")
    txtEmail.Attributes.Add("style", "width:100%")
    txtPassword.Attributes.Add("style", "width:100%")
    txtPassword2.Attributes.Add("style", "width:100%")

  End Sub

  ''' <summary>
  ''' Assumes a matching row exists; if there is none, Rows(0) throws and the Catch block logs and
  ''' shows the error. DisplayName, UserName and Expired are read without null checks, while Phone
  ''' and Email may be null.
  ''' </summary>
  Private Sub BindUser()

    Dim objDataSet As DataSet
    Dim strSQL As String
    Dim e As Exception

    Try

      strSQL = "SELECT * FROM Users WHERE UserID = " & lblUserID.Text

      objDataSet = New Helper().GetDataSet(strSQL)

      With objDataSet.Tables(0).Rows(0)

        txtName.Text = .Item("DisplayName")
        txtLoginName.Text = .Item("UserName")

        If Not .IsNull("Phone") Then
          txtPhone.Text = .Item("Phone")
        End If

        If Not .IsNull("Email") Then
          txtEmail.Text = .Item("Email")
        End If

        chkExpired.Checked = .Item("Expired")

      End With

      ' These labels keep the loaded values across postbacks so that cmdSave_Click can log each
      ' field as "from old to new".
      lblName.Text = txtName.Text
      lblLoginName.Text = txtLoginName.Text
      lblEmail.Text = txtEmail.Text
      lblPhone.Text = txtPhone.Text

      ' Keeps the stored Expired state so the log can compare it with the checkbox after the user
      ' edits it.
      chkExpiredOld.Checked = chkExpired.Checked

    Catch e

      Dim strMsg As String

      strMsg = "读取用戶纪录 (编号 " & lblUserID.Text & ") 失败。"

      strMsg &= vbCrLf & vbCrLf & e.Message & vbCrLf & vbCrLf & e.StackTrace
      objHelp.AddSysLog(strMsg, SysLogCategory.Error, UserName)

      lblErrorMsg.Text &= e.Message
      divError.Visible = True

    End Try

  End Sub

  Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click

    lblErrorMsg.Text = ""
    divError.Visible = False

    Dim strErrorMessage As String

    ' Permission is checked again on postback, not just at first load; if it is refused, the
    ' button is hidden and nothing is logged here beyond what Secure logs.
    If Not Secure() Then
      cmdSave.Visible = False
      Exit Sub
    End If

    If txtName.Text.Trim = "" Then Exit Sub

    Dim strMsg As String
    Dim s As SysLogCategory

    ' Zero means a new user, so only this branch compares the passwords, because the password rows
    ' are hidden when editing.
    If CDbl(lblUserID.Text) = 0 Then

      If txtPassword.Text <> txtPassword2.Text Then
        lblErrorMsg.Text &= "Password mis-match."
        divError.Visible = True
        Exit Sub
      End If

      strMsg = "新增用戶纪录. "
      strMsg &= vbCrLf & "姓名 - '" & txtName.Text & "'" & vbCrLf
      strMsg &= "登入名称 - '" & txtLoginName.Text & "'" & vbCrLf
      strMsg &= "电话 - '" & txtPhone.Text & "'" & vbCrLf
      strMsg &= "电邮 - '" & txtEmail.Text & "'" & vbCrLf

    Else

      strMsg = "修改用戶纪录 (编号 " & lblUserID.Text & "). "
      strMsg &= vbCrLf & "姓名由 '" & lblName.Text & "' 修改为 '" & txtName.Text & "'" & vbCrLf
      strMsg &= "登入名称由 '" & lblLoginName.Text & "' 修改为 '" & txtLoginName.Text & "'" & vbCrLf
      strMsg &= "电话由 '" & lblPhone.Text & "' 修改为 '" & txtPhone.Text & "'" & vbCrLf
      strMsg &= "电邮由 '" & lblEmail.Text & "' 修改为 '" & txtEmail.Text & "'" & vbCrLf

      strMsg &= "状态由 '"
      If chkExpiredOld.Checked Then
        strMsg &= "无效"
      Else
        strMsg &= "有效"
      End If

      strMsg &= " to "

      If chkExpired.Checked Then
        strMsg &= "无效"
      Else
        strMsg &= "有效"
      End If

      strMsg &= vbCrLf

    End If

    ' ValidateName returns False both for a duplicate name and for a failed query; an empty
    ' ValidateError means the name was a duplicate.
    If ValidateName() Then

      If Save(strErrorMessage) Then
        ' Only a successful save sets chkClose.
        chkClose.Checked = True
        s = SysLogCategory.Modification
        strMsg &= "成功。"

      Else
        s = SysLogCategory.Error
        strMsg &= "失败。" & vbCrLf & vbCrLf & strErrorMessage
      End If

    ElseIf ValidateError <> "" Then
      s = SysLogCategory.Error
      strMsg &= "失败。" & vbCrLf & vbCrLf & ValidateError

    Else
      s = SysLogCategory.Error
      strMsg &= "失败。用戶姓名" & _
                "'" & txtName.Text & "' 已经存在。"
      lblErrorMsg.Text &= "用戶姓名已经存在"
      divError.Visible = True

    End If

    ' Every path that gets past the permission and blank-name checks ends here, so each save
    ' attempt is logged once with its category.
    objHelp.AddSysLog(strMsg, s, UserName)

  End Sub

  ''' <summary>
  ''' Single quotes are doubled and the text is given an N prefix so that Unicode input survives
  ''' inside the literal. For example, O'Neil becomes N'O''Neil'.
  ''' </summary>
  Private Function GetSQL() As String

    Dim strSQL As String

    If CDbl(lblUserID.Text) = 0 Then

      ' The trimmed password is stored as an SHA1 hash produced by FormsAuthentication. The update
      ' branch never touches Pwd, so editing a user keeps their password.
      Dim StrCode As String = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(txtPassword.Text.Trim, "SHA1")

      strSQL = "INSERT INTO Users (UserID, UserName, DisplayName, Phone, Email, Expired, Pwd)"
      strSQL &= "VALUES ("

      strSQL &= objHelp.GetNextID("Users", "UserID", 1, 1) & ", "

      strSQL &= "N'" & txtLoginName.Text.Trim.Replace("'", "''") & "', "
      strSQL &= "N'" & txtName.Text.Trim.Replace("'", "''") & "', "
      strSQL &= "N'" & txtPhone.Text.Trim.Replace("'", "''") & "', "
      strSQL &= "N'" & txtEmail.Text.Trim.Replace("'", "''") & "', "
      ' New users are always inserted as not expired, whatever chkExpired shows.
      strSQL &= "0, "
      strSQL &= "'" & StrCode & "'"

      strSQL &= ")"

    Else

      strSQL = "UPDATE Users SET "

      strSQL &= "UserName = " & "N'" & txtLoginName.Text.Trim.Replace("'", "''") & "', "
      strSQL &= "DisplayName = N'" & txtName.Text.Trim.Replace("'", "''") & "', "
      strSQL &= "Phone = N'" & txtPhone.Text.Trim.Replace("'", "''") & "', "
      strSQL &= "Email = N'" & txtEmail.Text.Trim.Replace("'", "''") & "', "
      ' Convert.ToInt16 turns True into 1 and False into 0.
      strSQL &= "Expired = " & Convert.ToInt16(chkExpired.Checked)

      strSQL &= " WHERE UserID = " & lblUserID.Text

    End If

    Return strSQL

  End Function

  Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    objHelp = New Helper
    ' Set on every request, including postbacks, because the save and log paths depend on it.
    UserName = Request.ServerVariables("REMOTE_USER")

    If Not Page.IsPostBack Then

      AddAttributes()

      ' A missing or non-numeric UserID leaves lblUserID unchanged and the password rows visible,
      ' so the page opens in add mode.
      If Not Request.QueryString("UserID") Is Nothing Then

        If IsNumeric(Request.QueryString("UserID")) Then

          lblUserID.Text = Request.QueryString("UserID")

          BindUser()

          ' When editing, the password rows are hidden and the Expired row is shown.
          trPassword.Visible = False
          trPassword2.Visible = False
          trExpired.Visible = True
        End If

      End If

      cmdSave.Visible = Secure()

    End If

  End Sub

  ''' <summary>
  ''' Returns the result of Helper.Execute. On an exception, the function runs past the Catch block
  ''' and returns the Boolean default, False, with the message and stack trace added to ErrMsg.
  ''' </summary>
  Private Function Save(ByRef ErrMsg As String) As Boolean

    Try

      Return objHelp.Execute(GetSQL)

    Catch e As Exception

      ErrMsg &= e.Message & vbCrLf & vbCrLf & e.StackTrace
      lblErrorMsg.Text &= e.Message
      divError.Visible = True

    End Try

  End Function

  ''' <summary>
  ''' Checks the UserAdd task for a new user and the UserEdit task for an existing one. A refusal
  ''' replaces the error label text and logs a Security entry. An exception only appends its message
  ''' and returns the default, False.
  ''' </summary>
  Private Function Secure() As Boolean

          Dim strMsg As String

    Try

      Dim objSecurity As New Security

      If CDbl(lblUserID.Text) = 0 Then

        If Not objSecurity.GetPermission(Task.UserAdd) Then

          lblErrorMsg.Text = "新增用戶被拒绝"
          divError.Visible = True

          strMsg = "新增用戶被拒绝。"
          objHelp.AddSysLog(strMsg, SysLogCategory.Security, UserName)

          Return False

        End If

      Else
        If Not objSecurity.GetPermission(Task.UserEdit) Then

          lblErrorMsg.Text = "修改用戶被拒绝"
          divError.Visible = True

          strMsg = "修改被拒绝。"
          objHelp.AddSysLog(strMsg, SysLogCategory.Security, UserName)

          Return False

        End If

      End If

      Return True

    Catch e As Exception

      lblErrorMsg.Text &= e.Message
      divError.Visible = True

    End Try

  End Function

  ''' <summary>
  ''' Returns True when no other row, one whose UserID differs from lblUserID, already has the
  ''' trimmed login name. For example, editing user 5 without changing its name finds only row 5,
  ''' which the UserID test excludes, so the count is zero and the check passes.
  ''' </summary>
  Private Function ValidateName() As Boolean

    Try

      Dim strSQL As String
      Dim ds As DataSet


      strSQL = "SELECT UserID FROM Users "
      strSQL &= "WHERE UserName = N'" & _
                 txtLoginName.Text.Trim.Replace("'", "''") & "' AND "
      strSQL &= "UserID <> " & lblUserID.Text

      ds = objHelp.GetDataSet(strSQL)

      ' An exception skips this line and leaves the function returning False, with ValidateError
      ' set.
      Return ds.Tables(0).Rows.Count = 0

    Catch e As Exception

      ValidateError = e.Message & vbCrLf & vbCrLf & e.StackTrace
      lblErrorMsg.Text &= e.Message
      divError.Visible = True

    End Try

  End Function

End Class
