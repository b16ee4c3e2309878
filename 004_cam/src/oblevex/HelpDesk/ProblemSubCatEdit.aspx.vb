Option Strict On
Option Explicit On 


Imports cam
Imports System.Web.UI
Imports System.Web.UI.WebControls


Namespace Global.oblevex.HelpDesk
    ''' <summary>
    ''' Edits a single ProblemSubCats row, and each new row is tied to a CatID taken from cboCat. A
    ''' zero lblSubCatID means add mode and any other value means edit mode. A CatID in the query
    ''' string preselects the category and hides its row of the form.
    ''' </summary>
    Public Class ProblemSubCatEdit
        Inherits Page

        Protected WithEvents cmdSave As Button
        Protected WithEvents txtName As TextBox
        Protected WithEvents lblName As Label
        Protected WithEvents rfvName As RequiredFieldValidator
        Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
        Protected WithEvents chkClose As CheckBox
        Protected WithEvents lblErrorMsg As Label
        Protected WithEvents lblSubCatID As Label
        ''' <summary>
        ''' Filled from ProblemCats ordered by name. Its selected value is used as CatID only when a
        ''' row is inserted.
        ''' </summary>
        Protected WithEvents cboCat As DropDownList
        ''' <summary>
        ''' Hidden when the category is already given in the query string, so the user cannot change
        ''' the preselected category.
        ''' </summary>
        Protected WithEvents trCat As System.Web.UI.HtmlControls.HtmlTableRow

        Private objHelp As Helper
        Private UserName As String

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
        ''' Binds the whole query result to the drop-down. Failures are logged and shown, and the
        ''' page still loads.
        ''' </summary>
        Private Sub BindCats()
            Try
                Dim sSQL As String = _
                    "SELECT * FROM ProblemCats ORDER BY CatName"
                cboCat.DataSource = objHelp.GetDataSet(sSQL)
                cboCat.DataBind()
            Catch ex As Exception
                Dim sMsg As String = "读取问题种类记录失败。"
                sMsg &= vbNewLine & vbNewLine
                sMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
                objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Loads the stored name and keeps a copy in lblName, so the rename log can show the old
        ''' name next to the new one.
        ''' </summary>
        Private Sub BindSubCats()
            Try
                Dim ds As DataSet
                Dim sSQL As String = _
                    "SELECT SubCatName FROM ProblemSubCats WHERE SubCatID = " & lblSubCatID.Text
                ds = objHelp.GetDataSet(sSQL)
                txtName.Text = CStr(ds.Tables(0).Rows(0)("SubCatName"))
                lblName.Text = txtName.Text
            Catch ex As Exception
                Dim sMsg As String = "读取问题记录 (编号 " & lblSubCatID.Text & ") 失败。"
                sMsg &= vbNewLine & vbNewLine
                sMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
                objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Sub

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
            ' The id is settled before validation and saving, so the same number goes into the
            ' INSERT and afterwards into lblSubCatID.
            Dim nID As Integer = CInt(lblSubCatID.Text)
            If nID = 0 Then
                ' Option Strict On requires an explicit CInt on the value that GetNextID returns.
                nID = CInt(objHelp.GetNextID("ProblemSubCats", "SubCatID", 1, 1))
            End If
            ' Add mode is tested on the label and not on nID, because nID may already hold the
            ' newly fetched id.
            If CDbl(lblSubCatID.Text) = 0 Then
                sMsg = "新增问题记录"
                sMsg &= vbNewLine
                sMsg &= "问题名称 - '" & txtName.Text & "'."
            Else
                sMsg = "修改问题记录 (编号 " & lblSubCatID.Text & ")."
                sMsg &= vbNewLine
                sMsg &= "问题名称由 '" & lblName.Text & "' 修改为 '" & _
                    txtName.Text & "'."
            End If
            sMsg &= vbNewLine


            Dim sError As String
            Dim oCategory As SysLogCategory
            If ValidateName() Then
                If Save(nID, sError) Then
                    chkClose.Checked = True
                    ' After an insert, the label takes the new id, so a later postback on the same
                    ' page updates that row. For example, a new id of 12 makes the next save an
                    ' UPDATE of SubCatID 12.
                    If CDbl(lblSubCatID.Text) = 0 Then
                        lblSubCatID.Text = CStr(nID)
                    End If
                    oCategory = SysLogCategory.Modification
                    sMsg &= "修改问题记录成功。"
                Else
                    oCategory = SysLogCategory.Error
                    sMsg &= "修改问题记录失败。"
                    sMsg &= vbNewLine & vbNewLine & sError
                End If
            Else
                oCategory = SysLogCategory.Error
                ' cmdSave_Click hides divError at its start, and only ValidateName's catch block
                ' shows it again. A visible divError therefore means the lookup threw, and the
                ' exception message is copied from lblErrorMsg into the log. A hidden divError
                ' means the name is a duplicate.
                If divError.Visible Then
                    sMsg &= "修改问题记录失败。"
                    sMsg &= vbNewLine & vbNewLine & lblErrorMsg.Text
                Else
                    sMsg &= "修改问题失败。问题名称" & _
                        "'" & txtName.Text & "' 已经存在。"
                    lblErrorMsg.Text &= "问题名称已经存在。"
                    divError.Visible = True
                End If
            End If

            '-- log
            objHelp.AddSysLog(sMsg, oCategory, UserName)

        End Sub

        ''' <summary>
        ''' The UPDATE changes only the name and leaves the row's CatID as it is.
        ''' </summary>
        Private Function GetSQL(ByVal nID As Integer) As String
            Dim sSQL As String
            If CDbl(lblSubCatID.Text) = 0 Then
                sSQL = "INSERT INTO ProblemSubCats (SubCatID, CatID, SubCatName)"
                sSQL &= "VALUES ("
                sSQL &= CStr(nID) & ", "
                ' CInt forces the selected value to an integer before it is written into the SQL
                ' text.
                sSQL &= CStr(CInt(cboCat.SelectedValue)) & ", "
                sSQL &= "N'" & txtName.Text.Trim.Replace("'", "''") & "'"
                sSQL &= ")"
            Else
                sSQL = "UPDATE ProblemSubCats SET "
                sSQL &= "SubCatName = N'" & txtName.Text.Trim.Replace("'", "''") & "' "
                sSQL &= "WHERE SubCatID = " & CStr(nID)
            End If
            Return sSQL
        End Function

        Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            objHelp = New Helper
            UserName = Request.ServerVariables("REMOTE_USER")

            If Not Page.IsPostBack Then

                cboCat.Style.Add("width", "100%")
                txtName.Style.Add("width", "100%")

                '-- bind cats
                BindCats()

                ' Any numeric CatID preselects the category. A missing or non-numeric value leaves
                ' the drop-down visible and unselected.
                If Not Request.QueryString("CatID") Is Nothing Then
                    '-- preselect
                    If IsNumeric(Request.QueryString("CatID")) Then
                        SetIndex(cboCat, CInt(Request.QueryString("CatID")))
                        trCat.Visible = False
                    End If
                End If
                ' A numeric SubCatID switches the page to edit mode and loads that row's name.
                If Not Request.QueryString("SubCatID") Is Nothing Then
                    'update mode
                    If IsNumeric(Request.QueryString("SubCatID")) Then
                        lblSubCatID.Text = Request.QueryString("SubCatID")
                        BindSubCats()
                    End If
                End If

                '-- always hide save button if no sufficient permission
                cmdSave.Visible = Secure()

            End If 'not page.ispostback

        End Sub

        ''' <summary>
        ''' Error text is appended to ErrMsg. On an exception the function falls out of the catch
        ''' block and returns False.
        ''' </summary>
        Private Function Save(ByVal nID As Integer, ByRef ErrMsg As String) As Boolean
            Try
                Return objHelp.Execute(GetSQL(nID))
            Catch ex As Exception
                ErrMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function

        ''' <summary>
        ''' Uses the same ProblemCatAdd and ProblemCatEdit tasks as the category page, chosen by
        ''' whether the id is zero. A denial replaces the label text and logs a Security entry. An
        ''' exception returns False.
        ''' </summary>
        Private Function Secure() As Boolean
            Try
                Dim objSecure As New Security
                If CDbl(lblSubCatID.Text) = 0 Then
                    '-- permission to add 
                    If Not objSecure.GetPermission(Task.ProblemCatAdd) Then
                        lblErrorMsg.Text = "新增问题记录被拒绝"
                        divError.Visible = True
                        Dim sMsg As String = "新增问题记录被拒绝。"
                        objHelp.AddSysLog(sMsg, _
                            SysLogCategory.Security, UserName)
                        Return False
                    End If
                Else
                    '-- permission to edit
                    If Not objSecure.GetPermission(Task.ProblemCatEdit) Then
                        lblErrorMsg.Text = "修改问题记录被拒绝"
                        divError.Visible = True
                        Dim sMsg As String = "修改问题记录被拒绝。"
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
        ''' Marks each item selected only when its numeric value equals Value. For example, with
        ''' Value 3 and items "1" and "3", only "3" ends up selected.
        ''' </summary>
        Private Sub SetIndex(ByVal Combo As DropDownList, ByVal Value As Integer)
            Dim Item As ListItem
            For Each Item In Combo.Items
                Item.Selected = (CDbl(Item.Value) = Value)
            Next
        End Sub

        ''' <summary>
        ''' The name must be unique across the whole table, whatever its CatID, excluding only the
        ''' current row. If the lookup throws, the function returns False and sets divError, which
        ''' cmdSave_Click then reads.
        ''' </summary>
        Private Function ValidateName() As Boolean
            Try
                Dim ds As DataSet
                Dim sSQL As String
                sSQL = "SELECT SubCatID FROM ProblemSubCats "
                sSQL &= "WHERE SubCatName = N'" & txtName.Text.Trim.Replace("'", "''") & "' AND "
                sSQL &= "SubCatID <> " & lblSubCatID.Text
                ds = objHelp.GetDataSet(sSQL)
                Return (ds.Tables(0).Rows.Count = 0)
            Catch ex As Exception
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try

        End Function

    End Class
End Namespace
