' Edits one software group record. Page_Load reads GroupID from the query string into lblGroupID
' and, when it is numeric, BindGroup fills the editable controls along with hidden copies of the
' original values. lblGroupID is the shared state: a value of 0 selects adding, and any other
' number selects updating. Secure, GetSQL and ValidateName each branch on that value.
' cmdSave_Click rechecks permission and input, checks that the name is unique, runs the generated
' INSERT or UPDATE, and logs an old-versus-new description. It sends an alert mail only after a
' successful save.
Imports System.Data.SqlClient
Imports System.Globalization

Namespace Software
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
''' <summary>
''' Secure, Save and ValidateName return Boolean but leave their Catch blocks without a Return, so
''' they yield the default False there; warning BC42105 is disabled around the class for that
''' reason.
''' </summary>
Public Class GroupEdit
    Inherits System.Web.UI.Page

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
    ''' Checked only after a successful save; nothing in this class reads it back.
    ''' </summary>
    Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lblErrMsg As System.Web.UI.WebControls.Label
    Protected WithEvents txtCAL As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkAuthorized As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Holds the group ID across postbacks, and every query and permission check parses it with
    ''' CDbl.
    ''' </summary>
    Protected WithEvents lblGroupID As System.Web.UI.WebControls.Label
    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents rfvCAL As System.Web.UI.WebControls.RequiredFieldValidator
    ''' <summary>
    ''' lblName, lblCAL and chkApproved keep the values BindGroup loaded, so the update log and
    ''' alert mail can compare them with the user's edits in txtName, txtCAL and chkAuthorized.
    ''' </summary>
    Protected WithEvents lblName As System.Web.UI.WebControls.Label
    Protected WithEvents lblCAL As System.Web.UI.WebControls.Label
    Protected WithEvents chkApproved As System.Web.UI.WebControls.CheckBox
    Protected WithEvents RangeValidator1 As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

#Region "Declare"

    ''' <summary>
    ''' Recreated on every request in Page_Load; all database, log and configuration calls go
    ''' through it.
    ''' </summary>
    Private objHelp As Helper
    ''' <summary>
    ''' Taken from REMOTE_USER and passed to every AddSysLog call and the alert mail.
    ''' </summary>
    Private UserName As String

#End Region

#Region "BindGroup"

    ''' <summary>
    ''' If no row matches, Rows(0) throws, and the Catch logs the failure and shows the message. A
    ''' DBNull in GroupName, CAL or Approved also throws on the implicit conversion.
    ''' </summary>
    Private Sub BindGroup()
        Try
            ' ToSqlNumber puts only a parsed number into the query text, so "12" becomes 12. A
            ' non-numeric ID throws here and is caught below.
            Dim strSQL As String = "SELECT * FROM SoftwareGroups WHERE GroupID = " & ToSqlNumber(lblGroupID.Text)
            Dim ds As DataSet = objHelp.GetDataSet(strSQL)

            With ds.Tables(0).Rows(0)
                txtName.Text = .Item("GroupName")
                txtCAL.Text = .Item("CAL")
                chkAuthorized.Checked = .Item("Approved")
                lblName.Text = txtName.Text
                lblCAL.Text = txtCAL.Text
                chkApproved.Checked = chkAuthorized.Checked
            End With
        Catch ex As Exception
            ' The log gets the group ID, the message and the stack trace; the page shows only the
            ' message (appended, not replaced).
            Dim strBody As String = "读取软件群组纪录 (编号 " & lblGroupID.Text & ") 失败。"
            strBody += System.Environment.NewLine() & System.Environment.NewLine()
            strBody += ex.Message & System.Environment.NewLine() & System.Environment.NewLine() & ex.StackTrace

            objHelp.AddSysLog(strBody, SysLogCategory.Error, UserName)

            lblErrMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

#End Region

