Imports System.Data.SqlClient
Namespace HelpDesk
Public Class SIEdit
	Inherits System.Web.UI.Page
	Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
	Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
	Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
	Protected WithEvents lblName As System.Web.UI.WebControls.Label
	Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
	Protected WithEvents rfvName As System.Web.UI.WebControls.RequiredFieldValidator
	Protected WithEvents lblSID As System.Web.UI.WebControls.Label
	Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator

	Protected WithEvents txtContact As System.Web.UI.WebControls.TextBox
	Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
	Protected WithEvents txtPhone As System.Web.UI.WebControls.TextBox
	Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
	Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox

	Protected WithEvents lblContact As System.Web.UI.WebControls.Label
	Protected WithEvents lblPhone As System.Web.UI.WebControls.Label
	Protected WithEvents lblEmail As System.Web.UI.WebControls.Label
	Protected WithEvents RegularExpressionValidator1 As System.Web.UI.WebControls.RegularExpressionValidator
	Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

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
	''' Created fresh in Page_Load on every request and used by every method below for queries,
	''' statements, ID allocation and logging, so Page_Load must run before any of them.
	''' </summary>
	Private objHelp As Helper
	''' <summary>
	''' Read from the REMOTE_USER server variable in Page_Load and passed with every AddSysLog call
	''' so each log entry records who acted.
	''' </summary>
	Private UserName As String

	''' <summary>
	''' Loads the row whose SID is in lblSID and copies its four columns into both the text boxes
	''' and the matching labels. Any failure, including a missing row or a non-numeric lblSID, is
	''' logged with its stack trace and only the message is shown to the user.
	''' </summary>
	Private Sub BindSI()
		Dim ds As DataSet

		Try
			Dim sSQL As String

			sSQL = "SELECT * FROM SI " & _
				"WHERE SID = " & CInt(lblSID.Text)
			ds = objHelp.GetDataSet(sSQL)
			' If no row has that SID, Rows(0) throws and the catch block handles it.
			With ds.Tables(0).Rows(0)
				txtName.Text = .Item("SIName")
				txtContact.Text = .Item("Contact")
				txtPhone.Text = .Item("Phone")
				txtEmail.Text = .Item("Email")

			End With
			' The labels keep the values as loaded through postbacks, while the text boxes carry
			' the user's edits. cmdSave_Click uses the labels as the old values in the edit log.
			lblName.Text = txtName.Text
			lblContact.Text = txtContact.Text
			lblPhone.Text = txtPhone.Text
			lblEmail.Text = txtEmail.Text

		Catch ex As Exception
			Dim ErrMsg As String


			ErrMsg = "读取服务供货商记录 (编号 " & _
				lblSID.Text & _
				") 失败。"

			ErrMsg &= ControlChars.CrLf & ControlChars.CrLf & _
				ex.Message & ControlChars.CrLf & ControlChars.CrLf & _
				ex.StackTrace
			objHelp.AddSysLog(ErrMsg, _
				SysLogCategory.Error, _
				UserName)

			lblErrorMsg.Text &= ex.Message

			divError.Visible = True
		End Try

	End Sub

	''' <summary>
	''' The steps run in a fixed order: clear errors, check permission, stop silently if any field
	''' is blank, pick the ID, build the log text, validate, save, then write a single log entry.
	''' </summary>
	Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
		lblErrorMsg.Text = ""
		divError.Visible = False
		' Secure has already shown and logged the denial, so this only hides the button.
		If Not Secure() Then
			cmdSave.Visible = False
			Exit Sub
		End If


		If txtName.Text.Trim = "" Then
			Exit Sub
		End If
		If txtContact.Text.Trim = "" Then
			Exit Sub
		End If
		If txtPhone.Text.Trim = "" Then
			Exit Sub
		End If
		If txtEmail.Text.Trim = "" Then
			Exit Sub
		End If

		Dim ErrMsg As String
		Dim nID As Integer
		Dim sLogMsg As String
		Dim LogCategory As SysLogCategory

		' A value of 0 in lblSID means a new record, so a fresh ID is taken from GetNextID. Any
		' other value is the existing SID and is reused for the update.
		nID = lblSID.Text
		If nID = 0 Then
			nID = objHelp.GetNextID("SI", "SID", 1, 1)
		End If

		' The field details are built before validation, so they are logged even when validation
		' or saving fails.
		If lblSID.Text = 0 Then
			sLogMsg = "新增服务供货商记录"
			sLogMsg &= ControlChars.CrLf & "服务供货商名称 - '" & txtName.Text & "'" & ControlChars.CrLf
			sLogMsg &= "联络人名称 - '" & txtContact.Text & "'" & ControlChars.CrLf
			sLogMsg &= "电话 - '" & txtPhone.Text & "'" & ControlChars.CrLf
			sLogMsg &= "电邮 - '" & txtEmail.Text & "'" & ControlChars.CrLf
		Else
			sLogMsg = "修改服务供货商记录 (编号 " & lblSID.Text & ")"
			sLogMsg &= ControlChars.CrLf & "服务供货商名称由 '" & lblName.Text & "' 修改为 '" & txtName.Text & "'." & ControlChars.CrLf
			sLogMsg &= "联络人名称由 '" & lblContact.Text & "' 修改为 '" & txtContact.Text & "'." & ControlChars.CrLf
			sLogMsg &= "电话由 '" & lblPhone.Text & "' 修改为 '" & txtPhone.Text & "'." & ControlChars.CrLf
			sLogMsg &= "电邮由 '" & lblEmail.Text & "' 修改为 '" & txtEmail.Text & "'." & ControlChars.CrLf
		End If

		sLogMsg &= ControlChars.CrLf

		' If validation fails, the entry is logged as Error with only the field details and no
		' outcome line. The messages shown to the user come from ValidateAll.
		If ValidateAll() Then
			If Save(nID, ErrMsg) Then
				chkClose.Checked = True
				LogCategory = SysLogCategory.Modification
				' After an insert, lblSID takes the new ID, so a later click updates that row. For
				' example, if nID is 42, lblSID becomes "42" and the next save builds "UPDATE SI
				' SET ... WHERE SID = 42".
				If lblSID.Text = 0 Then
					lblSID.Text = nID
					sLogMsg &= "新增服务供货商记录成功。"
				Else
					sLogMsg &= "修改服务供货商记录成功。"
				End If
				' The labels are refreshed so the next edit log reports these saved values as the
				' old ones.
				lblName.Text = txtName.Text
				lblContact.Text = txtContact.Text
				lblPhone.Text = txtPhone.Text
				lblEmail.Text = txtEmail.Text
			Else
				LogCategory = SysLogCategory.Error
				sLogMsg &= "修改服务供货商记录失败。"
				sLogMsg &= ControlChars.CrLf & ControlChars.CrLf
				sLogMsg &= ErrMsg
			End If
		Else
			LogCategory = SysLogCategory.Error
			divError.Visible = True
		End If

		objHelp.AddSysLog(sLogMsg, _
		   LogCategory, _
		   UserName)
	End Sub

	''' <summary>
	''' Chooses INSERT when lblSID is 0 and UPDATE of row nID otherwise. Text values are trimmed and
	''' single quotes are doubled, so it's becomes 'it''s'. Name and contact use N'' literals to
	''' keep Unicode text, while phone and email do not.
	''' </summary>
	Private Function GetSQL(ByVal nID As Integer) As String
		Dim sSQL As String

		If lblSID.Text = 0 Then
			sSQL = "INSERT INTO SI (SID, SIName, Contact, Phone, Email)"
			sSQL &= "VALUES ("
			sSQL &= nID & ", "
			sSQL &= "N'" & txtName.Text.Trim.Replace("'", "''") & "', "
			sSQL &= "N'" & txtContact.Text.Trim.Replace("'", "''") & "', "
			sSQL &= "'" & txtPhone.Text.Trim.Replace("'", "''") & "', "
			sSQL &= "'" & txtEmail.Text.Trim.Replace("'", "''") & "'"
			sSQL &= ")"
		Else
			sSQL = "UPDATE SI SET "
			sSQL &= "SIName = N'" & txtName.Text.Trim.Replace("'", "''") & "', "
			sSQL &= "Contact = N'" & txtContact.Text.Trim.Replace("'", "''") & "', "
			sSQL &= "Phone = '" & txtPhone.Text.Trim.Replace("'", "''") & "', "
			sSQL &= "Email = '" & txtEmail.Text.Trim.Replace("'", "''") & "' "
			sSQL &= "WHERE SID = " & nID
		End If

		Return sSQL
	End Function

	''' <summary>
	''' Every request creates the helper and reads the user. Only the first request sets the widths,
	''' loads the record when the SID query value is numeric, and shows or hides Save by permission.
	''' If SID is absent or non-numeric, lblSID is left unchanged and BindSI is not called.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'加入任何初始化Page的用户代码
		objHelp = New Helper
		'Get the Username
		UserName = Request.ServerVariables.Item("REMOTE_USER")

		If Not Page.IsPostBack Then
			txtName.Attributes.Add("style", "width:100%")
			txtContact.Attributes.Add("style", "width:100%")
			txtEmail.Attributes.Add("style", "width:100%")
			txtPhone.Attributes.Add("style", "width:100%")
			If Request.QueryString("SID") Is Nothing Then
			Else
				If IsNumeric(Request.QueryString("SID")) Then
					lblSID.Text = Request.QueryString("SID")
					BindSI()
				End If
			End If
			cmdSave.Visible = Secure()
		End If
	End Sub

	''' <summary>
	''' Returns whatever Execute returns. On an exception the function keeps its default False, and
	''' the message and stack trace are appended to the caller's ErrMsg.
	''' </summary>
	Private Function Save(ByVal nID As Integer, ByRef ErrMsg As String) As Boolean
		Try
			Save = objHelp.Execute(GetSQL(nID))

		Catch ex As Exception
			ErrMsg &= ex.Message & ControlChars.CrLf & ControlChars.CrLf & _
				ex.StackTrace
			lblErrorMsg.Text &= ex.Message
			divError.Visible = True
		End Try

	End Function

	''' <summary>
	''' Checks the add permission when lblSID is 0 and the edit permission otherwise. A denial shows
	''' a message, logs a Security entry and returns False. An exception shows its message and falls
	''' through with the default False.
	''' </summary>
	Private Function Secure() As Boolean
		Try
			Dim objSecure As New Security
			Dim sLogMsg As String
			Dim LogCategory As SysLogCategory

			If lblSID.Text = 0 Then
				If Not objSecure.GetPermission(Task.SIAdd) Then
					lblErrorMsg.Text = "新增服务供货商记录被拒绝"
					divError.Visible = True
					sLogMsg = "新增服务供货商记录被拒绝。"
					LogCategory = SysLogCategory.Security
					objHelp.AddSysLog(sLogMsg, _
					   LogCategory, _
					   UserName)
					Return False
				End If
			Else
				If Not objSecure.GetPermission(Task.SIEdit) Then
					lblErrorMsg.Text = "修改服务供货商记录被拒绝"
					divError.Visible = True
					sLogMsg = "修改服务供货商记录被拒绝。"
					LogCategory = SysLogCategory.Security
					objHelp.AddSysLog(sLogMsg, _
					   LogCategory, _
					   UserName)
					Return False
				End If
			End If


			Return True
		Catch ex As Exception
			lblErrorMsg.Text &= ex.Message
			divError.Visible = True
		End Try

	End Function

	''' <summary>
	''' Runs every check without stopping, so all failures add their messages to lblErrorMsg.
	''' AllValidated is set True by any failure, and the negation is returned, so True means every
	''' check passed.
	''' </summary>
	Private Function ValidateAll() As Boolean
		Dim AllValidated As Boolean
		Dim ErrMsg As String = "The process failed because "

		If Not ValidateName() Then
			' ValidateName makes divError visible only when its query throws. In that case the
			' exception text is already shown, and the duplicate-name message is skipped.
			If Not divError.Visible Then
				ErrMsg &= "服务供货商名称 "
				ErrMsg &= "'" & txtName.Text & "' 已经存在。"
				lblErrorMsg.Text &= "服务供货商名称已经存在<br>"
			End If

			divError.Visible = True
			AllValidated = True
		End If

		If txtContact.Text.Trim = "" Then
			ErrMsg &= "联络人未输入"
			lblErrorMsg.Text &= "联络人未输入<br>"
			divError.Visible = True
			AllValidated = True
		End If

		If txtPhone.Text.Trim = "" Then
			ErrMsg &= "电话未输入"
			lblErrorMsg.Text &= "电话未输入<br>"
			divError.Visible = True
			AllValidated = True
		End If

		If txtEmail.Text.Trim = "" Then
			ErrMsg &= "电邮未输入"
			lblErrorMsg.Text &= "电邮未输入<br>"
			divError.Visible = True
			AllValidated = True
		End If

		Return Not (AllValidated)

	End Function

	''' <summary>
	''' Counts other rows with the same trimmed name, excluding the current SID so an edit that
	''' keeps its name passes. With lblSID "7", rows matching the name with SID 7 are ignored, and
	''' zero rows means True. If the query throws, Validated stays False.
	''' </summary>
	Private Function ValidateName() As Boolean
		Dim Validated As Boolean
		Try
			Dim sSQL As String
			Dim ds As DataSet

			sSQL = "SELECT SID FROM SI "
			sSQL &= "WHERE SIName = N'" & txtName.Text.Trim.Replace("'", "''") & "' AND "
			sSQL &= "SID <> " & CInt(lblSID.Text)

			ds = objHelp.GetDataSet(sSQL)

			Validated = (ds.Tables(0).Rows.Count = 0)

		Catch ex As Exception
			lblErrorMsg.Text &= ex.Message
			divError.Visible = True
		End Try

		Return Validated
	End Function
End Class
End Namespace
