' Lets a user with the software edit permission put software records into a group. The group is
' either an existing one picked from the dropdown or a new one built from the entered name,
' licence count and approved flag. On first load the page binds the groups, copies the
' query-string id into lblID and shows the save button only when Secure passes. On save, GroupID 0
' goes through SaveNewGroup, and a positive ID then drives SaveGroupAssign, which updates every
' software row whose ID is listed in lblID. Each outcome is written to the system log under the
' current user.
Imports cam
Imports System.Web.UI.HtmlControls

Namespace Global.oblevex.Software

    Public Class GroupIt : Inherits System.Web.UI.Page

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
        ''' objHelp and UserName are set in Page_Load on every request, postbacks included, because
        ''' page fields do not survive between requests; cmdSave_Click runs after Load and relies on
        ''' both.
        ''' </summary>
        Private objHelp As Helper
        Private UserName As String

        Protected WithEvents cboGroups As System.Web.UI.WebControls.DropDownList
        Protected WithEvents txtGroupName As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtCAL As System.Web.UI.WebControls.TextBox
        Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
        Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
        Protected WithEvents divError As HtmlGenericControl
        Protected WithEvents lblID As System.Web.UI.WebControls.Label
        Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
        Protected WithEvents chkGroup As System.Web.UI.WebControls.CheckBox
        Protected WithEvents chkApproved As System.Web.UI.WebControls.CheckBox

        Private Sub BindGroups()
            Try
                Dim sql As String = "SELECT GroupID, GroupName FROM SoftwareGroups "
                ' The union adds a placeholder row with GroupID 0, which cmdSave_Click treats as a
                ' request to create a new group rather than use an existing one.
                sql &= "UNION SELECT 0 AS GroupID, N'< 形成新的群组 >' AS GroupName "
                sql &= "ORDER BY GroupName"
                Dim ds As DataSet = objHelp.GetDataSet(sql)
                cboGroups.DataSource = ds
                cboGroups.DataBind()
                cboGroups.SelectedIndex = 0
            Catch ex As Exception
                ' The full message and stack trace go to the system log, while only the message is
                ' appended to the on-page error label.
                Dim strError As String = "读取软件群组失败。"
                strError &= ControlChars.NewLine & ControlChars.NewLine
                strError &= ex.Message & ControlChars.NewLine
                strError &= ControlChars.NewLine & ex.StackTrace
                objHelp.AddSysLog(strError, SysLogCategory.Error, UserName)
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Sub

        Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSave.Click
            Dim ErrMsg As String
            ' Permission is checked again on postback, since hiding the button on first load does
            ' not stop a posted click.
            If Not Secure() Then
                cmdSave.Visible = False
                Exit Sub
            End If
            ' The value comes from the bound GroupID column, so 0 means the placeholder row was
            ' chosen.
            Dim GroupID As Integer = CType(cboGroups.SelectedItem.Value, Integer)
            Dim auditCategory As SysLogCategory

            ' 不是用现存群组，而是形成新的群组
            If GroupID = 0 Then
                Dim strLog As String = "新增软件群组纪录"
                strLog &= ControlChars.NewLine
                strLog &= "群组名称 - '" & txtGroupName.Text & "'" & ControlChars.NewLine
                strLog &= "许可证数量 - '" & txtCAL.Text & "'" & ControlChars.NewLine
                strLog &= "软件群组是"
                If chkApproved.Checked Then
                    strLog &= "允许"
                Else
                    strLog &= "不允许"
                End If
                strLog &= ControlChars.NewLine
                ' SaveNewGroup returns 0 when it catches an exception, which leaves GroupID at 0
                ' and skips the assignment block below. For example, a non-numeric licence count
                ' makes CInt throw, the log records failure, and no software is moved.
                GroupID = SaveNewGroup(ErrMsg)
                If ErrMsg = "" Then
                    auditCategory = SysLogCategory.Modification
                    strLog &= "成功"
                Else
                    auditCategory = SysLogCategory.Error
                    strLog &= "失败"
                    strLog &= ControlChars.NewLine & ControlChars.NewLine
                    strLog &= ErrMsg
                End If
                objHelp.AddSysLog(strLog, auditCategory, UserName)
            End If

            ' GroupID 应已定义（从Dropdown 列表或新形成）
            If GroupID > 0 Then
                ' Names are read before the update so the log lists the software being grouped.
                Dim strNames As String = GetNames()
                Dim strLog As String = "用以下软件形成软件群组"
                ErrMsg = ""
                If SaveGroupAssign(GroupID, ErrMsg) Then
                    strLog &= "成功"
                    auditCategory = SysLogCategory.Modification
                    ' chkClose is ticked only when the assignment succeeds.
                    chkClose.Checked = True
                Else
                    auditCategory = SysLogCategory.Error
                    strLog &= "失败"
                End If
                strLog &= ControlChars.NewLine & ControlChars.NewLine
                strLog &= strNames
                strLog &= ControlChars.NewLine & ControlChars.NewLine
                If ErrMsg <> "" Then strLog &= ErrMsg
                objHelp.AddSysLog(strLog, auditCategory, UserName)
            End If
        End Sub

        Private Function GetNames() As String
            Try
                Dim sql As String
                sql = "SELECT Description FROM Software WHERE SoftwareID IN (" & GetIDList() & ")"
                Dim ds As DataSet = objHelp.GetDataSet(sql)
                Dim dr As DataRow
                Dim NameStr As String = ""
                For Each dr In ds.Tables(0).Rows
                    ' Each Description is followed by a newline; on an exception the function ends
                    ' without Return and yields Nothing, so the log gets no names.
                    NameStr &= dr(0) & ControlChars.NewLine
                Next
                Return NameStr
            Catch ex As Exception
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function

        ''' <summary>
        ''' Rebuilds lblID's comma-separated text by parsing each part as an invariant-culture
        ''' integer and rejoining, so " 12, 7" becomes "12,7". A part that is not an integer,
        ''' including empty text, makes Integer.Parse throw, which GetNames and SaveGroupAssign
        ''' catch.
        ''' </summary>
        Private Function GetIDList() As String
            Dim part As String
            Dim list As String = ""
            For Each part In lblID.Text.Split(","c)
                If list <> "" Then list &= ","
                list &= Integer.Parse(part.Trim(), System.Globalization.NumberStyles.Integer, _
                    System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
            Next
            Return list
        End Function

        ''' <summary>
        ''' Attributes on web controls are kept in view state, so adding them only on first load
        ''' keeps them across postbacks; changing the dropdown calls the client function toggleTR.
        ''' </summary>
        Private Sub InitAttributes()
            cboGroups.Attributes.Add("style", "width:100%")
            cboGroups.Attributes.Add("onchange", "toggleTR()")
            txtCAL.Attributes.Add("style", "width:100%")
            txtGroupName.Attributes.Add("style", "width:100%")
        End Sub

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            objHelp = New Helper
            UserName = Request.ServerVariables("REMOTE_USER")
            If Not Page.IsPostBack Then
                InitAttributes()
                BindGroups()
                ' The query-string id is copied into lblID only if IsNumeric accepts it; otherwise
                ' lblID keeps its markup text.
                If Not Request.QueryString("id") Is Nothing Then
                    If IsNumeric(Request.QueryString("id")) Then
                        lblID.Text = Request.QueryString("id")
                    End If
                End If
                cmdSave.Visible = Secure()
            End If
        End Sub

        ''' <summary>
        ''' Returns whatever objHelp.Execute reports. On an exception the function ends without
        ''' Return, so it yields False, and ErrMsg carries the message and stack trace.
        ''' </summary>
        Private Function SaveGroupAssign(ByVal GroupID As Integer, ByRef ErrMsg As String) As Boolean
            Try
                Dim sql As String
                sql = "UPDATE Software SET GroupID = " & GroupID & " WHERE SoftwareID IN (" & GetIDList() & ")"
                Return objHelp.Execute(sql)
            Catch ex As Exception
                ErrMsg &= ex.Message & ControlChars.NewLine & ControlChars.NewLine
                ErrMsg &= ex.StackTrace
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function

        ''' <summary>
        ''' Takes the next ID from objHelp.GetNextID, then inserts a row with the trimmed name
        ''' (single quotes doubled for the N'' literal), the CAL as an integer and Approved as 1 or
        ''' 0. It returns the new ID on success and otherwise 0, the Integer default.
        ''' </summary>
        Private Function SaveNewGroup(ByRef ErrMsg As String) As Integer
            Try
                Dim newID As Integer = CType(objHelp.GetNextID("SoftwareGroups", "GroupID", 1, 1), Integer)
                Dim sql As String = "INSERT INTO SoftwareGroups (GroupID, GroupName, CAL, Approved) "
                sql &= "VALUES (" & newID & ", "
                sql &= "N'" & txtGroupName.Text.Trim.Replace("'", "''") & "', "
                sql &= CInt(txtCAL.Text) & ", "
                If chkApproved.Checked Then
                    sql &= 1
                Else
                    sql &= 0
                End If
                sql &= ")"
                If objHelp.Execute(sql) Then
                    Return newID
                End If
            Catch ex As Exception
                ErrMsg &= ex.Message & ControlChars.NewLine & ControlChars.NewLine
                ErrMsg &= ex.StackTrace
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function

        ''' <summary>
        ''' Returns True only when the current user holds Task.SoftwareEdit. A denial is shown on
        ''' the page and logged under the security category, and an exception ends without Return,
        ''' yielding False.
        ''' </summary>
        Private Function Secure() As Boolean
            ' only users with the software edit privilege can access this page
            Try
                Dim objSecure As New Security
                If Not objSecure.GetPermission(Task.SoftwareEdit) Then
                    lblErrorMsg.Text = "修改软件群组被拒绝"
                    divError.Visible = True
                    Dim strLog As String = "修改软件群组被拒绝。"
                    objHelp.AddSysLog(strLog, SysLogCategory.Security, UserName)
                    Return False
                End If
                Return True
            Catch ex As Exception
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function

    End Class

End Namespace
