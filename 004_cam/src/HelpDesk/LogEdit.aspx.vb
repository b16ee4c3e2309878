Imports System
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls


Namespace HelpDesk
''' <summary>
''' Page for adding or editing one job log row, with lblLogID holding the mode: 0 means insert and
''' any other number means update of that LogID. On first load it fills the status, hour and minute
''' lists, defaults the date to today, reads JobID and LogID from the query string and, for a
''' numeric LogID, loads that row into the controls. On save it checks permission through Secure,
''' builds an audit text, validates the date and status, runs the INSERT or UPDATE built by GetSQL
''' through objHelp, copies the chosen status onto the Jobs row and writes the audit text to the
''' system log. Errors are appended to lblErrorMsg and shown by making divError visible.
''' </summary>
Public Class LogEdit
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
    Protected WithEvents cboStatus As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblJobID As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' lblStatus, lblDescription, lblStart and lblEnd are quoted as the previous values in the edit
    ''' audit text built by cmdSave_Click.
    ''' </summary>
    Protected WithEvents lblDescription As System.Web.UI.WebControls.Label
    Protected WithEvents lblStatus As System.Web.UI.WebControls.Label
    Protected WithEvents lblDate As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Its text decides insert versus update in cmdSave_Click and GetSQL, and it supplies the LogID
    ''' for BindLog and the UPDATE's WHERE clause.
    ''' </summary>
    Protected WithEvents lblLogID As System.Web.UI.WebControls.Label
    Protected WithEvents txtDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDescription As System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkCalendar As System.Web.UI.WebControls.HyperLink
    Protected WithEvents rfvDate As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lnkNew As System.Web.UI.WebControls.HyperLink
    ''' <summary>
    ''' On a postback, a non-empty value here makes Page_Load rebind the status list, select this
    ''' value and clear the box, so the reselect happens once per value.
    ''' </summary>
    Protected WithEvents txtStatusID As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboFromHour As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboFromMinute As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboToHour As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboToMinute As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblStart As System.Web.UI.WebControls.Label
    Protected WithEvents lblEnd As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Checked by cmdSave_Click only after Save succeeds.
    ''' </summary>
    Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox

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
    ''' Created anew in every Page_Load, and all queries, ID generation and system log entries go
    ''' through it.
    ''' </summary>
    Private objHelp As Helper
    ''' <summary>
    ''' Taken from REMOTE_USER on each request and passed with every AddSysLog call.
    ''' </summary>
    Private UserName As String

    ''' <summary>
    ''' Puts a blank item with value -1 at index 0 of both hour lists, then hours 0 to 23. Callers
    ''' treat SelectedIndex 0 as "no time", so the blank must stay first.
    ''' </summary>
    Private Sub BindHour()
        Dim objItem As ListItem
        Dim bHour As Byte

        objItem = New ListItem("", -1)
        Me.cboFromHour.Items.Add(objItem)
        objItem = New ListItem("", -1)
        Me.cboToHour.Items.Add(objItem)
        For bHour = 0 To 23
            ' Text and value are both the unpadded hour, for example "9".
            objItem = New ListItem(bHour, bHour)
            Me.cboFromHour.Items.Add(objItem)
            objItem = New ListItem(bHour, bHour)
            Me.cboToHour.Items.Add(objItem)
        Next
    End Sub

    ''' <summary>
    ''' Selects the JobLog row whose LogID is in lblLogID and copies row 0 of the first table into
    ''' the controls. An empty result throws at Rows(0) and lands in the Catch, which logs it and
    ''' shows it on the page.
    ''' </summary>
    Private Sub BindLog()
        Dim dstLog As DataSet
        Dim datStart As DateTime
        Dim datEnd As DateTime
        Dim nFromHour As Short
        Dim nFromMinute As Short
        Dim nToHour As Short
        Dim nToMinute As Short
        Dim sSQL As String
        Dim objRow As DataRow
        Dim objEx As Exception
        Dim s As String

        Try
            sSQL = "SELECT * FROM JobLog WHERE LogID = " & Me.lblLogID.Text
            dstLog = objHelp.GetDataSet(sSQL)

            With dstLog.Tables(0)
                objRow = .Rows(0)
                ' The date shows as the string conversion of the stored value, not the M/d/yyyy
                ' format Page_Load uses for new entries.
                txtDate.Text = CType(objRow("JobDate"), String)
                SetIndex(Me.cboStatus, objRow("StatusID"))

                If Not objRow.IsNull("Description") Then
                    Me.txtDescription.Text = CType(objRow("Description"), String)
                End If

                ' Only the hour and minute of StartTime are used. A stored 14:05 selects hour item
                ' "14" and minute item "05", whose value is 5.
                If Not objRow.IsNull("StartTime") Then
                    datStart = System.Convert.ToDateTime(objRow("StartTime"))
                    nFromHour = datStart.Hour
                    datStart = System.Convert.ToDateTime(objRow("StartTime"))
                    nFromMinute = datStart.Minute
                    SetIndex(Me.cboFromHour, nFromHour)
                    SetIndex(Me.cboFromMinute, nFromMinute)
                End If

                If Not objRow.IsNull("EndTime") Then
                    datEnd = System.Convert.ToDateTime(objRow("EndTime"))
                    nToHour = datEnd.Hour
                    datEnd = System.Convert.ToDateTime(objRow("EndTime"))
                    nToMinute = datEnd.Minute
                    SetIndex(Me.cboToHour, nToHour)
                    SetIndex(Me.cboToMinute, nToMinute)
                End If
            End With
        Catch objEx
            ' The system log gets the job number, the exception message and the stack trace, while
            ' the page adds only the stack trace to lblErrorMsg.
            s = "读取服务记录 (编号 " & Me.lblJobID.Text & ") 失败。"
            s &= vbCrLf & vbCrLf
            s &= objEx.Message & vbCrLf & vbCrLf & objEx.StackTrace

            objHelp.AddSysLog(s, SysLogCategory.Error, Me.UserName)

            Me.lblErrorMsg.Text += objEx.StackTrace
            Me.divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Same layout as BindHour: blank item at index 0 with value -1, then minutes 0 to 59. The text
    ''' is zero-padded and the value is not, so minute 7 shows "07" with value "7".
    ''' </summary>
    Private Sub BindMinute()
        Dim objItem As ListItem
        Dim bMinute As Byte

        objItem = New ListItem("", -1)
        Me.cboFromMinute.Items.Add(objItem)
        objItem = New ListItem("", -1)
        Me.cboToMinute.Items.Add(objItem)
        For bMinute = 0 To 59
            objItem = New ListItem(bMinute.ToString("00"), bMinute)
            Me.cboFromMinute.Items.Add(objItem)
            objItem = New ListItem(bMinute.ToString("00"), bMinute)
            Me.cboToMinute.Items.Add(objItem)
        Next
    End Sub

    ''' <summary>
    ''' Binds cboStatus to the full JobStatuses result ordered by Status. Page_Load calls it on
    ''' first load and again on a postback when txtStatusID holds a value.
    ''' </summary>
    Private Sub BindStatus()
        Dim objEx As Exception
        Dim sSQL As String
        Dim s As String

        Try
            sSQL = "SELECT * FROM JobStatuses ORDER BY Status"
            Me.cboStatus.DataSource = objHelp.GetDataSet(sSQL)
            Me.cboStatus.DataBind()

        Catch objEx
            s = "读取服务记录状态失败。"
            s &= vbCrLf & vbCrLf
            s &= objEx.Message & vbCrLf & vbCrLf & objEx.StackTrace

            objHelp.AddSysLog(s, SysLogCategory.Error, Me.UserName)

            Me.lblErrorMsg.Text += objEx.Message
            Me.divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' A permission denial hides the save button and returns before anything is built or saved.
    ''' Validation failures are logged inside ValidateAll, so this method writes its own log entry
    ''' only when validation passes.
    ''' </summary>
    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Dim objFromTime As Object
        Dim objToTime As Object
        Dim sErrMsg As String
        Dim s As String
        Dim bResult As Boolean
        Dim LogCategory As SysLogCategory

        Me.lblErrorMsg.Text = ""
        Me.divError.Visible = False

        If Not Me.Secure() Then
            Me.cmdSave.Visible = False
            Return
        End If

        ' A blank minute has value -1, which Math.Max turns into 0. Hour 9 with no minute gives
        ' "9:0", which parses and formats as "09:00". objFromTime stays Nothing whenever the hour
        ' is blank, even if a minute is chosen.
        If Me.cboFromHour.SelectedIndex > 0 Then
            objFromTime = System.Convert.ToDateTime(Me.cboFromHour.SelectedValue & ":" & Math.Max(0, CInt(Me.cboFromMinute.SelectedValue))).ToString("HH:mm")
        End If

        If Me.cboToHour.SelectedIndex > 0 Then
            objToTime = System.Convert.ToDateTime(Me.cboToHour.SelectedValue & ":" & Math.Max(0, CInt(Me.cboToMinute.SelectedValue))).ToString("HH:mm")
        End If

        ' Log vars
        If Me.lblLogID.Text = 0 Then
            s = "新增服务记录." & vbCrLf
            s &= "日期 - '" & Me.txtDate.Text & "'." & vbCrLf
            s &= "状态 - '" & Me.cboStatus.SelectedItem.Text & "'." & vbCrLf
            s &= "明細 - '" & Me.txtDescription.Text & "'." & vbCrLf
            If Not objFromTime Is Nothing Then
                s &= "开始时间 - '" & objFromTime & "'." & vbCrLf
            Else
                s &= "开始时间 - null." & vbCrLf
            End If

            If Not objToTime Is Nothing Then
                s &= "完成时间 - '" & objToTime & "'." & vbCrLf
            Else
                s &= "完成时间 - null." & vbCrLf
            End If
        Else
            s = "修改服务记录 (编号 " & Me.lblLogID.Text & ")." & vbCrLf
            s &= "状态由 '" & Me.lblStatus.Text & "' 修改为 '" & Me.cboStatus.SelectedItem.Text & "'." & vbCrLf
            s &= "明細由 '" & Me.lblDescription.Text & "' 修改为 '" & Me.txtDescription.Text & "'." & vbCrLf
            If Not objFromTime Is Nothing Then
                s &= "开始时间由 '" & Me.lblStart.Text & "' 修改为 '" & objFromTime & "'." & vbCrLf
            Else
                s &= "开始时间由 '" & Me.lblStart.Text & " null." & vbCrLf
            End If
            If Not objToTime Is Nothing Then
                s &= "完成时间由 '" & Me.lblEnd.Text & "' 修改为 '" & objToTime & "'." & vbCrLf
            Else
                s &= "完成时间由 '" & Me.lblEnd.Text & " null." & vbCrLf
            End If
        End If

        s &= vbCrLf

        ' The save outcome decides the log category, Modification or Error. On failure the error
        ' text returned by Save is appended to the audit message.
        bResult = Me.ValidateAll()
        If bResult Then
            If Me.Save(sErrMsg) Then
                Me.chkClose.Checked = True
                LogCategory = SysLogCategory.Modification
                s &= "修改服务记录成功。"
            Else
                LogCategory = SysLogCategory.Error
                s &= "修改服务记录失败。"
                s &= vbCrLf & vbCrLf
                s &= sErrMsg
            End If

            objHelp.AddSysLog(s, LogCategory, Me.UserName)
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the start and end times the same way cmdSave_Click does, with "" standing for no
    ''' time, which becomes SQL NULL. In insert mode every column gets a value. In edit mode LogID
    ''' and JobID are left as they are and the row is chosen by lblLogID.
    ''' </summary>
    Private Function GetSQL() As String
        Dim sSQL As String
        Dim objFromTime As String = ""
        Dim objToTime As String = ""

        If Me.cboFromHour.SelectedIndex > 0 Then
            objFromTime = System.Convert.ToDateTime(Me.cboFromHour.SelectedValue & ":" & Math.Max(0, CInt(Me.cboFromMinute.SelectedValue))).ToString("HH:mm")
        End If

        If Me.cboToHour.SelectedIndex > 0 Then
            objToTime = System.Convert.ToDateTime(Me.cboToHour.SelectedValue & ":" & Math.Max(0, CInt(Me.cboToMinute.SelectedValue))).ToString("HH:mm")
        End If

        ' Check add / edit mode by id
        If Me.lblLogID.Text = 0 Then
            ' Add mode
            sSQL = "INSERT INTO JobLog ("
            sSQL &= "LogID, "
            sSQL &= "JobID, "
            sSQL &= "JobDate, "
            sSQL &= "StatusID, "
            sSQL &= "StartTime, "
            sSQL &= "EndTime, "
            sSQL &= "Description"
            sSQL &= ") VALUES ("
            ' The new key comes from objHelp.GetNextID for JobLog.LogID, computed when the
            ' statement is built.
            sSQL &= objHelp.GetNextID("JobLog", "LogID", 1, 1) & ", "
            sSQL &= Me.lblJobID.Text & ", "
            ' Doubling single quotes keeps any quote typed in the date inside the SQL string
            ' literal.
            sSQL &= "'" & Me.txtDate.Text.Replace("'", "''") & "', "
            ' The status value is written unquoted, so it is used as a number.
            sSQL &= Me.cboStatus.SelectedValue & ", "

            If objFromTime = "" Then
                sSQL &= "NULL, "
            Else
                sSQL &= "'" & objFromTime & "', "
            End If

            If objToTime = "" Then
                sSQL &= "NULL, "
            Else
                sSQL &= "'" & objToTime & "', "
            End If

            If Me.txtDescription.Text.Trim = "" Then
                sSQL &= "NULL"
            Else
                ' The description is trimmed, and a blank one is stored as NULL. The N prefix
                ' makes it a Unicode literal so non-ASCII text is kept.
                sSQL &= "N'" & Me.txtDescription.Text.Trim.Replace("'", "''") & "'"
            End If

            sSQL &= ")"
        Else
            ' Edit mode
            sSQL = "UPDATE JobLog SET "
            sSQL &= "JobDate = '" & Me.txtDate.Text.Replace("'", "''") & "', "
            sSQL &= "StatusID = " & Me.cboStatus.SelectedValue & ", "

            If objFromTime = "" Then
                sSQL &= "StartTime = NULL, "
            Else
                sSQL &= "StartTime = '" & objFromTime & "', "
            End If

            If objToTime = "" Then
                sSQL &= "EndTime = NULL, "
            Else
                sSQL &= "EndTime = '" & objToTime & "', "
            End If

            If Me.txtDescription.Text.Trim = "" Then
                sSQL &= "Description = NULL "
            Else
                sSQL &= "Description = N'" & Me.txtDescription.Text.Trim.Replace("'", "''") & "' "
            End If

            sSQL &= "WHERE LogID = " & Me.lblLogID.Text
        End If

        Return sSQL
    End Function

    ''' <summary>
    ''' Each request creates a new Helper and reads the user name before anything else, since every
    ''' later method uses both.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.objHelp = New Helper
        Me.UserName = Me.Request.ServerVariables("REMOTE_USER")

        If Page.IsPostBack Then
            Me.lblErrorMsg.Text = ""
            Me.divError.Visible = False

            If Me.txtStatusID.Text <> "" Then
                Me.BindStatus()
                SetIndex(Me.cboStatus, Me.txtStatusID.Text)
                Me.txtStatusID.Text = ""
            End If
        Else
            ' First load only: fills the lists, sets today's date as M/d/yyyy and passes -1 to
            ' SetIndex. This clears every status item's Selected flag unless some status has value
            ' -1.
            Me.cboStatus.Attributes.Add("style", "width:100%")
            Me.txtDescription.Attributes.Add("style", "width:100%")
            Me.txtDate.Attributes.Add("style", "width:100%")
            Me.BindStatus()
            Me.BindHour()
            Me.BindMinute()
            Me.txtDate.Text = System.DateTime.Today.ToString("M/d/yyyy")
            SetIndex(Me.cboStatus, -1)

            ' JobID and LogID are taken only when numeric, and only a numeric LogID loads an
            ' existing row.
            If Not Me.Request.QueryString("JobID") Is Nothing Then
                If IsNumeric(Me.Request.QueryString("JobID")) Then
                    Me.lblJobID.Text = Me.Request.QueryString("JobID")
                End If
            End If

            If Not Me.Request.QueryString("LogID") Is Nothing Then
                If IsNumeric(Me.Request.QueryString("LogID")) Then
                    Me.lblLogID.Text = Me.Request.QueryString("LogID")
                    Me.BindLog()
                End If
            End If

            ' Calling Secure here also writes a security log entry and shows the denial message
            ' when permission is missing.
            Me.cmdSave.Visible = Me.Secure
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when objHelp.Execute reports success. Otherwise the function's default
    ''' False is returned. Exception details are appended to the ByRef ErrMsg for cmdSave_Click's
    ''' log entry.
    ''' </summary>
    Private Function Save(ByRef ErrMsg As String) As Boolean
        Dim sSQL As String
        Dim objEx As Exception

        Try
            sSQL = Me.GetSQL
            If objHelp.Execute(sSQL) Then
                ' UpdateJobStatus handles its own errors, so a failure there still leaves Save
                ' returning True.
                Me.UpdateJobStatus()
                Save = True
            End If
        Catch objEx
            ErrMsg &= objEx.Message & vbCrLf & vbCrLf & objEx.StackTrace
            Me.lblErrorMsg.Text += objEx.Message
            Me.divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Asks a new Security object for the ServiceCallEdit permission. A denial shows a message,
    ''' logs a Security entry and returns False. An exception is only shown, and the function then
    ''' returns its default False.
    ''' </summary>
    Private Function Secure() As Boolean
        Dim objSecurity As Security
        Dim objEx As Exception
        Dim sSQL As String

        Try
            objSecurity = New Security
            If Not objSecurity.GetPermission(Task.ServiceCallEdit) Then
                Me.lblErrorMsg.Text = "编辑服务记录被拒绝"
                Me.divError.Visible = True

                sSQL = "编辑服务记录被拒绝。"
                objHelp.AddSysLog(sSQL, SysLogCategory.Security, Me.UserName)

                Return False
            Else
                Return True
            End If
        Catch objEx
            Me.lblErrorMsg.Text += objEx.Message
            Me.divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Marks each item Selected when its value equals Value. Value is compared as Object, so a
    ''' numeric argument such as 5 matches the item value "5".
    ''' </summary>
    Private Sub SetIndex(ByVal Combo As DropDownList, ByVal Value As Object)
        Dim Item As ListItem
        Dim objEx As Exception

        Try
            For Each Item In Combo.Items
                Item.Selected = (Item.Value = Value)
            Next
        Catch objEx
            Me.lblErrorMsg.Text += objEx.Message
            Me.divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Copies the selected status onto the Jobs row named by lblJobID after the log row is saved.
    ''' Errors are shown on the page but not reported to Save.
    ''' </summary>
    Private Sub UpdateJobStatus()
        Dim sSQL As String
        Dim objEx As Exception

        Try
            sSQL = "UPDATE Jobs "
            sSQL &= "SET StatusID = " & Me.cboStatus.SelectedValue
            sSQL &= " WHERE JobID = " & Me.lblJobID.Text
            objHelp.Execute(sSQL)
        Catch objEx
            Me.lblErrorMsg.Text += objEx.Message
            Me.divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Both checks always run, so both messages can build up on the page. The log text appends each
    ''' reason after the prefix with no separator, and one Error entry is written if either check
    ''' fails.
    ''' </summary>
    Private Function ValidateAll() As Boolean
        Dim bError As Boolean
        Dim sMsg As String
        Dim Category As SysLogCategory

        sMsg = "The process failed because "

        ' IsDate on the trimmed text accepts any date string the current culture can parse, not
        ' only M/d/yyyy.
        If Not IsDate(Me.txtDate.Text.Trim) Then
            sMsg &= "日期未输入"
            Me.lblErrorMsg.Text += "日期未输入<br>"
            Me.divError.Visible = True
            bError = True
        End If

        If Me.cboStatus.SelectedIndex < 0 Then
            sMsg &= "状态未输入"
            Me.lblErrorMsg.Text += "状态未输入<br>"
            Me.divError.Visible = True
            bError = True
        End If

        If bError Then
            Category = SysLogCategory.Error
            objHelp.AddSysLog(sMsg, Category, Me.UserName)
        End If

        Return Not bError
    End Function


End Class
End Namespace