#Region "cmdSave_Click"

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        lblErrMsg.Text = ""
        divError.Visible = False

        ' Permission is rechecked on every click, not only at load. On denial Secure has already
        ' set the message and written the Security log, so only the button is hidden.
        If Not Secure() Then
            cmdSave.Visible = False
        Else
            ' Server-side repeat of the name and CAL checks. On failure the handler returns
            ' without logging or setting a message.
            If txtName.Text.Trim = "" Or Not IsNumeric(txtCAL.Text) Then
                Exit Sub
            Else
                lblErrMsg.Text = ""
                divError.Visible = False
                Dim strErrMsg As String
                Dim Category As SysLogCategory
                Dim strLog As String

                ' 0 builds the add log from the new values only; any other ID builds the update
                ' log from the original holders versus the edited controls.
                If CDbl(lblGroupID.Text) = 0 Then

#Region "Add Group Log"

                    strLog = "新增软件群组纪录"
                    strLog += System.Environment.NewLine()
                    strLog += "群组名称 - '" & txtName.Text & "'" & System.Environment.NewLine()
                    strLog += "许可证数量 - '" & txtCAL.Text & "'" & System.Environment.NewLine()
                    strLog += "软件群组是 "
                    If chkAuthorized.Checked Then
                        strLog += "允许"
                    Else
                        strLog += "不允许"
                    End If
#End Region

                Else

#Region "Update Group Log"

                    strLog = "修改软件群组 纪录(编号 " & lblGroupID.Text & ")."
                    strLog += System.Environment.NewLine()
                    strLog += "群组名称由 '" & lblName.Text & "' 修改为 '" & txtName.Text & "'" & System.Environment.NewLine()
                    strLog += "许可证数量由 '" & lblCAL.Text & "' 修改为 '" & txtCAL.Text & "'" & System.Environment.NewLine()
                    strLog += "授权由 "
                    If chkApproved.Checked Then
                        strLog += "允许"
                    Else
                        strLog += "不允许 "
                    End If
                    strLog += "修改为 "
                    If chkAuthorized.Checked Then
                        strLog += "允许"
                    Else
                        strLog += "不允许"
                    End If

#End Region

                End If
                ' The outcome word ("success" or "failure" text) is appended after this newline in
                ' every branch below.
                strLog += System.Environment.NewLine()

                ' ValidateName and Save return False if they hit an exception, since nothing is
                ' assigned before the Catch. A lookup error shows divError and is logged with its
                ' message rather than as a duplicate name.
                If ValidateName() Then
                    ' strErrMsg starts as Nothing, so on failure it holds just the exception
                    ' message and stack trace that Save adds.
                    If Save(strErrMsg) Then
                        chkClose.Checked = True
                        Category = SysLogCategory.Modification
                        strLog += "成功"
                    Else
                        Category = SysLogCategory.Error
                        strLog += "失败"
                        strLog += System.Environment.NewLine() & System.Environment.NewLine()
                        strLog += strErrMsg
                    End If
                ElseIf divError.Visible Then
                    Category = SysLogCategory.Error
                    strLog += "失败"
                    strLog += System.Environment.NewLine() & System.Environment.NewLine()
                    strLog += lblErrMsg.Text
                Else
                    Category = SysLogCategory.Error
                    strLog += "失败。软件群组名称"
                    strLog &= "'" & txtName.Text & "' 已经存在。"
                    lblErrMsg.Text &= "软件群组名称已经存在"
                    divError.Visible = True
                End If
                ' This logs every attempt, including failures. The SendMail call after it runs
                ' only when the save succeeded.
                objHelp.AddSysLog(strLog, Category, UserName)

                'Send Alert in-case config on
                If Category = SysLogCategory.Modification Then
                    ' lblName, lblCAL and chkApproved still hold the values loaded by BindGroup,
                    ' so the mail reports old against new.
                    SendMail()
                End If
            End If
        End If
    End Sub

#End Region

