' Lets a user split a software group's licence count (CAL) across departments and save the split.
' Page_Load puts the query-string id into lblID, and every SQL statement here reads its group id
' from that label. It then calls BindSoftwareGroup to fill the group name and total, and BindDept
' to fill the grid with each department's current allocation and install count. On save,
' ValidateCAL checks the grid total against lblCAL. cmdSave_Click then compares each row with its
' loaded value and calls Delete, Insert or Update, all inside one transaction.
Option Strict On
Option Explicit On 

Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.UI.WebControls

Namespace Software
	Public Class DeptCAL4SoftwareGroup
		Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

		'This call is required by the Web Form Designer.
		<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

		End Sub
		Protected WithEvents lblSoftwareGroup As System.Web.UI.WebControls.Label
		Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
		Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
		Protected WithEvents lblCAL As System.Web.UI.WebControls.Label
		Protected WithEvents lblAllocated As System.Web.UI.WebControls.Label
		Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
		Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
		Protected WithEvents lblID As System.Web.UI.WebControls.Label
		Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

		'NOTE: The following placeholder declaration is required by the Web Form Designer.
		'Do not delete or move it.
		Private designerPlaceholderDeclaration As System.Object

		Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
			'CODEGEN: This method call is required by the Web Form Designer
			'Do not modify it using the code editor.
			InitializeComponent()
		End Sub

