' Runs an administration page for system settings, the table of allowed IP ranges and a license
' usage summary. On first load, Secure sets which rows and controls the user may see and use,
' after which the IP grid is bound, license figures are shown and the radio lists are filled from
' stored settings. Each settings control posts back to its own handler, which checks the
' ConfigEdit permission again, saves one value through Helper.SaveConfig and redirects on success.
' Deleting IP ranges goes from cmdDelete_Click through DeleteClick and Delete per checked row,
' then writes a system log entry, may send an email and rebinds the grid.
Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Security.Principal

Public Class SysConfig
	Inherits System.Web.UI.Page

	''' <summary>
	''' Created at the start of each Page_Load, before any handler runs, and used for every database
	''' read, save and log call on the page.
	''' </summary>
	Private objHelp As Helper
	''' <summary>
	''' Taken from REMOTE_USER on each request and recorded with every log entry and in the email
	''' alert.
	''' </summary>
	Private UserName As String
	''' <summary>
	''' Set by Secure on first load only; in this class it drives only the visibility of trBuildHTA.
	''' </summary>
	Private CanEditConfig As Boolean

	Protected WithEvents dgIP As System.Web.UI.WebControls.DataGrid
	Protected WithEvents lnkScanMe As System.Web.UI.WebControls.HyperLink
	Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
	Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
	Protected WithEvents tblAction As System.Web.UI.HtmlControls.HtmlTable
	Protected WithEvents trNew As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents trDel As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents lblAuthorized As System.Web.UI.WebControls.Label
	Protected WithEvents lblUsed As System.Web.UI.WebControls.Label
	Protected WithEvents lblLicenseStatus As System.Web.UI.WebControls.Label
	Protected WithEvents trBuildHTA As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents trConfig As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents trLicense As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents chkScan As System.Web.UI.WebControls.CheckBox
	Protected WithEvents rdoDefaultView As System.Web.UI.WebControls.RadioButtonList
	Protected WithEvents rdoComputerLookup As System.Web.UI.WebControls.RadioButtonList
	Protected WithEvents rdoShowComputerFootNote As System.Web.UI.WebControls.RadioButtonList
	Protected WithEvents txtFootNote As System.Web.UI.WebControls.TextBox
	Protected WithEvents trShowFootNote As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents trFootNote As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents rdoComputerShowOwnerName As System.Web.UI.WebControls.RadioButtonList
	Protected WithEvents trShowOwnerName As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents rdoOS2Software As System.Web.UI.WebControls.RadioButtonList
	Protected WithEvents trOS2Software As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents trOverwriteSerialNo As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents rdoOverwriteSerialNo As System.Web.UI.WebControls.RadioButtonList
	Protected WithEvents rdoHidePatch As System.Web.UI.WebControls.RadioButtonList
	Protected WithEvents trHidePatch As System.Web.UI.HtmlControls.HtmlTableRow
	Protected WithEvents cmdDelete As System.Web.UI.WebControls.LinkButton

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
	End Sub

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#Region " Methods Only Related To IP Filter section "

	''' <summary>
	''' Fills dgIP with one row per IPRanges record, each with IP and mask columns.
	''' </summary>
	Private Sub BindIP()

		Try
			Dim sql As String = "SELECT "
			sql &= "CAST(IP1 AS VARCHAR(3)) + '.' + CAST(IP2 AS VARCHAR(3)) + '.' + CAST(IP3 AS VARCHAR(3)) + '.' + CAST(IP4 AS VARCHAR(3)) AS IP, "
			sql &= "CAST(Mask1 AS VARCHAR(3)) + '.' + CAST(Mask2 AS VARCHAR(3)) + '.' + CAST(Mask3 AS VARCHAR(3)) + '.' + CAST(Mask4 AS VARCHAR(3)) AS Mask "
			sql &= "FROM IPRanges "

			Dim ds As DataSet = objHelp.GetDataSet(sql)
			dgIP.DataSource = ds
			dgIP.DataBind()

		Catch ex As Exception
			Dim Message As String = "读取IP过滤记录失败。"
			Message &= vbCrLf & vbCrLf
			Message &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace

			objHelp.AddSysLog(Message, SysLogCategory.Error, UserName)

			Me.lblErrorMsg.Text &= ex.Message
			Me.divError.Visible = True
		End Try

	End Sub

	''' <summary>
	''' The delete permission is checked again on the server at postback, because the button's event
	''' can still arrive even when the row was shown.
	''' </summary>
	Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click

		Dim objSec As Security = New Security()
		Dim HasPermission As Boolean = objSec.GetPermission(Task.IPFilterDelete)

		If HasPermission Then
			DeleteClick()
		Else
			Me.lblErrorMsg.Text = "删除IP过滤记录被拒绝"
			Me.divError.Visible = True

			' On denial the delete row and the checkbox column are hidden, and ToggleActionTable
			' runs next so the action table is hidden too if the add row is also hidden.
			Me.trDel.Visible = False
			Me.dgIP.Columns(0).Visible = Me.trDel.Visible
			ToggleActionTable()

			Dim Message As String = "删除IP过滤记录被拒绝。"
			objHelp.AddSysLog(Message, SysLogCategory.Security, UserName)
		End If

	End Sub

	''' <summary>
	''' Returns the result of Helper.Execute; when an exception occurs, the function returns False
	''' and the error text is appended to ErrMsg, which the caller shares across every row.
	''' </summary>
	Private Function Delete(ByVal IPAddress As String, ByRef ErrMsg As String) As Boolean

		Try
			Dim IPs() As String = IPAddress.Split("."c)

			Dim sql As String = "DELETE FROM IPRanges WHERE "
			sql &= "IP1 = " & CInt(IPs(0)) & "AND "
			sql &= "IP2 = " & CInt(IPs(1)) & "AND "
			sql &= "IP3 = " & CInt(IPs(2)) & "AND "
			sql &= "IP4 = " & CInt(IPs(3))
			Delete = objHelp.Execute(sql)

		Catch ex As Exception
			ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace

			Me.lblErrorMsg.Text &= ex.Message
			Me.divError.Visible = True
		End Try

	End Function

	''' <summary>
	''' Walks every grid row, deletes the checked ones, and gathers two texts: an HTML list for the
	''' email and a plain text summary for the log.
	''' </summary>
	Private Sub DeleteClick()

		Dim cbMark As CheckBox
		Dim ErrMsg As String
		Dim dgItem As DataGridItem
		Dim strIPAddress As String
		Dim lnkIPAddress As HyperLink

		Dim lc As SysLogCategory = SysLogCategory.Security
		Dim Message As String = ""
		Me.lblErrorMsg.Text = ""
		Me.divError.Visible = False

		Dim strLog As String = "删除以下IP过滤记录"
		strLog &= vbCrLf & vbCrLf

		For Each dgItem In Me.dgIP.Items
			' The checkbox is the second control in the first cell, the same position
			' dgIP_ItemDataBound uses; the IP text is read from the hyperlink in the second cell.
			cbMark = dgItem.Cells(0).Controls(1)
			lnkIPAddress = dgItem.Cells(1).Controls(0)
			strIPAddress = lnkIPAddress.Text

			If cbMark.Checked Then
				Message &= strIPAddress & " (" & dgItem.Cells(2).Text & ")<br>"
				If Delete(strIPAddress, ErrMsg) Then
					strLog &= strIPAddress & " --> 成功" & vbCrLf
				Else
					strLog &= strIPAddress & " --> 失败" & vbCrLf
				End If
			End If
		Next

		strLog &= vbCrLf

		' If any row produced error text, the log entry is raised to the Error category and no
		' email is sent; otherwise the email lists every checked row.
		If ErrMsg <> "" Then
			strLog &= ErrMsg
			lc = SysLogCategory.Error
		Else
			SendMail(Message)
		End If

		objHelp.AddSysLog(strLog, lc, UserName)

		' Rebinding after the deletes makes the grid show the table's current contents, without
		' the rows just removed.
		BindIP()

	End Sub

	''' <summary>
	''' Replaces the literal value text "true" or "false" in the second cell's hyperlink, compared
	''' without regard to case, with display words; any other value is left as it is.
	''' </summary>
	Private Sub dgConfig_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)

		' Header and footer items have an ItemIndex of -1, so only data rows are changed.
		If e.Item.ItemIndex >= 0 Then
			Dim lnkValue As HyperLink = CType(e.Item.Cells(1).Controls(0), HyperLink)
			If lnkValue.Text.ToLower = "true" Then lnkValue.Text = "是" Else If lnkValue.Text.ToLower = "false" Then lnkValue.Text = "否"
		End If

	End Sub

	Private Sub dgIP_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgIP.ItemDataBound

		' Only data rows carry the checkbox, which gets a client click handler to recolor its
		' cell.
		If e.Item.ItemIndex >= 0 Then
			Dim chk As CheckBox = CType(e.Item.Cells(0).Controls(1), CheckBox)
			chk.Attributes.Add("onclick", "setTDColor(this)")
		End If

	End Sub

