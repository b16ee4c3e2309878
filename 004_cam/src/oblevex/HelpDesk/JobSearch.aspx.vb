Imports cam
Namespace Global.oblevex.HelpDesk
''' <summary>
''' Prepares the job search filter form. On the first request it styles the inputs and fills four
''' dropdowns from lookup tables, each with an extra "all" row of value 0. Postbacks do neither, so
''' the controls must keep their items and styles between requests.
''' </summary>
Public Class JobSearch
	Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Protected WithEvents cboStatus As System.Web.UI.WebControls.DropDownList
	Protected WithEvents cboSeverity As System.Web.UI.WebControls.DropDownList
	Protected WithEvents cboProblem As System.Web.UI.WebControls.DropDownList
	Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
	Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents txtFrom As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtTo As System.Web.UI.WebControls.TextBox
	Protected WithEvents lnkCalendarFrom As System.Web.UI.WebControls.HyperLink
	Protected WithEvents lnkCalendarTo As System.Web.UI.WebControls.HyperLink
	Protected WithEvents cboSolution As System.Web.UI.WebControls.DropDownList
	Protected WithEvents cboSI As System.Web.UI.WebControls.DropDownList
	Protected WithEvents cboPriority As System.Web.UI.WebControls.DropDownList
	Protected WithEvents txtComputer As System.Web.UI.WebControls.TextBox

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
	Private UserName As String

	''' <summary>
	''' Width 100% is added as inline style so each field fills its container. Only the two date
	''' boxes get the WhiteSmoke background.
	''' </summary>
	Private Sub AddAtributes()
		txtFrom.Style.Add("width", "100%")
		txtTo.Style.Add("width", "100%")
		txtComputer.Style.Add("width", "100%")
		cboProblem.Style.Add("width", "100%")
		cboSolution.Style.Add("width", "100%")
		cboSI.Style.Add("width", "100%")
		cboSeverity.Style.Add("width", "100%")
		cboPriority.Style.Add("width", "100%")
		cboStatus.Style.Add("width", "100%")
		txtFrom.BackColor = System.Drawing.Color.WhiteSmoke
		txtTo.BackColor = System.Drawing.Color.WhiteSmoke
	End Sub

	''' <summary>
	''' The UNION appends a synthetic row with ID 0 as the "all" choice. UNION also removes
	''' duplicate rows, and the ORDER BY sorts the combined result, so the synthetic row is placed
	''' by its text among the real names.
	''' </summary>
	Private Sub BindProblems()
		Try
			Dim strSQL As String
			strSQL = "SELECT SubCatID, SubCatName FROM ProblemSubCats "
			strSQL &= "UNION "
			strSQL &= "SELECT 0, N'< 全部 >'"
			strSQL &= "ORDER BY SubCatName"
			cboProblem.DataSource = objHelp.GetDataSet(strSQL)
			cboProblem.DataBind()
		Catch Ex As Exception
			Dim strErrMsg As String
			strErrMsg = "读取problem list 失败。"
			strErrMsg &= vbCrLf & vbCrLf
			strErrMsg &= Ex.Message & vbCrLf
			strErrMsg &= vbCrLf & Ex.StackTrace

			objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)

			' Appends to any earlier binder's message, so one failed query does not hide another.
			lblErrorMsg.Text &= Ex.Message
			divError.Visible = True
		End Try
	End Sub

	''' <summary>
	''' Same pattern as BindProblems, over the SI table, with 0 again used for the "all" row.
	''' </summary>
	Private Sub BindSI()
		Try
			Dim strSQL As String
			strSQL = "SELECT SID, SIName FROM SI "
			strSQL &= "UNION "
			strSQL &= "SELECT 0, N'< 全部 >'"
			strSQL &= "ORDER BY SIName"
			cboSI.DataSource = objHelp.GetDataSet(strSQL)
			cboSI.DataBind()
		Catch Ex As Exception
			Dim strErrMsg As String
			strErrMsg = "读取problem list 失败。"
			strErrMsg &= vbCrLf & vbCrLf
			strErrMsg &= Ex.Message & vbCrLf
			strErrMsg &= vbCrLf & Ex.StackTrace

			objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)

			lblErrorMsg.Text &= Ex.Message
			divError.Visible = True
		End Try
	End Sub

	''' <summary>
	''' Same pattern over SolutionSubCats, so the solution filter offers every subcategory plus the
	''' ID 0 row.
	''' </summary>
	Private Sub BindSolutions()
		Try
			Dim strSQL As String
			strSQL = "SELECT SubCatID, SubCatName FROM SolutionSubCats "
			strSQL &= "UNION "
			strSQL &= "SELECT 0, N'< 全部 >'"
			strSQL &= "ORDER BY SubCatName"
			cboSolution.DataSource = objHelp.GetDataSet(strSQL)
			cboSolution.DataBind()
		Catch Ex As Exception
			Dim strErrMsg As String
			strErrMsg = "读取解决方案记录失败。"
			strErrMsg &= vbCrLf & vbCrLf
			strErrMsg &= Ex.Message & vbCrLf
			strErrMsg &= vbCrLf & Ex.StackTrace

			objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)

			lblErrorMsg.Text &= Ex.Message
			divError.Visible = True
		End Try
	End Sub

	''' <summary>
	''' Adds two synthetic rows to the real statuses: ID 999 labelled as not finished and ID 0 as
	''' all. Whatever reads cboStatus sees these IDs alongside the real StatusID values.
	''' </summary>
	Private Sub BindStatus()
		Try
			Dim strSQL As String
			strSQL = "SELECT StatusID, Status FROM JobStatuses "
			strSQL &= "UNION "
			strSQL &= "SELECT 999, N'< 未完成 >' "
			strSQL &= "UNION "
			strSQL &= "SELECT 0, N'< 全部 >'"
			strSQL &= "ORDER BY Status"
			cboStatus.DataSource = objHelp.GetDataSet(strSQL)
			cboStatus.DataBind()
		Catch Ex As Exception
			Dim strErrMsg As String
			strErrMsg = "读取服务记录状态失败。"
			strErrMsg &= vbCrLf & vbCrLf
			strErrMsg &= Ex.Message & vbCrLf
			strErrMsg &= vbCrLf & Ex.StackTrace

			objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)

			lblErrorMsg.Text &= Ex.Message
			divError.Visible = True
		End Try
	End Sub

	''' <summary>
	''' objHelp and UserName are rebuilt on every request because fields do not survive between page
	''' instances. The lookups run only on the first load.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		objHelp = New Helper
		UserName = Request.ServerVariables("REMOTE_USER")

		If Not Page.IsPostBack Then
			' Styling is applied before binding. Neither step reads the other's output, so their
			' order does not matter.
			AddAtributes()
			BindProblems()
			BindSI()
			BindSolutions()
			BindStatus()
		End If
	End Sub

End Class
End Namespace