#Region "Add/Update/Log SQL"

    ''' <summary>
    ''' Builds the INSERT for ID 0, otherwise the UPDATE for lblGroupID. It is called only from
    ''' Save, whose Catch absorbs any parse or lookup exception.
    ''' </summary>
    Private Function GetSQL() As String
        Dim RetVal As String
        If CDbl(lblGroupID.Text) = 0 Then
            'Add group
            RetVal = "INSERT INTO SoftwareGroups (GroupID, GroupName, CAL, Approved) "
            RetVal += "VALUES ("
            ' The new key comes from objHelp.GetNextID, so the INSERT supplies GroupID explicitly.
            RetVal &= objHelp.GetNextID("SoftwareGroups", "GroupID", 1, 1) & ", "
            ' The name is trimmed, single quotes are doubled and it is written as an N'' Unicode
            ' literal, e.g. O'Neil becomes N'O''Neil'. ValidateName uses the same form, so both
            ' compare the same text.
            RetVal &= "N'" & txtName.Text.Trim.Replace("'", "''") & "', "
            ' An unauthorized group always stores CAL 0, whatever the textbox holds; unchecked
            ' with CAL 5 stores CAL 0, Approved 0.
            If chkAuthorized.Checked Then
                RetVal &= ToSqlNumber(txtCAL.Text) & ", "
            Else
                RetVal &= "0, "
            End If
            If chkAuthorized.Checked Then
                ' Integer 1 or 0 is concatenated as its digit through implicit string conversion.
                RetVal &= 1
            Else
                RetVal &= 0
            End If
            RetVal += ")"
        Else
            'Edit group
            RetVal = "UPDATE SoftwareGroups SET "
            RetVal &= "GroupName = N'" & txtName.Text.Trim.Replace("'", "''") & "', "
            If chkAuthorized.Checked Then
                RetVal &= "CAL = " & ToSqlNumber(txtCAL.Text) & ", "
            Else
                RetVal &= "CAL = 0, "
            End If
            If chkAuthorized.Checked Then
                RetVal &= "Approved = 1 "
            Else
                RetVal &= "Approved = 0 "
            End If
            RetVal &= "WHERE GroupID = " & ToSqlNumber(lblGroupID.Text)
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' CDbl parses with the current culture and the result is written with the invariant culture,
    ''' so "2.5" yields "2.5" with a dot. Non-numeric input throws InvalidCastException, which every
    ''' caller's Try catches.
    ''' </summary>
    Private Function ToSqlNumber(ByVal value As String) As String
        Return CDbl(value).ToString(CultureInfo.InvariantCulture)
    End Function

#End Region

#Region "InitAttributes"

    ''' <summary>
    ''' validateCAL and toggleCAL must exist in the page's client script; these run only on the
    ''' first load.
    ''' </summary>
    Private Sub InitAttributes()
        txtCAL.Attributes.Add("style", "width:100%")
        txtName.Attributes.Add("style", "width:100%")

        txtCAL.Attributes.Add("onblur", "validateCAL()")
        chkAuthorized.Attributes.Add("onclick", "toggleCAL()")
    End Sub

#End Region

#Region "Page_Load"

    ''' <summary>
    ''' objHelp and UserName are set on every request, including postbacks, before the Save click
    ''' handler runs.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        If Not Page.IsPostBack Then
            InitAttributes()

            ' A missing or non-numeric GroupID leaves lblGroupID at its markup value, and
            ' BindGroup is skipped.
            If Not Request.QueryString("GroupID") Is Nothing Then
                If IsNumeric(Request.QueryString("GroupID")) Then
                    lblGroupID.Text = Request.QueryString("GroupID")
                    BindGroup()
                End If
            End If

            ' On first load the Save button is hidden when permission is lacking; Secure also
            ' writes the denial to the log.
            cmdSave.Visible = Secure()
        End If
    End Sub

#End Region

#Region "Save"

    ''' <summary>
    ''' Returns objHelp.Execute's result. On an exception it stays False, appends the message and
    ''' stack trace to ErrMsg for the log, and shows only the message on the page.
    ''' </summary>
    Private Function Save(ByRef ErrMsg As String) As Boolean
        Try
            Save = objHelp.Execute(GetSQL)
        Catch ex As Exception
            ErrMsg = ErrMsg & ex.Message & System.Environment.NewLine() & System.Environment.NewLine() & ex.StackTrace
            lblErrMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