#End Region

	''' <summary>
	''' Reads the authorized and used counts from License after Validate and shows a usage
	''' percentage; any failure is only shown on the page, not logged.
	''' </summary>
	Private Sub GetLicenseInfo()

		Try
			Dim l As License = New License
			l.Validate()
			Me.lblAuthorized.Text = l.Authorized
			Me.lblUsed.Text = l.Used

			' When usage has reached the limit the text is red; this branch also covers Authorized
			' being 0 with Used 0, so the division below never runs with a zero divisor.
			If l.Used >= l.Authorized Then
				Me.lblLicenseStatus.Text = "用戶证用量已达100%"
				Me.lblLicenseStatus.ForeColor = Color.Red
			Else
				' The ratio is formatted as a percent with two decimals, so 45 used of 60
				' authorized shows as 75.00 percent.
				Me.lblLicenseStatus.Text = (l.Used / l.Authorized).ToString("P2")
				Me.lblLicenseStatus.ForeColor = Color.Black
			End If

		Catch ex As Exception
			Me.lblErrorMsg.Text &= ex.Message
			Me.divError.Visible = True
		End Try

	End Sub

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

		objHelp = New Helper()
		UserName = Request.ServerVariables("REMOTE_USER")

		' Settings are read and controls prepared only on the first request; on postback the
		' controls keep their posted state.
		If Not Me.Page.IsPostBack Then
			Me.txtFootNote.Style.Add("width", "100%")

			'Execute Security script to call related security function to take care of this page load
			'like ASP use security.asp in #include
			Secure()
			BindIP()

			GetLicenseInfo()

			' Each two item radio list uses item 0 for True and item 1 for False; the stored text
			' is converted to Boolean, and the second item is always the opposite of the first.
			Me.rdoComputerLookup.Items(0).Selected = CType(objHelp.GetDefaultValue(Config.FindComputerNameBySerialNo), Boolean)
			Me.rdoComputerLookup.Items(1).Selected = Not Me.rdoComputerLookup.Items(0).Selected

			' The stored view name is compared without regard to case, so any value other than
			' "classic" selects the second item.
			Me.rdoDefaultView.Items(0).Selected = objHelp.GetDefaultValue(Config.DefaultView4ComputerList).ToLower = "classic"
			Me.rdoDefaultView.Items(1).Selected = Not Me.rdoDefaultView.Items(0).Selected

			' Each of these optional settings has its row made visible only when a value is stored
			' for it, so an empty value leaves the row as the markup set it.
			If objHelp.GetDefaultValue(Config.OverwriteSerialNo) <> "" Then
				Me.trOverwriteSerialNo.Visible = True
				Me.rdoOverwriteSerialNo.Items(0).Selected = CType(objHelp.GetDefaultValue(Config.OverwriteSerialNo), Boolean)
				Me.rdoOverwriteSerialNo.Items(1).Selected = Not Me.rdoOverwriteSerialNo.Items(0).Selected
			End If

			If objHelp.GetDefaultValue(Config.IncludeOS2Software) <> "" Then
				Me.trOS2Software.Visible = True
				Me.rdoOS2Software.Items(0).Selected = CType(objHelp.GetDefaultValue(Config.IncludeOS2Software), Boolean)
				Me.rdoOS2Software.Items(1).Selected = Not Me.rdoOS2Software.Items(0).Selected
			End If

			If objHelp.GetDefaultValue(Config.ComputerShowOwnerName) <> "" Then
				Me.trShowOwnerName.Visible = True
				Me.rdoComputerShowOwnerName.Items(0).Selected = CType(objHelp.GetDefaultValue(Config.ComputerShowOwnerName), Boolean)
				Me.rdoComputerShowOwnerName.Items(1).Selected = Not Me.rdoComputerShowOwnerName.Items(0).Selected
			End If

			If objHelp.GetDefaultValue(Config.ShowComputerFootNote) <> "" Then
				Me.trShowFootNote.Visible = True
				Me.trFootNote.Visible = True
				Me.rdoShowComputerFootNote.Items(0).Selected = CType(objHelp.GetDefaultValue(Config.ShowComputerFootNote), Boolean)
				Me.rdoShowComputerFootNote.Items(1).Selected = Not Me.rdoShowComputerFootNote.Items(0).Selected
				' The footnote text is loaded only inside this branch, so it appears only when the
				' show footnote setting has a value.
				Me.txtFootNote.Text = objHelp.GetDefaultValue(Config.ComputerFootNote)
			End If

			'Add for Hide Windows security update and patch from computer page
			If objHelp.GetDefaultValue(Config.HideWindowsUpdateAndSecurityPatch) <> "" Then
				Me.trHidePatch.Visible = True
				Me.rdoHidePatch.Items(0).Selected = CType(objHelp.GetDefaultValue(Config.HideWindowsUpdateAndSecurityPatch), Boolean)
				Me.rdoHidePatch.Items(1).Selected = Not Me.rdoHidePatch.Items(0).Selected
			End If
		Else
			' On postback the hidden reload checkbox, when set, is cleared and the grid and
			' license figures are refreshed once.
			If Me.chkReload.Checked Then
				Me.chkReload.Checked = False
				BindIP()
				GetLicenseInfo()
			End If
		End If

	End Sub

	''' <summary>
	''' Stores "True" or "False" from item 0, the same form Page_Load converts back with CType to
	''' Boolean.
	''' </summary>
	Private Sub rdoComputerLookup_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoComputerLookup.SelectedIndexChanged

		Me.lblErrorMsg.Text = ""
		Me.divError.Visible = False

		Dim objSec As Security = New Security()
		Dim HasPermission As Boolean = objSec.GetPermission(Task.ConfigEdit)
		If HasPermission Then
			' The redirect ends the request, so the page is shown again only when the save fails
			' or permission is denied.
			If objHelp.SaveConfig(Config.FindComputerNameBySerialNo, Me.rdoComputerLookup.Items(0).Selected.ToString) Then Response.Redirect("default.aspx")
		Else
			Me.lblErrorMsg.Text = "修改计算机列表的预设观看形式被拒绝"
			Me.divError.Visible = True

			' On denial the list itself is hidden and a Security category log entry is written.
			Me.rdoComputerLookup.Visible = False

			Dim Message As String = "修改计算机列表的预设观看形式被拒绝。"
			objHelp.AddSysLog(Message, SysLogCategory.Security, UserName)
		End If

	End Sub

	''' <summary>
	''' Follows the same check, save and redirect steps as the other settings handlers, for the
	''' owner name setting.
	''' </summary>
	Private Sub rdoComputerShowOwnerName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoComputerShowOwnerName.SelectedIndexChanged

		Me.lblErrorMsg.Text = ""
		Me.divError.Visible = False

		Dim objSec As Security = New Security()
		Dim HasPermission As Boolean = objSec.GetPermission(Task.ConfigEdit)
		If HasPermission Then
			If objHelp.SaveConfig(Config.ComputerShowOwnerName, Me.rdoComputerShowOwnerName.Items(0).Selected.ToString) Then Response.Redirect("default.aspx")
		Else
			Me.lblErrorMsg.Text = "修改在计算机显示的使用者设定被拒绝"
			Me.divError.Visible = True

			Me.rdoComputerShowOwnerName.Visible = False

			Dim Message As String = "修改在计算机显示的使用者设定被拒绝。"
			objHelp.AddSysLog(Message, SysLogCategory.Security, UserName)
		End If

	End Sub

	''' <summary>
	''' Saves the view name as text, not as a Boolean: "Console" when the second item is selected,
	''' else "Classic".
	''' </summary>
	Private Sub rdoDefaultView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoDefaultView.SelectedIndexChanged

		Me.lblErrorMsg.Text = ""
		Me.divError.Visible = False

		Dim objSec As Security = New Security()
		Dim HasPermission As Boolean = objSec.GetPermission(Task.ConfigEdit)

		Dim ViewMode As String = "Classic"
		If Me.rdoDefaultView.Items(1).Selected Then ViewMode = "Console"

		If HasPermission Then
			If objHelp.SaveConfig(Config.DefaultView4ComputerList, ViewMode) Then Response.Redirect("default.aspx")
		Else
			Me.lblErrorMsg.Text = "修改计算机列表的预设观看形式被拒绝"
			Me.divError.Visible = True

			Me.rdoDefaultView.Visible = False

			Dim Message As String = "修改计算机列表的预设观看形式被拒绝。"
			objHelp.AddSysLog(Message, SysLogCategory.Security, UserName)
		End If

	End Sub

	''' <summary>
	''' Saves the hide patch setting as "True" or "False", taken from item 0.
	''' </summary>
	Private Sub rdoHidePatch_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoHidePatch.SelectedIndexChanged

		Me.lblErrorMsg.Text = ""
		Me.divError.Visible = False

		Dim objSec As Security = New Security()
		Dim HasPermission As Boolean = objSec.GetPermission(Task.ConfigEdit)

		If HasPermission Then
			If objHelp.SaveConfig(Config.HideWindowsUpdateAndSecurityPatch, Me.rdoHidePatch.Items(0).Selected.ToString) Then Response.Redirect("default.aspx")
		Else
			Me.lblErrorMsg.Text = "Modify Hide Windows security update and patch from computer option permission denied"
			Me.divError.Visible = True

			Me.rdoHidePatch.Visible = False

			Dim Message As String = "User attempts to modify Hide Windows security update and patch from computer option failed due to permission denied."
			objHelp.AddSysLog(Message, SysLogCategory.Security, UserName)
		End If

	End Sub

	''' <summary>
	''' Saves the operating system software setting as "True" or "False", taken from item 0.
	''' </summary>
	Private Sub rdoOS2Software_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoOS2Software.SelectedIndexChanged

		Me.lblErrorMsg.Text = ""
		Me.divError.Visible = False

		Dim objSec As Security = New Security()
		Dim HasPermission As Boolean = objSec.GetPermission(Task.ConfigEdit)

		If HasPermission Then
			If objHelp.SaveConfig(Config.IncludeOS2Software, Me.rdoOS2Software.Items(0).Selected.ToString) Then Response.Redirect("default.aspx")
		Else
			Me.lblErrorMsg.Text = "修改计算机操作系统计入软件目录被拒绝"
			Me.divError.Visible = True

			Me.rdoOS2Software.Visible = False

			Dim Message As String = "修改计算机操作系统计入软件目录被拒绝。"
			objHelp.AddSysLog(Message, SysLogCategory.Security, UserName)
		End If

	End Sub

	''' <summary>
	''' Saves the serial number overwrite setting as "True" or "False", taken from item 0.
	''' </summary>
	Private Sub rdoOverwriteSerialNo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoOverwriteSerialNo.SelectedIndexChanged

		Me.lblErrorMsg.Text = ""
		Me.divError.Visible = False

		Dim objSec As Security = New Security()
		Dim HasPermission As Boolean = objSec.GetPermission(Task.ConfigEdit)

		If HasPermission Then
			If objHelp.SaveConfig(Config.OverwriteSerialNo, Me.rdoOverwriteSerialNo.Items(0).Selected.ToString()) Then Response.Redirect("default.aspx")
		Else
			Me.lblErrorMsg.Text = "修改计算机序号被拒绝"
			Me.divError.Visible = True

			Me.rdoOverwriteSerialNo.Visible = False

			Dim Message As String = "修改计算机序号被拒绝。"
			objHelp.AddSysLog(Message, SysLogCategory.Security, UserName)
		End If

	End Sub

	''' <summary>
	''' Saves only the show footnote flag; the footnote text is saved by txtFootNote_TextChanged.
	''' </summary>
	Private Sub rdoShowComputerFootNote_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoShowComputerFootNote.SelectedIndexChanged

		Me.lblErrorMsg.Text = ""
		Me.divError.Visible = False

		Dim objSec As Security = New Security()
		Dim HasPermission As Boolean = objSec.GetPermission(Task.ConfigEdit)

		If HasPermission Then
			If objHelp.SaveConfig(Config.ShowComputerFootNote, Me.rdoShowComputerFootNote.Items(0).Selected.ToString) Then Response.Redirect("default.aspx")
		Else
			Me.lblErrorMsg.Text = "修改显示计算机纪录脚注被拒绝"
			Me.divError.Visible = True

			Me.rdoShowComputerFootNote.Visible = False

			Dim Message As String = "修改显示计算机纪录脚注被拒绝。"
			objHelp.AddSysLog(Message, SysLogCategory.Security, UserName)
		End If

	End Sub

	''' <summary>
	''' Sets row visibility and control state from the user's permissions, or redirects away when
	''' the license state is expired.
	''' </summary>
	Private Sub Secure()

		Try
			Dim objSec As Security = New Security()
			CanEditConfig = objSec.GetPermission(Task.ConfigEdit)

			Me.trBuildHTA.Visible = CanEditConfig

			If objSec.IsExpired() Then
				Response.Redirect("../expired.aspx")
			Else
				Me.trNew.Visible = objSec.GetPermission(Task.IPFilterAdd)
				Me.trDel.Visible = objSec.GetPermission(Task.IPFilterDelete)
				Me.trConfig.Visible = objSec.GetPermission(Task.ConfigEdit)
				' The license row follows the config edit permission, and the four settings
				' controls here are enabled or made read only to match it.
				Me.trLicense.Visible = Me.trConfig.Visible

				Me.rdoComputerLookup.Enabled = Me.trConfig.Visible
				Me.rdoDefaultView.Enabled = Me.trConfig.Visible
				Me.rdoComputerShowOwnerName.Enabled = Me.trConfig.Visible
				Me.rdoShowComputerFootNote.Enabled = Me.trConfig.Visible
				Me.txtFootNote.ReadOnly = Not Me.trConfig.Visible

				ToggleActionTable()
				' The checkbox column is shown only to users who may delete, matching the delete
				' row.
				dgIP.Columns(0).Visible = trDel.Visible

				' Without edit rights the hyperlink column's URL field and format are cleared, so
				' the IP addresses no longer carry a link target.
				If Not objSec.GetPermission(Task.IPFilterEdit) Then
					Dim hlc As HyperLinkColumn = CType(dgIP.Columns(1), HyperLinkColumn)
					hlc.DataNavigateUrlField = ""
					hlc.DataNavigateUrlFormatString = ""
				End If
			End If

		Catch ex As System.Threading.ThreadAbortException
			Throw
		Catch ex As Exception
			Me.lblErrorMsg.Text &= ex.Message
			Me.divError.Visible = True
			Response.Redirect("../default.aspx")
		End Try

	End Sub

	''' <summary>
	''' Sends the list of deleted ranges by email only when the alert setting is on; a setting that
	''' cannot be converted to Boolean, or a send failure, replaces the error label text instead.
	''' </summary>
	Private Sub SendMail(ByVal Message As String)

		Try
			Dim SendEmailAlertIfIpFilerChanged As Boolean = System.Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfIpFilterChanged))
			If SendEmailAlertIfIpFilerChanged = True Then
				Dim smtpMail As EmailAgent = New EmailAgent
				' The user name is HTML encoded because the mail body is built as HTML; Message
				' already holds the "<br>" markup built in DeleteClick.
				smtpMail.AddText("<p>" & "用戶" & """" & Server.HtmlEncode(UserName) & """" & "删除以下IP过滤记录</p>")
				smtpMail.AddText(Message)
				smtpMail.Subject = "删除IP过滤记录"
				smtpMail.Send()
			End If

		Catch ex As Exception
			Me.lblErrorMsg.Text = ex.Message
			Me.divError.Visible = True
		End Try

	End Sub

	''' <summary>
	''' The action table stays visible while either the add row or the delete row is visible; call
	''' this after changing either row.
	''' </summary>
	Private Sub ToggleActionTable()
		Me.tblAction.Visible = Me.trDel.Visible Or Me.trNew.Visible
	End Sub

	''' <summary>
	''' Saves the footnote text through the same permission check and redirect as the radio list
	''' handlers.
	''' </summary>
	Private Sub txtFootNote_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFootNote.TextChanged

		Me.lblErrorMsg.Text = ""
		Me.divError.Visible = False

		Dim objSec As Security = New Security()
		Dim HasPermission As Boolean = objSec.GetPermission(Task.ConfigEdit)

		If HasPermission Then
			If objHelp.SaveConfig(Config.ComputerFootNote, Me.txtFootNote.Text) Then Response.Redirect("default.aspx")
		Else
			Me.lblErrorMsg.Text = "修改计算机纪录脚注被拒绝"
			Me.divError.Visible = True

			' On denial the text box is hidden, so a later postback does not try to save its text
			' again.
			Me.txtFootNote.Visible = False

			Dim Message As String = "修改计算机纪录脚注被拒绝。"
			objHelp.AddSysLog(Message, SysLogCategory.Security, UserName)
		End If

	End Sub

End Class
