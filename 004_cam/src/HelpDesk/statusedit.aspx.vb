' Adds a job status or renames an existing one. On the first request, Page_Load reads a numeric
' StatusID from the query string into lblStatusID and loads the current name into txtName and
' lblName. lblStatusID.Text of 0 selects add mode, and any other value selects edit mode; Secure,
' GetSQL, ValidateName and cmdSave_Click all branch on it. Saving rechecks permission, rejects a
' blank name, checks that the name is unique, runs the INSERT or UPDATE built by GetSQL, and logs
' the outcome.
Imports System.Web.UI.WebControls

Namespace HelpDesk

    Public Class StatusEdit
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Created anew in every Page_Load and used by every query, command and log entry.
        ''' </summary>
        Private objHelp As Helper
        ''' <summary>
        ''' Taken from REMOTE_USER and attached to each log entry.
        ''' </summary>
        Private UserName As String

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

        Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
        Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
        Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
        Protected WithEvents lblName As System.Web.UI.WebControls.Label
        Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
        Protected WithEvents rfvName As System.Web.UI.WebControls.RequiredFieldValidator
        Protected WithEvents lblStatusID As System.Web.UI.WebControls.Label
        Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

        ''' <summary>
        ''' If no row has this ID, Rows(0) throws; the catch logs the ID with the message and stack
        ''' trace, and shows the error panel.
        ''' </summary>
        Private Sub BindStatus()
            Try
                Dim SQL As String
                Dim ds As DataSet

                SQL = "SELECT Status FROM JobStatuses WHERE StatusID = " & lblStatusID.Text
                ds = objHelp.GetDataSet(SQL)

                txtName.Text = ds.Tables(0).Rows(0).Item("Status")
                ' lblName keeps the loaded name, so the edit log can show the old name beside the
                ' new one.
                lblName.Text = txtName.Text
            Catch ex As Exception
                Dim strLog As String = "读取服务记录状态 (编号 " & lblStatusID.Text & ") 失败。"

                strLog += vbCrLf & vbCrLf
                strLog += ex.Message & vbCrLf & vbCrLf
                strLog += ex.StackTrace

                objHelp.AddSysLog(strLog, SysLogCategory.Error, UserName)

                lblErrorMsg.Text += ex.Message
                divError.Visible = True
            End Try
        End Sub

        Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSave.Click
            Dim ID As Integer
            Dim strSubject, ErrMsg As String
            Dim strLog As SysLogCategory

            lblErrorMsg.Text = ""
            divError.Visible = False

            ' Permission is checked again on save. On denial the save button is hidden and nothing
            ' further runs.
            If Not Secure() Then
                cmdSave.Visible = False
                Return
            End If

            ' A blank or whitespace-only name returns with no message and no log entry.
            If txtName.Text.Trim = "" Then Exit Sub

            ID = lblStatusID.Text

            ' In add mode the new key comes from GetNextID before the log text or SQL are built.
            If ID = 0 Then ID = objHelp.GetNextID("JobStatuses", "StatusID", 1, 1)

            If lblStatusID.Text = 0 Then
                strSubject = "新增服务记录状态"
                strSubject += vbCrLf
                strSubject += "状态名称 - '" & txtName.Text & "'."
            Else
                strSubject = "修改服务记录状态 (编号 " & lblStatusID.Text & ")"
                strSubject += vbCrLf
                strSubject += "状态名称由 '" & lblName.Text & "' 修改为 '" & txtName.Text & "'."
            End If
            strSubject += vbCrLf

            ' There are three outcomes. If the name is free, the row is saved. If the check failed
            ' with the error panel shown, its query raised an error. Otherwise the name belongs to
            ' another status.
            If ValidateName() Then
                If Save(ID, ErrMsg) Then
                    chkClose.Checked = True

                    ' After an insert the label takes the new ID, so a later save from this page
                    ' updates that row instead of inserting again.
                    If lblStatusID.Text = 0 Then lblStatusID.Text = ID

                    strLog = SysLogCategory.Modification
                    strSubject += "修改服务记录状态成功。"
                Else
                    strLog = SysLogCategory.Error
                    strSubject += "修改服务记录状态失败。"
                    strSubject += vbCrLf & vbCrLf
                    strSubject += ErrMsg
                End If
            ElseIf divError.Visible Then
                strLog = SysLogCategory.Error
                strSubject += "修改服务记录状态失败。"
                strSubject += vbCrLf & vbCrLf & lblErrorMsg.Text
            Else
                strLog = SysLogCategory.Error
                strSubject += "修改服务记录状态失败。状态名称 "
                strSubject += "'" & txtName.Text & "' 已经存在。"
                lblErrorMsg.Text &= "状态名称已经存在。"
                divError.Visible = True
            End If

            objHelp.AddSysLog(strSubject, strLog, UserName)
        End Sub

        ''' <summary>
        ''' Add or edit follows lblStatusID. The name is trimmed, each quote is doubled and it is
        ''' sent as a Unicode N'' literal, so O'Neil becomes N'O''Neil'.
        ''' </summary>
        Private Function GetSQL(ByVal nID As Integer) As String
            Dim SQL As String

            If lblStatusID.Text = 0 Then 'Add
                SQL = "INSERT INTO JobStatuses (StatusID, Status)"
                SQL += "VALUES ("
                SQL += nID & ", "
                SQL += "N'" & txtName.Text.Trim.Replace("'", "''") & "'"
                SQL += ")"
            Else 'Edit
                SQL = "UPDATE JobStatuses SET "
                SQL += "Status = N'" & txtName.Text.Trim.Replace("'", "''") & "' "
                SQL += "WHERE StatusID = " & nID
            End If

            GetSQL = SQL
        End Function

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            objHelp = New Helper
            UserName = Request.ServerVariables("REMOTE_USER")

            If Not Page.IsPostBack Then
                txtName.Attributes.Add("style", "width:100%")


                If Not Request.QueryString("StatusID") Is Nothing Then
                    ' A missing or non-numeric StatusID leaves the label unchanged and loads no
                    ' name.
                    If IsNumeric(Request.QueryString("StatusID")) Then
                        lblStatusID.Text = Request.QueryString("StatusID")
                        BindStatus()
                    End If
                End If


                ' Secure also shows and logs a denial, so a user without permission sees the
                ' reason and no save button.
                cmdSave.Visible = Secure()
            End If
        End Sub

        ''' <summary>
        ''' On an exception the result keeps its default False; the message and stack trace go into
        ''' ErrMsg for cmdSave_Click's log entry.
        ''' </summary>
        Private Function Save(ByVal nID As Integer, ByRef ErrMsg As String) As Boolean
            Try
                Save = objHelp.Execute(GetSQL(nID))
            Catch exp As Exception
                ErrMsg &= exp.Message & vbCrLf & vbCrLf & exp.StackTrace
                lblErrorMsg.Text += exp.Message
                divError.Visible = True
            End Try
        End Function

        ''' <summary>
        ''' Add mode needs CallStatusAdd and edit mode needs CallStatusEdit; each denial is logged
        ''' under Security. On an exception the result keeps its default False.
        ''' </summary>
        Private Function Secure() As Boolean
            Try
                Dim xSec As New Security

                If lblStatusID.Text = 0 Then
                    If Not xSec.GetPermission(Task.CallStatusAdd) Then
                        lblErrorMsg.Text = "新增服务记录状态被拒绝"
                        divError.Visible = True

                        Dim strLog As String = "新增服务记录状态被拒绝。"
                        objHelp.AddSysLog(strLog, SysLogCategory.Security, UserName)

                        Return False
                    End If
                Else
                    If Not xSec.GetPermission(Task.CallStatusEdit) Then
                        lblErrorMsg.Text = "修改服务记录状态被拒绝"
                        divError.Visible = True

                        Dim strLog As String = "修改服务记录状态被拒绝。"
                        objHelp.AddSysLog(strLog, SysLogCategory.Security, UserName)

                        Return False
                    End If
                End If

                Return True
            Catch ex As Exception
                lblErrorMsg.Text += ex.Message
                divError.Visible = True
            End Try
        End Function

        ''' <summary>
        ''' Excludes the status's own ID, so saving an unchanged name in edit mode still passes.
        ''' </summary>
        Private Function ValidateName() As Boolean
            Dim SQL As String
            Dim ds As DataSet

            Try
                SQL = "SELECT StatusID FROM JobStatuses "
                SQL += "WHERE Status = N'" & txtName.Text.Trim.Replace("'", "''") & "' AND "
                SQL += "StatusID <> " & lblStatusID.Text
                ds = objHelp.GetDataSet(SQL)

                ' A failed query also returns False, and shows the error panel, which cmdSave_Click
                ' tells apart from an existing name.
                ValidateName = (ds.Tables(0).Rows.Count = 0)
            Catch ex As Exception
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function

    End Class

End Namespace
