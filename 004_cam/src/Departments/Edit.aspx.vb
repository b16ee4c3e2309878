Namespace Departments
''' <summary>
''' Adds a new department or renames an existing one in a popup page. On the first request,
''' Page_Load reads a numeric DeptID from the query string into lblDeptID and loads the current name
''' through BindDept. It then shows cmdSave only when Secure grants the add or edit permission. On
''' save, cmdSave_Click checks the permission again, rejects a blank name and checks that the name
''' is unique with ValidateName. Save then runs the INSERT or UPDATE built by GetSQL. Helper methods
''' report failures by appending to lblErrorMsg and showing divError, which cmdSave_Click reads
''' afterwards to choose what it logs.
''' </summary>
Public Class Edit
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Created again in every Page_Load, so every handler below can use it.
    ''' </summary>
    Dim objHelp As Helper
    ''' <summary>
    ''' Taken from REMOTE_USER and written with each system log entry.
    ''' </summary>
    Dim UserName As String

    Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    ''' <summary>
    ''' Holds the department id across postbacks; the methods below treat a value of 0 as a new
    ''' record and any other value as an edit.
    ''' </summary>
    Protected WithEvents lblDeptID As System.Web.UI.WebControls.Label
    Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
    Protected WithEvents cmdClose As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Keeps the name as it was loaded, so the edit log can show both the old and the new name.
    ''' </summary>
    Protected WithEvents lblName As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

    '注意:  以下的预留声明是 Web 窗体设计器所必需的。
    '请不要删除或移动它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '注意: 以下代码是 Web 窗体设计器所必需的。
        '请不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub
#Region " Private "
    Private Sub BindDept()
        Try
            ' Expects one row; if no department has this id, Rows(0) throws and the Catch below
            ' handles it.
            Dim strSQL As String = "SELECT DeptName FROM Depts WHERE DeptID = " & lblDeptID.Text
            Dim ds As DataSet = objHelp.GetDataSet(strSQL)
            txtName.Text = ds.Tables(0).Rows(0).Item("DeptName")
            lblName.Text = txtName.Text
        Catch Ex As Exception
            Dim strErr As String = "读取部门记录 (编号 " & lblDeptID.Text & ") 失败。"
            strErr &= vbCrLf & vbCrLf
            strErr &= Ex.Message & vbCrLf & vbCrLf & Ex.StackTrace
            objHelp.AddSysLog(strErr, SysLogCategory.Error, UserName)

            ' Only the message is shown on the page; the full stack trace goes to the log above.
            lblErrorMsg.Text &= Ex.Message
            divError.Visible = True
        End Try
    End Sub
    ''' <summary>
    ''' Returns False when Execute throws, because the function value is never assigned; ErrMsg then
    ''' carries the message and trace for the caller's log entry.
    ''' </summary>
    Private Function Save(ByRef ErrMsg As String) As Boolean
        Try
            Save = objHelp.Execute(GetSQL())
        Catch Ex As Exception
            ErrMsg = ErrMsg & Ex.Message & vbCrLf & vbCrLf & Ex.StackTrace
            lblErrorMsg.Text &= Ex.Message
            divError.Visible = True
        End Try
    End Function
    ''' <summary>
    ''' If anything throws, the function falls through with its default False, so cmdSave stays
    ''' hidden.
    ''' </summary>
    Private Function Secure() As Boolean
        Try
            Dim objScty As Security = New Security
            Dim strErrMsg As String

            '权限验证
            If lblDeptID.Text = 0 Then
                '新增
                If objScty.GetPermission(Task.DepartmentAdd) = False Then
                    lblErrorMsg.Text = "新增部门记录被拒绝"
                    divError.Visible = True

                    strErrMsg = "新增部门记录被拒绝。"
                    objHelp.AddSysLog(strErrMsg, SysLogCategory.Security, UserName)
                    Return False
                End If
            Else
                '修改
                If objScty.GetPermission(Task.DepartmentEdit) = False Then
                    lblErrorMsg.Text = "修改部门记录被拒绝"
                    divError.Visible = True

                    strErrMsg = "修改部门记录被拒绝。"
                    objHelp.AddSysLog(strErrMsg, SysLogCategory.Security, UserName)
                    Return False
                End If
            End If

            Return True
        Catch Ex As Exception
            lblErrorMsg.Text &= Ex.Message
            divError.Visible = True
        End Try
    End Function
    ''' <summary>
    ''' True when no other department already has the trimmed name. Excluding the record's own
    ''' DeptID lets an edit keep its name: renaming department 5 from "Sales" to "Sales" finds no
    ''' row. An exception returns False with divError shown, which cmdSave_Click treats differently
    ''' from a duplicate name.
    ''' </summary>
    Private Function ValidateName() As Boolean
        Try
            Dim strSQL As String

            strSQL = "SELECT DeptID FROM Depts "
            ' Doubling quotes keeps a name such as O'Neil inside the N'...' literal as O''Neil.
            strSQL &= "WHERE DeptName = N'" & txtName.Text.Trim.Replace("'", "''") & "' AND "
            strSQL &= "DeptID <> " & lblDeptID.Text

            Dim ds As DataSet = objHelp.GetDataSet(strSQL)
            Return ds.Tables(0).Rows.Count = 0
        Catch Ex As Exception
            lblErrorMsg.Text &= Ex.Message
            divError.Visible = True
        End Try
    End Function

