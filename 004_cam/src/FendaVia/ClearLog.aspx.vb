Namespace FendaVia
Public Class ClearLog
    Inherits System.Web.UI.Page

    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents rdo0 As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rdo5 As System.Web.UI.HtmlControls.HtmlInputRadioButton
	Protected WithEvents rdo1 As System.Web.UI.HtmlControls.HtmlInputRadioButton
	Protected WithEvents rdo2 As System.Web.UI.HtmlControls.HtmlInputRadioButton
	Protected WithEvents rdo3 As System.Web.UI.HtmlControls.HtmlInputRadioButton
	Protected WithEvents rdo4 As System.Web.UI.HtmlControls.HtmlInputRadioButton
	Protected WithEvents chkIsSysLog As System.Web.UI.WebControls.CheckBox
	Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
	Protected WithEvents txtDate As System.Web.UI.WebControls.TextBox
	Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents rfvDate As System.Web.UI.WebControls.RequiredFieldValidator
	Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
	Protected WithEvents lnkTo As System.Web.UI.WebControls.HyperLink
	Protected WithEvents cmdSave As System.Web.UI.WebControls.Button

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
    ''' A new Helper is created in Page_Load on every request, postbacks included, so Delete, GetSQL
    ''' and SendMail can use it during a click.
    ''' </summary>
    Private objHelp As Helper

	''' <summary>
	''' The error state is cleared first because Secure reports a denied or failed permission check
	''' only by making divError visible, and that flag decides whether the delete runs on this
	''' postback.
	''' </summary>
	Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
		lblErrorMsg.Text = ""
		divError.Visible = False

		Secure()
		If divError.Visible Then
			Return
		End If

        ' chkClose receives the outcome of Delete, which is False both when Execute does not
        ' report success and when an exception is caught.
        chkClose.Checked = Delete()
	End Sub
    ''' <summary>
    ''' On success this writes a Modification entry to the system log and sends the alert mail; on
    ''' an exception it logs the message plus stack trace under Error and shows the exception text
    ''' on the page.
    ''' </summary>
    Private Function Delete() As Boolean
        'delete sys or comp log
        Dim Message As String = "删除"
        If chkIsSysLog.Checked = True Then
            Message &= "系统日志"
        Else
            Message &= "计算机日志"
        End If
        Dim strSQL As String
        Try
            ' GetSQL and the success message each call GetDate, so both read the same radio button
            ' state to get the cutoff.
            strSQL = GetSQL()
            If objHelp.Execute(strSQL) Then
                Message &= "成功" & Chr(13) & Chr(10)
                Message &= "於" & GetDate() & "或以前的日志纪录已被删除"

                SaveLog(Message, SysLogCategory.Modification)
                SendMail()

                Return True
            End If
        Catch ex As Exception
            Message &= "失败。 "
            Message &= "" & Chr(13) & Chr(10) & Chr(13) & Chr(10)
            Message &= ex.Message & Chr(13) & Chr(10) & Chr(13) & Chr(10)
            Message &= ex.StackTrace
            SaveLog(Message, SysLogCategory.Error)
			lblErrorMsg.Text &= ex.Message
			divError.Visible = True
        End Try
    End Function
    ''' <summary>
    ''' The selected radio button maps to a cutoff: rdo0 is six months back, rdo1 three months, rdo2
    ''' one month, rdo3 fourteen days and rdo4 seven days. rdo5 uses the typed date only when IsDate
    ''' accepts it; otherwise, or with no button checked, days keeps its default Date value.
    ''' </summary>
    Private Function GetDate() As String
        Dim days As Date
        If rdo0.Checked Then
            days = Date.Today.AddMonths(-6)
        ElseIf rdo1.Checked Then
            days = Date.Today.AddMonths(-3)
        ElseIf rdo2.Checked Then
            days = Date.Today.AddMonths(-1)
        ElseIf rdo3.Checked Then
            days = Date.Today.AddDays(-14)
        ElseIf rdo4.Checked Then
            days = Date.Today.AddDays(-7)
        ElseIf rdo5.Checked Then
            If IsDate(txtDate.Text) Then
                days = CDate(txtDate.Text)
            End If
        End If
        Return days.ToString("yyyy-MM-dd")
    End Function
	
    ''' <summary>
    ''' The table is chosen by chkIsSysLog, and only rows whose LogTime is strictly earlier than the
    ''' yyyy-MM-dd cutoff are matched.
    ''' </summary>
    Private Function GetSQL() As String
        Dim out As String = "DELETE FROM "
        If chkIsSysLog.Checked = True Then
            out &= "SysLog "
        Else
            out &= "ScanLog "
        End If

        out &= "WHERE LogTime < '" & GetDate() & "'"

        Return out
    End Function

	''' <summary>
	''' Page_Load runs Secure only on the first load; after that, cmdSave_Click repeats the check on
	''' each postback.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper

        If Not Page.IsPostBack Then
            Secure()

            'Add Java Script Confirm
            cmdSave.Attributes.Add("onclick", "return confirm('你确定要删除日志纪录的吗？');")

            'Add last month text
            txtDate.Text = Date.Today.AddMonths(-1).ToString("yyyy-MM-dd")

            ' A numeric type of 1 checks the system log box, and any other number clears it; a
            ' missing or non-numeric value leaves the checkbox as declared.
            If Not Request.QueryString("type") Is Nothing Then
                If IsNumeric(Request.QueryString("type")) Then
					chkIsSysLog.Checked = CDbl(Request.QueryString("type")) = 1
				End If
            End If
        End If
	End Sub
	''' <summary>
	''' The server's REMOTE_USER variable is recorded as the user name for the entry.
	''' </summary>
	Private Sub SaveLog(ByVal Message As String, ByVal Category As SysLogCategory)
		Dim sysLog As New SysLogWriter
		sysLog.Category = Category
		sysLog.UserName = Request.ServerVariables("REMOTE_USER")
		sysLog.Details = Message
		sysLog.Append()
		sysLog = Nothing
	End Sub

	''' <summary>
	''' An exception raised during the permission check also makes divError visible, which
	''' cmdSave_Click treats the same as a denial.
	''' </summary>
	Private Sub Secure()
		Try
			Dim sec As New Security
			If Not sec.GetPermission(Task.LogDelete) Then
				lblErrorMsg.Text = "你沒有授权执行此任务"
				lblErrorMsg.ForeColor = System.Drawing.Color.Red
				divError.Visible = True
				cmdSave.Visible = False
			End If
		Catch ex As Exception
			lblErrorMsg.Text &= ex.Message
			divError.Visible = True
		End Try
	End Sub
    Private Sub SendMail()
        Try
            Dim m As New EmailAgent
            ' If the "user" cookie is absent, this line throws; the Catch below shows the error,
            ' but the deletion has already been reported as successful.
            m.AddText("User """ & Request.Cookies("user").Value & """ cleared ")
            If chkIsSysLog.Checked Then
                ' The mail is sent only when the configuration value for the chosen log type
                ' converts to True; otherwise the text built so far is discarded.
                If CBool(objHelp.GetDefaultValue(Config.SendEmailAlertIfSystemLogCleared)) Then
                    m.AddText("於")
                    m.AddText(GetDate)
                    m.AddText("或以前的系统日志纪录已被删除")
                    m.Subject = "删除系统日志纪录"
                    m.Send()
                End If
            Else
                If CBool(objHelp.GetDefaultValue(Config.SendEmailAlertIfComputerLogCleared)) Then
                    m.AddText("於")
                    m.AddText(GetDate)
                    m.AddText("或以前的计算机日志纪录已被删除")
                    m.Subject = "删除计算机日志纪录"
                    m.Send()
                End If
            End If
            m = Nothing

        Catch ex As Exception
            lblErrorMsg.Text = ex.Message
            divError.Visible = True
        End Try
    End Sub

End Class
End Namespace
