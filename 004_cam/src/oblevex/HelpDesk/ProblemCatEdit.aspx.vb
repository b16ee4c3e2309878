Option Explicit On 

Imports cam
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Global.oblevex.HelpDesk
    ''' <summary>
    ''' Edits a single ProblemCats row. A zero id in lblCatID selects add mode and any other id
    ''' selects edit mode. A save runs in this order: Secure, the required-name check, ValidateName,
    ''' Save, and then one system-log entry.
    ''' </summary>
    Public Class ProblemCatEdit
        Inherits Page

        ''' <summary>
        ''' Set to checked after a successful save. This class only writes it and never reads it.
        ''' </summary>
        Protected WithEvents chkClose As CheckBox
        Protected WithEvents txtName As TextBox
        Protected WithEvents cmdSave As Button
        Protected WithEvents lblName As Label
        Protected WithEvents lblErrorMsg As Label
        Protected WithEvents rfvName As RequiredFieldValidator
        ''' <summary>
        ''' Holds the record id across postbacks through view state. Every method compares it to
        ''' zero to choose between insert and update.
        ''' </summary>
        Protected WithEvents lblCatID As Label
        Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

        ''' <summary>
        ''' Created anew in each Page_Load, so each request uses a fresh instance.
        ''' </summary>
        Private objHelp As Helper
        Private UserName As String
        ''' <summary>
        ''' Set only by ValidateName's catch block, so cmdSave_Click can tell a failed duplicate
        ''' check from a real duplicate.
        ''' </summary>
        Private sNameCheckError As String

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            '
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            '
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' Loads the stored name into txtName and also copies it to lblName. lblName keeps the
        ''' original name, so the log can show the change from the old name to the new one.
        ''' </summary>
        Private Sub BindCats()
            Try
                Dim ds As DataSet
                Dim sSQL As String = _
                    "SELECT CatName FROM ProblemCats WHERE CatID = " & lblCatID.Text
                ds = objHelp.GetDataSet(sSQL)
                ' If no row matches the id, Rows(0) throws, and the catch block logs the failure
                ' and shows the message.
                txtName.Text = CStr(ds.Tables(0).Rows(0)("CatName"))
                lblName.Text = txtName.Text
            Catch ex As Exception
                Dim sMsg As String = "读取问题种类记录 (编号 " & lblCatID.Text & ") 失败。"
                sMsg &= vbNewLine & vbNewLine
                sMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
                objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Error display is cleared first so that messages from an earlier postback do not carry
        ''' over into this one.
        ''' </summary>
        Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As EventArgs) _
            Handles cmdSave.Click
            lblErrorMsg.Text = ""
            divError.Visible = False

            '-- security
            If Not Secure() Then
                cmdSave.Visible = False
                Return
            End If

            '-- check req. fields
            If txtName.Text.Trim = "" Then Return

            '-- log
            Dim sMsg As String
            If CDbl(lblCatID.Text) = 0 Then
                sMsg = "新增问题种类记录"
                sMsg &= vbNewLine
                sMsg &= "问题种类名称 - '" & txtName.Text & "'."
            Else
                sMsg = "修改问题种类记录 (编号 " & lblCatID.Text & ")."
                sMsg &= vbNewLine
                sMsg &= "问题种类名称由 '" & lblName.Text & "' 修改为 '" & _
                    txtName.Text & "'."
            End If
            sMsg &= vbNewLine

            Dim sError As String
            Dim oCategory As SysLogCategory
            ' There are three outcomes. The name is unique and the save is attempted, or the
            ' lookup threw (sNameCheckError is set), or another row already has the name.
            If ValidateName() Then
                If Save(sError) Then
                    chkClose.Checked = True
                    oCategory = SysLogCategory.Modification
                    sMsg &= "修改问题种类记录成功。"
                Else
                    oCategory = SysLogCategory.Error
                    sMsg &= "修改问题种类记录失败。"
                    sMsg &= vbNewLine & vbNewLine & sError
                End If
            ElseIf Not sNameCheckError Is Nothing Then
                oCategory = SysLogCategory.Error
                sMsg &= "修改问题种类记录失败。"
                sMsg &= vbNewLine & vbNewLine & sNameCheckError
            Else
                oCategory = SysLogCategory.Error
                sMsg &= "修改问题种类失败。问题种类名称" & _
                    "'" & txtName.Text & "' 已经存在。"
                lblErrorMsg.Text &= "问题种类名称已经存在。"
                divError.Visible = True
            End If

            '-- log
            objHelp.AddSysLog(sMsg, oCategory, UserName)

        End Sub

        ''' <summary>
        ''' Builds an INSERT in add mode or an UPDATE in edit mode. The new id is fetched only when
        ''' the INSERT is built.
        ''' </summary>
        Private Function GetSQL() As String
            Dim sSQL As String
            If CDbl(lblCatID.Text) = 0 Then
                sSQL = "INSERT INTO ProblemCats (CatID, CatName)"
                sSQL &= "VALUES ("
                sSQL &= objHelp.GetNextID("ProblemCats", "CatID", 1, 1) & ", "
                ' The name is trimmed and each single quote is doubled inside an N'' literal. For
                ' example, O'Brien becomes N'O''Brien'.
                sSQL &= "N'" & txtName.Text.Trim.Replace("'", "''") & "'"
                sSQL &= ")"
            Else
                sSQL = "UPDATE ProblemCats SET "
                sSQL &= "CatName = N'" & txtName.Text.Trim.Replace("'", "''") & "' "
                sSQL &= "WHERE CatID = " & lblCatID.Text
            End If
            Return sSQL
        End Function

        Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            objHelp = New Helper
            ' The authenticated user name from the server variables, used for every log entry.
            UserName = Request.ServerVariables("REMOTE_USER")

            ' Setup runs only on the first request. On postbacks the label and text box keep their
            ' values through view state.
            If Not Page.IsPostBack Then

                txtName.Attributes.Add("style", "width:100%")

                ' A missing or non-numeric CatID leaves lblCatID unchanged, so the page stays in
                ' add mode.
                If Not Request.QueryString("CatID") Is Nothing Then
                    'update mode
                    If IsNumeric(Request.QueryString("CatID")) Then
                        lblCatID.Text = Request.QueryString("CatID")
                        BindCats()
                    End If
                End If

                '-- always hide save button if no sufficient permission
                cmdSave.Visible = Secure()

            End If 'not page.ispostback

        End Sub

        ''' <summary>
        ''' Error text is appended to the ByRef argument. On an exception the function ends without
        ''' a Return and yields False.
        ''' </summary>
        Private Function Save(ByRef ErrMsg As String) As Boolean
            Try
                Return objHelp.Execute(GetSQL())
            Catch ex As Exception
                ErrMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function

        ''' <summary>
        ''' Checks the add permission when the id is zero and the edit permission otherwise. A
        ''' denial replaces the error label text and writes a Security log entry. An exception
        ''' returns the default False.
        ''' </summary>
        Private Function Secure() As Boolean
            Try
                Dim objSecure As New Security
                If CDbl(lblCatID.Text) = 0 Then
                    '-- permission to add 
                    If Not objSecure.GetPermission(Task.ProblemCatAdd) Then
                        lblErrorMsg.Text = "新增问题种类记录被拒绝"
                        divError.Visible = True
                        Dim sMsg As String = "新增问题种类记录被拒绝。"
                        objHelp.AddSysLog(sMsg, _
                            SysLogCategory.Security, UserName)
                        Return False
                    End If
                Else
                    '-- permission to edit
                    If Not objSecure.GetPermission(Task.ProblemCatEdit) Then
                        lblErrorMsg.Text = "修改问题种类记录被拒绝"
                        divError.Visible = True
                        Dim sMsg As String = "修改问题种类记录被拒绝。"
                        objHelp.AddSysLog(sMsg, _
                            SysLogCategory.Security, UserName)
                        Return False
                    End If
                End If
                Return True
            Catch ex As Exception
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function

        ''' <summary>
        ''' Looks for any other row with the same trimmed name, excluding the current id. A record
        ''' saved under its own unchanged name therefore passes. For example, row 5 named Network
        ''' can be saved as Network, but a new row with that name fails.
        ''' </summary>
        Private Function ValidateName() As Boolean
            Try
                Dim ds As DataSet
                Dim sSQL As String
                sSQL = "SELECT CatID FROM ProblemCats "
                sSQL &= "WHERE CatName = N'" & txtName.Text.Trim.Replace("'", "''") & "' AND "
                sSQL &= "CatID <> " & lblCatID.Text
                ds = objHelp.GetDataSet(sSQL)
                Return (ds.Tables(0).Rows.Count = 0)
            Catch ex As Exception
                sNameCheckError = ex.Message & vbNewLine & vbNewLine & ex.StackTrace
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try

        End Function

    End Class
End Namespace