#End Region
#Region " Form Event "
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页的用户代码
        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        ' Runs only on the first request; later postbacks rely on view state for lblDeptID,
        ' lblName and cmdSave visibility.
        If Not Page.IsPostBack Then
            txtName.Attributes.Add("style", "width:100%")

            ' If DeptID is missing or not numeric, lblDeptID is left unchanged and no record is
            ' loaded.
            If Request.QueryString("DeptID") Is Nothing = False Then
                If IsNumeric(Request.QueryString("DeptID")) Then
                    lblDeptID.Text = Request.QueryString("DeptID")
                    '编辑现有部门
                    BindDept()
                End If
            End If
            cmdSave.Visible = Secure()
        End If
    End Sub
    Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        ' Clears errors from earlier clicks, so the divError check below reflects only this
        ' attempt.
        lblErrorMsg.Text = ""
        divError.Visible = False

        If Secure() = False Then
            cmdSave.Visible = False
            Exit Sub
        End If

        ' A blank name exits without writing a log entry.
        If txtName.Text.Trim = "" Then Exit Sub

        Dim strErrMsg As String
        Dim strLogMsg As String
        Dim objCategory As SysLogCategory
        ' The log header is built before validation so that each branch below only appends its
        ' outcome.
        If lblDeptID.Text = 0 Then
            strLogMsg = "新增部门记录"
            strLogMsg &= vbCrLf
            strLogMsg &= "部门名称 - '" & txtName.Text & "'."
        Else
            strLogMsg = "修改部门记录 (编号 " & lblDeptID.Text & ")."
            strLogMsg &= vbCrLf
            strLogMsg &= "部门名称由 '" & lblName.Text & "' 修改为 '" & txtName.Text & "'."
        End If
        strLogMsg &= vbCrLf

        ' There are three outcomes: the record is saved (or the save fails), ValidateName itself
        ' fails and has set divError, or the name is already taken.
        If ValidateName() Then
            If Save(strErrMsg) Then
                chkClose.Checked = True 'close popup window
                objCategory = SysLogCategory.Modification
                strLogMsg &= "修改部门记录成功。"
            Else
                objCategory = SysLogCategory.Error
                strLogMsg &= "修改部门记录失败。"
                strLogMsg &= vbCrLf
                strLogMsg &= vbCrLf
                strLogMsg &= strErrMsg
            End If
        ElseIf divError.Visible Then
            objCategory = SysLogCategory.Error
            strLogMsg &= "修改部门失败。"
            strLogMsg &= vbCrLf & vbCrLf & lblErrorMsg.Text
        Else
            objCategory = SysLogCategory.Error
            strLogMsg &= "修改部门失败。部门名称"
            strLogMsg &= "'" & txtName.Text & "' 已经存在。"

            lblErrorMsg.Text &= "部门名称已经存在。"
            divError.Visible = True
        End If

        objHelp.AddSysLog(strLogMsg, objCategory, UserName)
    End Sub
    ''' <summary>
    ''' For a new record, the id comes from objHelp.GetNextID. The name is trimmed and its quotes
    ''' doubled, as in ValidateName.
    ''' </summary>
    Private Function GetSQL() As String
        If lblDeptID.Text = 0 Then
            GetSQL = "INSERT INTO Depts (DeptID, DeptName)"
            GetSQL &= "VALUES ("
            GetSQL &= objHelp.GetNextID("Depts", "DeptID", 1, 1) & ", "
            GetSQL &= "N'" & txtName.Text.Trim.Replace("'", "''") & "'"
            GetSQL &= ")"
        Else
            GetSQL = "UPDATE Depts SET "
            GetSQL &= "DeptName = N'" & txtName.Text.Trim.Replace("'", "''") & "' "
            GetSQL &= "WHERE DeptID = " & lblDeptID.Text
        End If
    End Function

#End Region

End Class
End Namespace
