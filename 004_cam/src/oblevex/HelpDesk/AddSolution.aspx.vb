Option Strict On
Option Explicit On 

Imports cam
Imports System.Web.UI.WebControls

Namespace Global.oblevex.HelpDesk
''' <summary>
''' Lets a user attach solution subcategories to one service job. Page_Load reads JobID, checks
''' permission and binds the grid. On postback, cmdSave_Click inserts each checked row through Save
''' and writes one log entry.
''' </summary>
Public Class AddSolution
	Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
	Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
	Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
	Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
	''' <summary>
	''' Holds the job ID that BindGrid and Save splice directly into SQL text. Page_Load copies the
	''' query value here only when it passes IsNumeric.
	''' </summary>
	Protected WithEvents lblJobID As System.Web.UI.WebControls.Label

	'NOTE: The following placeholder declaration is required by the Web Form Designer.
	'Do not delete or move it.
	Private designerPlaceholderDeclaration As System.Object

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

	Private objHelp As Helper
	''' <summary>
	''' Taken from REMOTE_USER on every request and passed with each AddSysLog entry.
	''' </summary>
	Private UserName As String

	''' <summary>
	''' Lists only subcategories not yet linked to this job. JobID sits in the join condition rather
	''' than the WHERE, so every subcategory is kept and IS NULL drops those with a matching
	''' JobSolutions row. Example: subcategories 1, 2 and 3, with 2 already on the job, show rows 1
	''' and 3.
	''' </summary>
	Private Sub BindGrid()
		Try
			Dim strSQL As String
			strSQL = "SELECT SolutionSubCats.SubCatID, SolutionSubCats.SubCatName "
			strSQL &= "FROM SolutionSubCats LEFT OUTER JOIN "
			strSQL &= "JobSolutions ON SolutionSubCats.SubCatID = JobSolutions.SubCatID AND "
			strSQL &= "JobID = " & lblJobID.Text
			strSQL &= " WHERE JobSolutions.SubCatID IS NULL"
			dgItems.DataSource = objHelp.GetDataSet(strSQL)
			dgItems.DataBind()
		Catch Ex As Exception
			Dim strErrMsg As String
			strErrMsg = "读取解决方案记录失败。"
			strErrMsg &= vbCrLf & vbCrLf
			strErrMsg &= Ex.Message & vbCrLf
			strErrMsg &= vbCrLf & Ex.StackTrace

			objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)

			' Appends rather than replaces, so several failures in one request pile up in the same
			' label.
			lblErrorMsg.Text &= Ex.Message
			divError.Visible = True
		End Try
	End Sub

	Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
		Dim chk As CheckBox
		Dim strErrMsg As String = ""
		Dim blnFailed As Boolean = False
		lblErrorMsg.Text = ""
		divError.Visible = False

		Dim strMsgText As String = "新增以下解决方案至服务记录 '" & lblJobID.Text & "'"
		strMsgText &= vbCrLf & vbCrLf

		Dim item As DataGridItem
		For Each item In dgItems.Items
			' Relies on the item template putting the checkbox as the second control of the first
			' cell; DirectCast throws if the layout differs. DataKeys supplies the SubCatID of the
			' same row.
			chk = DirectCast(item.Cells(0).Controls(1), CheckBox)
			Dim intSubCatID As Integer = CInt(dgItems.DataKeys(item.ItemIndex))

			If chk.Checked Then
				' Reset for each checked row so a previous row's error text is not appended again.
				strErrMsg = ""
				strMsgText &= item.Cells(1).Text
				If Save(intSubCatID, strErrMsg) Then
					strMsgText &= " 成功"
				Else
					strMsgText &= " 失败"
					blnFailed = True
				End If
				strMsgText &= vbCrLf

				If strErrMsg <> "" Then
					strMsgText &= strErrMsg
				End If
			End If
		Next

		' One modification entry is written per click, even when no box was checked and the text
		' holds only the heading.
		objHelp.AddSysLog(strMsgText, SysLogCategory.Modification, UserName)

		' Left unchecked if any insert failed.
		chkClose.Checked = Not blnFailed
	End Sub

	''' <summary>
	''' Runs before cmdSave_Click on a postback, so objHelp and UserName are already set when the
	''' handler uses them.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		objHelp = New Helper
		UserName = Request.ServerVariables("REMOTE_USER")

		If Not Page.IsPostBack Then
			If Not Request.QueryString("JobID") Is Nothing Then
				If IsNumeric(Request.QueryString("JobID")) Then
					lblJobID.Text = Request.QueryString("JobID")
				End If
			End If

			' On denial the grid and button are hidden, and Secure has already shown and logged
			' the message.
			If Not Secure() Then
				dgItems.Visible = False
				cmdSave.Visible = False
			Else
				BindGrid()
			End If
		End If
	End Sub

	''' <summary>
	''' Returns Execute's result. On an exception the function keeps its default False, and ErrMsg
	''' receives the message and stack trace for the caller's log text.
	''' </summary>
	Private Function Save(ByVal SubCatID As Integer, ByRef ErrMsg As String) As Boolean
		Dim strSQL As String

		Try
			strSQL = "INSERT INTO JobSolutions (JobID, SubCatID) "
			strSQL &= "VALUES (" & lblJobID.Text & ", " & SubCatID.ToString & ")"
			Save = objHelp.Execute(strSQL)
		Catch Ex As Exception
			ErrMsg = Ex.Message & vbCrLf & vbCrLf & Ex.StackTrace
			lblErrorMsg.Text &= Ex.Message
			divError.Visible = True
		End Try
	End Function

	''' <summary>
	''' Writes a security log entry when ServiceCallEdit is missing. If an exception is caught, no
	''' Return runs, so the result is the default False.
	''' </summary>
	Private Function Secure() As Boolean
		Try
			Dim objSecurity As Security = New Security
			If Not objSecurity.GetPermission(Task.ServiceCallEdit) Then
				lblErrorMsg.Text = "新增解决方案至服务记录被拒绝"
				divError.Visible = True
				Dim strErrMsg As String = "新增解决方案至服务记录被拒绝。"
				objHelp.AddSysLog(strErrMsg, SysLogCategory.Security, UserName)
				Return False
			Else
				Return True
			End If
		Catch Ex As Exception
			lblErrorMsg.Text &= Ex.Message
			divError.Visible = True
		End Try
	End Function

End Class
End Namespace