#End Region

		''' <summary>
		''' Created anew in every Page_Load; all queries, statement execution and error logging go
		''' through it.
		''' </summary>
		Private objHelp As Helper
		Private UserName As String

		Private Sub BindDept()
			Try
				Dim strSQL As String
				' OrgCAL turns the null from a missing allocation row into 0, so saving can tell
				' "no row" from an existing allocation. Installed counts, for each department, the
				' computer/software pairs whose software belongs to this group.
				strSQL = "SELECT Depts.*, DeptSoftwareGroupCal.CAL, ISNULL(DeptSoftwareGroupCal.CAL, 0) AS OrgCAL, "
				strSQL &= "(SELECT COUNT(*) "
				strSQL &= "FROM Computers c INNER JOIN "
				strSQL &= "ComputerSoftware cs ON c.ComputerID = cs.ComputerID INNER JOIN "
				strSQL &= "Software s ON cs.SoftwareID = s.SoftwareID "
				strSQL &= "WHERE (c.DeptID = Depts.DeptID) AND "
				strSQL &= "(s.GroupID = " & lblID.Text & ")"
				strSQL &= ") AS Installed "
				strSQL &= "FROM Depts LEFT OUTER JOIN "
				' The GroupID test sits in the ON clause rather than WHERE, so departments with no
				' allocation for this group still appear, with a null CAL.
				strSQL &= "DeptSoftwareGroupCal ON Depts.DeptID = DeptSoftwareGroupCal.DeptID AND GroupID = " & lblID.Text
				strSQL &= " ORDER BY DeptName"
				Dim ds As DataSet = objHelp.GetDataSet(strSQL)
				Dim dt As DataTable = ds.Tables(0)
				' Sums the loaded allocations, for example OrgCAL 5, 0 and 3 gives 8; with no
				' department rows the label keeps its previous text.
				If dt.Rows.Count > 0 Then
					lblAllocated.Text = CStr(dt.Compute("sum(OrgCAL)", Nothing))
				End If
				dgItems.DataSource = ds
				dgItems.DataBind()
			Catch ex As Exception
				Dim strErrMsg As String = "读取软件群组纪录失败。"
				strErrMsg &= vbNewLine & vbNewLine
				strErrMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
				objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)
				' Appends rather than replaces, so failures from both bind methods show together.
				lblErrorMsg.Text &= ex.Message
				divError.Visible = True
			End Try
		End Sub

		Private Sub BindSoftwareGroup()
			Try
				Dim strSQL As String = "SELECT GroupName, CAL FROM SoftwareGroups WHERE GroupID = " & lblID.Text

				Dim dt As DataTable = objHelp.GetDataSet(strSQL).Tables(0)
				' With no matching group the labels stay as they were.
				If dt.Rows.Count > 0 Then
					Dim dr As DataRow = dt.Rows(0)

					lblSoftwareGroup.Text = CStr(dr("GroupName"))
					lblCAL.Text = CStr(dr("CAL"))
				End If

			Catch ex As Exception
				Dim strErrMsg As String = "读取软件群组纪录失败。"
				strErrMsg &= vbNewLine & vbNewLine
				strErrMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
				objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)
				lblErrorMsg.Text &= ex.Message
				divError.Visible = True
			End Try
		End Sub

		''' <summary>
		''' Removes this department's allocation row for the group and returns whatever Execute
		''' reports, running on the caller's connection and transaction.
		''' </summary>
		Private Function Delete(ByVal con As SqlConnection, ByVal trn As SqlTransaction, ByVal DeptID As Short) As Boolean
			Dim strSQL As String

			strSQL = "DELETE FROM DeptSoftwareGroupCal WHERE "
			strSQL &= "DeptID = " & CStr(DeptID) & " AND "
			strSQL &= "GroupID = " & lblID.Text

			Return objHelp.Execute(strSQL, con, trn)
		End Function

		''' <summary>
		''' Chosen only when the loaded value was 0, meaning no row or a zero row existed.
		''' </summary>
		Private Function Insert(ByVal con As SqlConnection, ByVal trn As SqlTransaction, ByVal DeptID As Short, ByVal CAL As Short) As Boolean
			Dim strSQL As String

			strSQL = "INSERT INTO DeptSoftwareGroupCal (DeptID, GroupID, CAL) "
			strSQL &= "VALUES ("
			strSQL &= CStr(DeptID) & ", "
			strSQL &= lblID.Text & ", "
			strSQL &= CStr(CAL)
			strSQL &= ")"

			Return objHelp.Execute(strSQL, con, trn)
		End Function

		Private Function Update(ByVal con As SqlConnection, ByVal trn As SqlTransaction, ByVal DeptID As Short, ByVal CAL As Short) As Boolean
			Dim strSQL As String

			strSQL = "UPDATE DeptSoftwareGroupCal SET CAL = " & CStr(CAL) & " WHERE "
			strSQL &= "DeptID = " & CStr(DeptID) & " AND "
			strSQL &= "GroupID = " & lblID.Text

			Return objHelp.Execute(strSQL, con, trn)
		End Function

		Private Function ValidateCAL() As Boolean
			' lblCAL holds the group total set at first load and restored from view state on
			' postback.
			Dim intCAL As Integer = CInt(lblCAL.Text)
			Dim intTextBoxValue As Integer
			Dim IDTemp As DataGridItem

			For Each IDTemp In dgItems.Items
				Dim txtCAL As TextBox = CType(IDTemp.Cells(1).FindControl("txtCAL"), TextBox)
				' Blank and non-integer entries add nothing to the sum.
				If txtCAL.Text <> "" Then
					Try
						intTextBoxValue = intTextBoxValue + Int32.Parse(txtCAL.Text)
					Catch ex As FormatException
					End Try
				End If
			Next

			' Example: total 10, entries 4 and 7 give 11, so the message is shown and the function
			' ends without Return, yielding the Boolean default False. A sum equal to the total
			' passes.
			If intTextBoxValue > intCAL Then
				Dim strErrMsg As String
				strErrMsg = "部门软件许可证分配数量是" & CStr(intTextBoxValue) & "，"
				strErrMsg = strErrMsg & "但可用许可证数量是" & CStr(intCAL) & "。"
				strErrMsg = strErrMsg & "請重新分配再贮存。"
				lblErrorMsg.Text = strErrMsg
				divError.Visible = True
			Else
				Return True
			End If
		End Function

		Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
			lblErrorMsg.Text = ""
			divError.Visible = False
			Dim ConnectionString As String = ConfigurationSettings.AppSettings("dsn")
			Dim SqlConnection As SqlConnection = New SqlConnection(ConnectionString)
			' Validation runs before the connection is opened, so a rejected split touches no
			' data.
			If ValidateCAL() = False Then
				Return
			End If
			Try
				SqlConnection.Open()
				' All row changes share this transaction, so either every department is saved or
				' none is.
				Dim trn As SqlTransaction = SqlConnection.BeginTransaction
				Try
					Dim DeptID As Short
					Dim IDTemp As DataGridItem
					For Each IDTemp In dgItems.Items
						DeptID = CShort(dgItems.DataKeys(IDTemp.ItemIndex))
						' Cell 2 shows OrgCAL as bound on first load, so "original" means the
						' value when the page was opened.
						Dim OrgCAL As Short = CShort(Int32.Parse(IDTemp.Cells(2).Text))
						Dim txtCAL As TextBox = CType(IDTemp.Cells(1).FindControl("txtCAL"), TextBox)
						' Blank, zero or non-numeric input deletes an existing allocation; nonzero
						' input inserts when OrgCAL was 0 and updates otherwise. Example: OrgCAL 3
						' with "5" updates, OrgCAL 0 with "2" inserts, OrgCAL 3 with "" deletes.
						' When both values are 0 the Update changes nothing.
						If txtCAL.Text = "" And OrgCAL <> 0 Then
							'插入(DeptID, GroupID, null) - > delete row
							Call Delete(SqlConnection, trn, DeptID)
						ElseIf txtCAL.Text <> "" Then
							If IsNumeric(txtCAL.Text) = True Then
								Dim NewCAL As Short = CShort(Int32.Parse(txtCAL.Text))
								If NewCAL = 0 And OrgCAL <> 0 Then
									'插入(DeptID, GroupID, 0) -> Delete row
									Call Delete(SqlConnection, trn, DeptID)
								ElseIf NewCAL <> 0 And OrgCAL = 0 Then
									'插入(DeptID, GroupID, 值)
									Call Insert(SqlConnection, trn, DeptID, NewCAL)
								Else
									'更新(DeptID, GroupID, 值)
									Call Update(SqlConnection, trn, DeptID, NewCAL)
								End If
							Else
								'插入(DeptID, GroupID, 0) -> Delete row
								If OrgCAL <> 0 Then
									Call Delete(SqlConnection, trn, DeptID)
								End If
							End If

						Else
							If OrgCAL <> 0 Then
								'插入(DeptID, GroupID, 0) -> Delete row
								Call Delete(SqlConnection, trn, DeptID)
							End If
						End If
					Next
					trn.Commit()
					' Set only after a successful commit.
					chkClose.Checked = True
				Catch ex As Exception
					' Undoes any rows already written earlier in the loop.
					trn.Rollback()
					Dim strErrMsg As String = "修改软件软件许可证分配数量纪录失败。"
					strErrMsg &= vbNewLine & vbNewLine
					strErrMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
					objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)
					lblErrorMsg.Text &= ex.Message
					divError.Visible = True
				Finally
					SqlConnection.Close()
				End Try
			Catch ex As Exception
				Dim strErrMsg As String = "修改软件软件许可证分配数量纪录失败。"
				strErrMsg &= vbNewLine & vbNewLine
				strErrMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
				objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)
				lblErrorMsg.Text &= ex.Message
				divError.Visible = True
				SqlConnection.Dispose()
			End Try
		End Sub

		Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
			' Header and footer items have ItemIndex -1 and contain no txtCAL box.
			If e.Item.ItemIndex >= 0 Then
				Dim txtCAL As TextBox = CType(e.Item.Cells(1).FindControl("txtCAL"), TextBox)
				txtCAL.Style.Add("width", "100%")
				' Runs the page's client-side checkValue on each box as it loses focus.
				txtCAL.Attributes.Add("onblur", "checkValue(this)")
			End If
		End Sub

		Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
			objHelp = New Helper
			UserName = Request.ServerVariables("REMOTE_USER")
			' Binding happens only on the first request; on postback the save relies on the grid
			' rows and labels kept in view state.
			If Not Page.IsPostBack Then
				If Request.QueryString("id") <> "" Then
					' Only a numeric id is copied into lblID, which every SQL statement
					' concatenates; otherwise nothing is bound.
					If IsNumeric(Request.QueryString("id")) Then
						lblID.Text = Request.QueryString("id")
						BindSoftwareGroup()
						BindDept()
					End If
				End If
			End If
		End Sub

	End Class

End Namespace