#End Region

#Region "Secure"

    Private Function Secure() As Boolean
        Try
            Dim objSecurity As New Security
            ' The permission checked depends on lblGroupID: SoftwareGroupAdd for 0,
            ' SoftwareGroupEdit otherwise. A denial replaces the message text rather than
            ' appending, and an exception here returns False.
            If CDbl(lblGroupID.Text) = 0 Then
                If Not objSecurity.GetPermission(Task.SoftwareGroupAdd) Then
                    lblErrMsg.Text = "新增软件群组被拒绝"
                    divError.Visible = True
                    Dim strLog As String = "新增软件群组被拒绝。"
                    objHelp.AddSysLog(strLog, SysLogCategory.Security, UserName)
                    Return False
                End If
            Else
                If Not objSecurity.GetPermission(Task.SoftwareGroupEdit) Then
                    lblErrMsg.Text = "修改软件群组被拒绝"
                    divError.Visible = True
                    Dim strLog As String = "修改软件群组被拒绝。"
                    objHelp.AddSysLog(strLog, SysLogCategory.Security, UserName)
                    Return False
                End If
            End If

            Return True
        Catch ex As Exception
            lblErrMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

#End Region

#Region "SendMail()"

    ''' <summary>
    ''' Send an alert email when alerts for licence count or authorization changes are configured
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SendMail()
        ' Mails only if at least one alert flag is on. Each flag adds its own section, so either
        ' or both can appear under the same subject.
        Try
            If Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfCalChanged)) Or _
            Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfSoftwareAuthorizationChanged)) Then
                Dim objEmail As New EmailAgent
                objEmail.AddText("<p>用戶""" & UserName & """修改软件群组""" & lblName.Text & """</p>")

                If Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfSoftwareAuthorizationChanged)) Then
                    objEmail.AddText("授权由")
                    If chkApproved.Checked Then
                        objEmail.AddText("允许 ")
                    Else
                        objEmail.AddText("不允许 ")
                    End If
                    objEmail.AddText(" 修改为 ")
                    If chkAuthorized.Checked Then
                        objEmail.AddText("允许<br>")
                    Else
                        objEmail.AddText("不允许 <br>")
                    End If

                End If

                If Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfCalChanged)) Then
                    ' The CAL line appears only for an authorized group, matching GetSQL, which
                    ' stores 0 otherwise. A new CAL of 0 is rendered as "no limit" text, while the
                    ' old value from lblCAL is shown as stored.
                    If chkAuthorized.Checked Then
                        objEmail.AddText("许可证数量由 " & lblCAL.Text & " 修改为 ")
                        If CDbl(txtCAL.Text) = 0 Then
                            objEmail.AddText("没限制")
                        Else
                            objEmail.AddText(txtCAL.Text)
                        End If
                    End If
                End If

                objEmail.Subject = "软件许可证数量及授权改变"
                objEmail.Send()
            End If
        Catch ex As Exception
            ' This replaces rather than appends the message; the save and its log entry have
            ' already happened by this point.
            lblErrMsg.Text = ex.Message
            divError.Visible = True
        End Try
    End Sub

#End Region

#Region "ValidateName()"

    ''' <summary>
    ''' True only when no other row has the same trimmed name. Excluding the current ID lets an
    ''' unchanged name be saved again. For example, editing group 7 to "Office" while group 3 is
    ''' "Office" finds one row and returns False.
    ''' </summary>
    Private Function ValidateName() As Boolean

        Try
            Dim strSQL As String = "SELECT GroupID FROM SoftwareGroups "
            strSQL &= "WHERE GroupName = N'" & txtName.Text.Trim.Replace("'", "''") & "' AND "
            strSQL &= "GroupID <> " & ToSqlNumber(lblGroupID.Text)
            Dim ds As DataSet = objHelp.GetDataSet(strSQL)
            Return (ds.Tables(0).Rows.Count = 0)
        Catch ex As Exception
            lblErrMsg.Text &= ex.Message
            divError.Visible = True
        End Try

    End Function

#End Region

End Class
End Namespace
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
