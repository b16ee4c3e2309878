' Shows the scan log entries of one chosen computer within a range of months, and the items of
' whichever entry the user selects. On first load the page reads the earliest and latest log times
' into dsLog, fills the month and year lists from them, then reuses dsLog for the computer names,
' so that order matters. A search runs BindLog and then BindItems, while selecting a log row
' rebinds only the items. Each data read that fails is written to the system log through Helper
' and its message is shown in divError.
Imports System.Web.UI.WebControls

Namespace Computer

Public Class Log
	Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
	Protected WithEvents cboFromMonth As System.Web.UI.WebControls.DropDownList
	Protected WithEvents cboName As System.Web.UI.WebControls.DropDownList
	Protected WithEvents cboToMonth As System.Web.UI.WebControls.DropDownList
	Protected WithEvents cboToYear As System.Web.UI.WebControls.DropDownList
	Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
	Protected WithEvents dgLog As System.Web.UI.WebControls.DataGrid
	Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
	Protected WithEvents trLog As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents cmdClearLog As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents txtFind As System.Web.UI.WebControls.TextBox
	Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmdFind As System.Web.UI.WebControls.Button
    Protected WithEvents cboFromYear As System.Web.UI.WebControls.DropDownList

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

	''' <summary>
	''' dsLog first holds the MinLog/MaxLog row read by GetLogDates, then BindNames replaces it with
	''' the computer names.
	''' </summary>
	Dim objHelp As Helper
	Dim UserName As String
	Dim dsLog As DataSet
	''' <summary>
	''' Holds the first-cell text of the previous row while dgLog binds, so repeated values can be
	''' blanked.
	''' </summary>
	Dim preLogDate As String = ""

	Private Sub BindItems()
		Try
			Dim strSQL As String = "SELECT * FROM ScanLogItems "
			' With no row selected, the items grid is bound with LogID 0 instead of a selected
			' row's key.
			If dgLog.SelectedIndex < 0 Then
				strSQL &= "WHERE LogID = 0 "
			Else
				' Uses the data key of the selected log row.
				strSQL &= "WHERE LogID = " & dgLog.DataKeys(dgLog.SelectedIndex)
			End If
			strSQL &= " ORDER BY ItemID"

			dgItems.DataSource = objHelp.GetDataSet(strSQL)
			dgItems.DataBind()
		Catch ex As Exception
			Dim strException As String = "读取计算机日志明细失败。"
			strException &= vbCrLf & vbCrLf
			strException &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
			objHelp.AddSysLog(strException, SysLogCategory.Error, UserName)

			lblErrorMsg.Text &= ex.Message
			divError.Visible = True
		End Try
	End Sub

	Private Sub BindLog()
		Try
			Dim strSQL As String = "SELECT * FROM ScanLog "
			' Single quotes are doubled so that the name stays inside the string literal.
			strSQL &= "WHERE (ComputerName = '" & Replace(cboName.SelectedItem.Value, "'", "''") & "') AND "
			' BindLogFilter returns a clause that ends with a space, so the ORDER BY that follows
			' is separated from it.
			strSQL &= BindLogFilter()
			strSQL &= "ORDER BY LogTime DESC"

			dgLog.DataSource = objHelp.GetDataSet(strSQL)
			dgLog.DataBind()
		Catch ex As Exception
			Dim strException As String = "读取计算机日志失败。"
			strException &= vbCrLf & vbCrLf
			strException &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
			objHelp.AddSysLog(strException, SysLogCategory.Error, UserName)

			lblErrorMsg.Text &= ex.Message
			divError.Visible = True
		End Try
	End Sub

	Private Function BindLogFilter() As String
		Dim strFromDate, strToDate As String
		' Each end of the range starts as the first day of the chosen month.
		strFromDate = cboFromYear.SelectedItem.Value & "-" & cboFromMonth.SelectedItem.Value & "-" & "1"
		strToDate = cboToYear.SelectedItem.Value & "-" & cboToMonth.SelectedItem.Value & "-" & "1"

		Dim FromDate, ToDate As Date
		FromDate = Convert.ToDateTime(strFromDate)
		ToDate = Convert.ToDateTime(strToDate)
		' A reversed range is swapped: From month 5 and To month 2 of the same year become a range
		' from the start of month 2 to the end of month 5.
		If FromDate > ToDate Then
			Dim dateTemp As Date
			dateTemp = FromDate
			FromDate = ToDate
			ToDate = dateTemp
		End If
		'最后一个月的最后一秒。
		ToDate = ToDate.AddMonths(1)
		ToDate = ToDate.AddSeconds(-1)

		strFromDate = FromDate.ToString("yyyy-MM-dd")
		strToDate = ToDate.ToString("yyyy-MM-dd HH:mm:ss")

		' BETWEEN includes both ends, so logs on the first day and in the final second both match.
		Return "(LogTime BETWEEN '" & strFromDate & "' AND '" & strToDate & "') "
	End Function

	Private Sub BindMonths(ByVal Combo As DropDownList)
		Dim month As Integer
		For month = 1 To 12
			' Each item shows the abbreviated month name and carries the month number 1 to 12 as
			' its value.
			Combo.Items.Add(New ListItem(Convert.ToDateTime(CStr(month) & "/1/2000").ToString("MMM"), CStr(month)))
		Next
	End Sub

	Private Sub BindNames()
		Try
			Dim strSQL As String = "SELECT DISTINCT ComputerName FROM ScanLog"
			dsLog = objHelp.GetDataSet(strSQL)

			With dsLog.Tables(0)
				' Adds a blank name, which cmdFind_Click treats as no computer chosen.
				Dim dr As DataRow = .NewRow
				dr(0) = ""
				.Rows.Add(dr)

				Dim dv As DataView = .DefaultView
				dv.Sort = "ComputerName"
				With cboName
					.DataSource = dv
					.DataBind()
				End With
			End With
		Catch ex As Exception
			Dim strException As String = "读取计算机名称失败。"
			strException &= vbCrLf & vbCrLf
			strException &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
			objHelp.AddSysLog(strException, SysLogCategory.Error, UserName)

			lblErrorMsg.Text &= ex.Message
			divError.Visible = True
		End Try
	End Sub

	Private Sub BindYears(ByVal Combo As DropDownList)
		Dim intMax, intMin, year As Integer

		' If GetLogDates failed, dsLog is Nothing and the year lists stay empty.
		If dsLog Is Nothing Then Return
		With dsLog.Tables(0).Rows
			If .Count > 0 Then
				' A null MinLog or MaxLog leaves that bound at 0.
				If Not .Item(0).IsNull("MinLog") Then
					intMin = Convert.ToDateTime(.Item(0).Item("MinLog")).Year
				End If
				If Not .Item(0).IsNull("MaxLog") Then
					intMax = Convert.ToDateTime(.Item(0).Item("MaxLog")).Year
				End If

				' Adds one item for each year from the earliest log to the latest, both included.
				For year = intMin To intMax
					Combo.Items.Add(New ListItem(CStr(year), CStr(year)))
				Next
			End If
		End With
	End Sub

	Private Sub cmdFind_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdFind.Click
		lblErrorMsg.Text = ""
		divError.Visible = False

		' A blank name stops the search and leaves the log row hidden.
		If cboName.SelectedItem.Value = "" Then Return
		trLog.Visible = True
		' Clears the selection so that BindItems does not use an index from the earlier result.
		dgLog.SelectedIndex = -1

		BindLog()
		BindItems()
	End Sub

	Private Sub GetLogDates()
		Try
			Dim strSQL As String = "SELECT MIN(LogTime) AS MinLog, MAX(LogTime) AS MaxLog FROM ScanLog"

			dsLog = objHelp.GetDataSet(strSQL)
		Catch ex As Exception
			Dim strException As String = "读取计算机日志日期失败。"
			strException &= vbCrLf & vbCrLf
			strException &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
			objHelp.AddSysLog(strException, SysLogCategory.Error, UserName)

			lblErrorMsg.Text &= ex.Message
			divError.Visible = True
		End Try
	End Sub

	Private Sub dgLog_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgLog.ItemDataBound
		' Header and footer items have a negative ItemIndex.
		If e.Item.ItemIndex < 0 Then Return
		Dim lnk As LinkButton
		' The text matches the previous row only when equal values are adjacent, which the LogTime
		' DESC order provides.
		lnk = e.Item.Cells(0).Controls(0)
		If lnk.Text = preLogDate Then
			lnk.Text = ""
		Else
			preLogDate = lnk.Text
		End If
	End Sub

	Private Sub dgLog_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgLog.ItemCommand
		lblErrorMsg.Text = ""
		divError.Visible = False

		' The row is selected for any command, but only Select rebinds the items.
		dgLog.SelectedIndex = e.Item.ItemIndex
		If e.CommandName = "Select" Then
			BindItems()
		End If
	End Sub

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		objHelp = New Helper
		UserName = Request.ServerVariables("REMOTE_USER")

		If Page.IsPostBack = False Then
			'Put user code to initialize the page here
			Secure()
			trLog.Visible = False
			' Must run before BindYears, which reads MinLog and MaxLog from dsLog.
			GetLogDates()

			BindMonths(cboFromMonth)
			BindMonths(cboToMonth)
			BindYears(cboFromYear)
			BindYears(cboToYear)
			BindNames()

			' If today's year is not in the list, every year item is left deselected.
			SetIndex(cboFromMonth, Date.Today.Month)
			SetIndex(cboFromYear, Date.Today.Year)
			SetIndex(cboToMonth, Date.Today.Month)
			SetIndex(cboToYear, Date.Today.Year)

			' A name in the query string preselects that computer and runs the search at once.
			If Not Request.QueryString("name") Is Nothing Then
				SetIndex(cboName, Request.QueryString("name"))
				cmdFind_Click(sender, e)
			End If
		Else
			' The checkbox triggers one search per post back and is then cleared.
			If chkReload.Checked Then
				chkReload.Checked = False
				cmdFind_Click(sender, e)
			End If
		End If
	End Sub

	Private Sub Secure()
		Try
			Dim objSecurity As New Security
			' The clear button is shown only to users who have the LogDelete permission.
			cmdClearLog.Visible = objSecurity.GetPermission(Task.LogDelete)
		Catch ex As Exception
			lblErrorMsg.Text &= ex.Message
			divError.Visible = True
		End Try
	End Sub

	Private Sub SetIndex(ByVal Combo As DropDownList, ByVal Value As Object)
		Dim item As ListItem
		For Each item In Combo.Items
			' Every item is set or cleared, and the late-bound comparison lets an Integer such as
			' the month match its string value.
			item.Selected = (item.Value = Value)
		Next
	End Sub
End Class

End Namespace
