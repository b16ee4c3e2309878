' Lets a user add a new machine type or rename an existing one, with a type ID of 0 meaning a new
' record. Page_Load takes the TypeID from the query string into lblTypeID and loads the current
' name, which lblName keeps for the log. cmdSave_Click then runs Secure, ValidateName and Save in
' that order, and Save executes the statement that GetSQL builds. Every step reports problems
' through lblErrorMsg and divError, and cmdSave_Click reads divError to tell a failed query from a
' duplicate name.
Imports System.Data.SqlClient

Namespace MachineTypes
    Public Class Edit
        Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub
        Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
        Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
        Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
        Protected WithEvents lblTypeID As System.Web.UI.WebControls.Label
        Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
        Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
        Protected WithEvents lblName As System.Web.UI.WebControls.Label
        Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

        'NOTE: The following procedure is required by the Web Form Designer
        'Do not modify it using the code editor.
        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

#End Region
        ''' <summary>
        ''' Created anew in each Page_Load, so it must be set before any database or log call.
        ''' </summary>
        Dim objHelp As Helper
        Dim UserName As String

        ''' <summary>
        ''' Reads the name for the ID in lblTypeID into txtName and lblName; an ID with no row makes
        ''' Rows(0) throw, which is logged and shown.
        ''' </summary>
        Private Sub BindMachineType()
            Dim ds As DataSet
            Dim sSQL As String

            Try
                'get machine type
                sSQL = "SELECT TypeName FROM MachineTypes WHERE TypeID = " & lblTypeID.Text
                ds = objHelp.GetDataSet(sSQL)

                txtName.Text = ds.Tables(0).Rows(0)("TypeName")
                ' lblName keeps the loaded name across postbacks, so cmdSave_Click can log the old
                ' name next to the new one.
                lblName.Text = txtName.Text
            Catch Ex As Exception
                Dim message As String
                message = "读取计算机类型 (编号 " & lblTypeID.Text & ") 失败。"
                message &= vbNewLine & vbNewLine
                message &= Ex.Message & vbNewLine & vbNewLine & Ex.StackTrace
                objHelp.AddSysLog(message, SysLogCategory.Error, UserName)

                lblErrorMsg.Text &= Ex.Message
                divError.Visible = True
            End Try
        End Sub

        Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
            Dim ErrMsg As String
            Dim sLogMsg As String
            Dim nCat As SysLogCategory

            lblErrorMsg.Text = ""
            divError.Visible = False

            ' Permission is checked again on every save, not only at load; on refusal Secure has
            ' already logged and shown the message.
            If Not Secure() Then
                cmdSave.Visible = False
                Exit Sub
            End If

            'name cannot be empty
            If txtName.Text.Trim = "" Then Exit Sub

            ' The label text is compared numerically, so "0" selects the message for a new record.
            If lblTypeID.Text = 0 Then
                'log information for newly added machine type
                sLogMsg = "新增计算机类型."
                sLogMsg &= vbNewLine
                sLogMsg &= "计算机类型名称 - '" & txtName.Text & "'"
            Else
                'log information for edited machine type
                sLogMsg = "修改计算机类型 (编号 " & lblTypeID.Text & ")"
                sLogMsg &= vbNewLine
                sLogMsg &= "计算机类型名称由 '" & lblName.Text & "' 修改为 '" & txtName.Text & "'"
            End If

            sLogMsg &= vbNewLine

            'validate for the uniqueness of the type name
            If ValidateName() Then
                If Save(ErrMsg) Then
                    ' chkClose is checked only after a successful save.
                    chkClose.Checked = True
                    nCat = SysLogCategory.Modification
                    sLogMsg &= "成功"
                Else
                    nCat = SysLogCategory.Error
                    sLogMsg &= "失败"
                    sLogMsg &= vbNewLine & vbNewLine
                    sLogMsg &= ErrMsg
                End If
            ElseIf divError.Visible Then
                nCat = SysLogCategory.Error
                sLogMsg &= "失败"
                sLogMsg &= vbNewLine & vbNewLine & lblErrorMsg.Text
            Else
                nCat = SysLogCategory.Error
                sLogMsg &= "修改计算机类型失败。计算机类型名称"
                sLogMsg &= "'" & txtName.Text & "' 已经存在。"
                lblErrorMsg.Text &= "计算机类型名称已经存在"
                divError.Visible = True
            End If

            ' One log entry per attempt that passes the blank-name check: Modification on success
            ' and Error otherwise.
            objHelp.AddSysLog(sLogMsg, nCat, UserName)
        End Sub

        ''' <summary>
        ''' Builds an INSERT when the ID is 0 and an UPDATE otherwise; the name is trimmed and
        ''' single quotes doubled, so O'Neil becomes N'O''Neil'.
        ''' </summary>
        Private Function GetSQL() As String
            Dim sSQL As String

            If lblTypeID.Text = 0 Then
                sSQL = "INSERT INTO MachineTypes (TypeID, TypeName)"
                sSQL &= "VALUES ("
                ' The new TypeID comes from objHelp.GetNextID, not from the database at insert
                ' time.
                sSQL &= objHelp.GetNextID("MachineTypes", "TypeID", 1, 1) & ", "
                sSQL &= "N'" & txtName.Text.Trim.Replace("'", "''") & "'"
                sSQL &= ")"
            Else
                sSQL = "UPDATE MachineTypes SET "
                sSQL &= "TypeName = N'" & txtName.Text.Trim.Replace("'", "''") & "' "
                sSQL &= "WHERE TypeID = " & lblTypeID.Text
            End If

            GetSQL = sSQL
        End Function

        Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            objHelp = New Helper
            UserName = Request.ServerVariables("REMOTE_USER")
            ' On postback nothing is reloaded, so the name the user typed stays in txtName and
            ' lblName keeps the original.
            If Page.IsPostBack Then Exit Sub
            txtName.Attributes.Add("style", "width:100%")

            'get the type ID
            If Not Request.QueryString("TypeID") Is Nothing Then
                ' A missing or non-numeric TypeID leaves lblTypeID at its initial text and loads
                ' nothing.
                If IsNumeric(Request.QueryString("TypeID")) Then
                    lblTypeID.Text = Request.QueryString("TypeID")
                    BindMachineType()
                End If
            End If

            'secure
            cmdSave.Visible = Secure()
        End Sub

        ''' <summary>
        ''' Returns what objHelp.Execute returns; if it throws, the result stays False, ErrMsg
        ''' receives the message and stack trace for the log, and the page shows only the message.
        ''' </summary>
        Private Function Save(ByRef ErrMsg As String) As Boolean
            Try
                Save = objHelp.Execute(GetSQL)
            Catch Ex As Exception
                ErrMsg &= Ex.Message & vbNewLine & vbNewLine & Ex.StackTrace
                lblErrorMsg.Text &= Ex.Message
                divError.Visible = True
            End Try
        End Function

        ''' <summary>
        ''' Checks the add permission for ID 0 and the edit permission otherwise, and writes a
        ''' Security log entry on refusal; an exception returns False without logging.
        ''' </summary>
        Private Function Secure() As Boolean
            Try
                Dim security As New Security

                If lblTypeID.Text = 0 Then
                    If Not security.GetPermission(Task.MachineTypeAdd) Then
                        'secure inserting
                        lblErrorMsg.Text = "新增计算机类型被拒绝"
                        divError.Visible = True

                        Dim sLogMsg As String
                        sLogMsg = "新增计算机类型被拒绝。"
                        objHelp.AddSysLog(sLogMsg, SysLogCategory.Security, UserName)

                        Secure = False
                        Exit Function
                    End If
                Else
                    If Not security.GetPermission(Task.MachineTypeEdit) Then
                        'secure editing
                        lblErrorMsg.Text = "修改计算机类型被拒绝"
                        divError.Visible = True

                        Dim sLogMsg As String
                        sLogMsg = "修改计算机类型被拒绝。"
                        objHelp.AddSysLog(sLogMsg, SysLogCategory.Security, UserName)

                        Secure = False
                        Exit Function
                    End If
                End If

                Secure = True
            Catch Ex As Exception
                lblErrorMsg.Text &= Ex.Message
                divError.Visible = True
            End Try
        End Function

        ''' <summary>
        ''' Looks for another row with the same trimmed name but a different TypeID. Excluding its
        ''' own ID lets an edit keep its current name: saving type 5 unchanged finds no other row
        ''' and returns True.
        ''' </summary>
        Private Function ValidateName() As Boolean
            Try
                Dim sSQL As String
                Dim ds As DataSet

                sSQL = "SELECT TypeID FROM MachineTypes "
                sSQL &= "WHERE TypeName = N'" & txtName.Text.Trim.Replace("'", "''") & "' AND "
                sSQL &= "TypeID <> " & lblTypeID.Text
                ds = objHelp.GetDataSet(sSQL)

                ' An exception leaves this False and shows the error panel, so nothing is saved
                ' and the caller logs the error.
                ValidateName = ds.Tables(0).Rows.Count = 0
            Catch Ex As Exception
                lblErrorMsg.Text &= Ex.Message
                divError.Visible = True
            End Try
        End Function

    End Class
End Namespace
