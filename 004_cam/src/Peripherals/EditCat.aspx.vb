' Edits or creates one row of the Cats table through a web form. Page_Load copies the category ID
' from the query string into txtCatID, loads the name with BindCat, and shows the save button only
' when Secure allows it. cmdSave_Click checks permission again, gets a new ID for 0, validates the
' name, saves through Save and GetSQL, and logs the outcome. txtCatID is the state shared by every
' method: 0 means add and anything else means edit. ValidateErr carries a validation query failure
' back to cmdSave_Click.
Namespace Peripherals
    Public Class EditCat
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

#Region " Private Variables and Functions"

        Private objHelp As Helper
        Private UserName As String
        ''' <summary>
        ''' Lives only for the current request and starts as Nothing. Nothing compares equal to an
        ''' empty string in VB, so cmdSave_Click treats it as unset unless ValidateName caught an
        ''' exception.
        ''' </summary>
        Private ValidateErr As String

        Private Sub BindCat()

            Try

                Dim strSQL As String
                Dim ds As DataSet
                strSQL = "SELECT Category FROM Cats WHERE CatID = " & CInt(txtCatID.Text)
                ds = objHelp.GetDataSet(strSQL)

                ' A missing row leaves txtName and lblName unchanged and shows no error; only a
                ' failed query is logged.
                If ds.Tables(0).Rows.Count > 0 Then
                    txtName.Text = ds.Tables(0).Rows(0).Item(0)
                    lblName.Text = txtName.Text
                End If

            Catch ex As Exception
                Dim strMsg As String
                strMsg = "读取外设种类 (编号 " & txtCatID.Text & ") 失败。"
                strMsg &= vbNewLine & vbNewLine

                strMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
                objHelp.AddSysLog(strMsg, SysLogCategory.Error, UserName)

                lblErrorMsg.Text &= ex.Message
                divError.Visible = True

            End Try

        End Sub

#End Region

        Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
            ' Cleared first, so the panel shows only errors raised during this click.
            lblErrorMsg.Text = ""
            divError.Visible = False

            Dim ErrMsg As String
            Dim Log As String
            Dim Category As SysLogCategory

            ' Permission is checked again on each postback. On denial, Secure has already shown
            ' and logged the reason, and the button is hidden.
            If Not Secure() Then
                cmdSave.Visible = False
                Return
            End If

            ' A blank or whitespace-only name ends the click with no message and no log entry.
            If txtName.Text.Trim = "" Then
                Return
            End If

            ' Implicit conversion to Integer; 0 means a new category, so GetNextID supplies the
            ' CatID to insert.
            Dim CatID As Integer = txtCatID.Text

            If CatID = 0 Then
                CatID = objHelp.GetNextID("Cats", "CatID", 1, 1)
            End If

            ' Built before the save, while txtCatID still tells an add from an edit; lblName
            ' supplies the name loaded by BindCat.
            If CType(txtCatID.Text, Double) = 0 Then
                Log = "新增外设种类"
                Log &= vbNewLine
                Log &= "外设种类名称 - '" & txtName.Text & "'."

            Else
                Log = "修改外设种类(编号 " & txtCatID.Text & "). "
                Log &= vbNewLine
                Log &= "外设种类名称由 '" & lblName.Text & "' 修改为 '" & txtName.Text & "'."

            End If
            Log &= vbNewLine

            ' ValidateName also returns False if its query throws; ValidateErr then holds the error
            ' for the log.
            If ValidateName() Then
                If Save(CatID, ErrMsg) Then
                    ' Written back only after Save, because GetSQL reads txtCatID to choose
                    ' INSERT. Afterwards, a repeat click updates the new row instead of inserting
                    ' again.
                    If CType(txtCatID.Text, Double) = 0 Then
                        txtCatID.Text = CatID
                    End If
                    chkClose.Checked = True
                    Category = SysLogCategory.Modification
                    Log &= "成功"
                Else
                    Category = SysLogCategory.Error
                    Log &= "失败"
                    Log &= vbNewLine & vbNewLine
                    Log &= ErrMsg
                End If
            Else
                Category = SysLogCategory.Error
                ' A non-empty ValidateErr means the duplicate query itself failed. An empty one
                ' means a clash was found, and only that case adds the duplicate-name message.
                If ValidateErr <> "" Then
                    Log &= "失败"
                    Log &= vbNewLine & vbNewLine
                    Log &= ValidateErr
                Else
                    Log &= "失败。外设种类名称 "
                    Log &= "'" & txtName.Text & "' 已经存在。"
                    lblErrorMsg.Text &= "外设名称已经存在"
                End If
                ' Shown in both failure cases; for a query failure ValidateName has already put
                ' the exception message in the label.
                divError.Visible = True
            End If

            ' One entry for each click that passes the permission and blank-name checks, with
            ' Category set by the branch taken.
            objHelp.AddSysLog(Log, Category, UserName)
        End Sub

        ''' <summary>
        ''' Picks INSERT when txtCatID is 0 and otherwise an UPDATE of row ID. The name is trimmed
        ''' and its quotes doubled inside an N'' literal, so a name such as O'Hara becomes
        ''' N'O''Hara'.
        ''' </summary>
        Private Function GetSQL(ByVal ID As Integer) As String
            Dim strSQL As String

            If (CType(txtCatID.Text, Double) = 0) Then
                strSQL = "INSERT INTO Cats (CatID, Category) VALUES ("
                strSQL &= ID & ", "
                strSQL &= "N'" & txtName.Text.Trim.Replace("'", "''") & "'"
                strSQL &= ")"
            Else
                strSQL &= "UPDATE Cats SET "
                strSQL &= "Category = N'" & txtName.Text.Trim.Replace("'", "''") & "' "
                strSQL &= "WHERE CatID = " & ID
            End If

            Return strSQL

        End Function

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            'Put user code to initialize the page here

            objHelp = New Helper
            UserName = Request.ServerVariables("REMOTE_USER")

            If Not Page.IsPostBack Then
                txtName.Attributes.Add("style", "width:100%")
                ' A non-numeric or absent CatID skips binding, and txtCatID keeps its initial
                ' value.
                If Not Request.QueryString("CatID") Is Nothing Then
                    If IsNumeric(Request.QueryString("CatID")) Then
                        txtCatID.Text = Request.QueryString("CatID")
                        BindCat()
                    End If
                End If

                ' Runs after txtCatID is filled, so the add or edit permission matches the record
                ' being opened.
                cmdSave.Visible = Secure()

            End If

        End Sub

        ''' <summary>
        ''' Returns the Execute result. On an exception it appends message and stack trace to
        ''' ErrMsg, shows the message, and falls through to return False.
        ''' </summary>
        Private Function Save(ByVal ID As Integer, ByRef ErrMsg As String) As Boolean
            Try
                Return objHelp.Execute(GetSQL(ID))
            Catch ex As Exception
                ErrMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function

        ''' <summary>
        ''' An exception in the permission lookup shows its message and reaches the end without a
        ''' Return, giving False, which callers treat as denial.
        ''' </summary>
        Private Function Secure() As Boolean
            Try
                Dim objSecure As New Security
                Dim Log As String

                If CType(txtCatID.Text, Double) = 0 Then
                    If Not objSecure.GetPermission(Task.CategoryAdd) Then
                        lblErrorMsg.Text = "新增外设种类被拒绝"
                        divError.Visible = True

                        Log = "新增外设种类被拒绝。"
                        objHelp.AddSysLog(Log, SysLogCategory.Security, UserName)
                        Return False
                    End If
                Else
                    If Not objSecure.GetPermission(Task.CategoryEdit) Then
                        lblErrorMsg.Text = "修改外设种类被拒绝"
                        divError.Visible = True

                        Log = "修改外设种类被拒绝。"
                        objHelp.AddSysLog(Log, SysLogCategory.Security, UserName)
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
        ''' Counts other categories with the same trimmed name, excluding the current CatID. For
        ''' example, editing CatID 3 to a name already used by CatID 8 returns one row and therefore
        ''' False. On an exception it records ValidateErr, shows the message, and returns False.
        ''' </summary>
        Private Function ValidateName() As Boolean
            Try

                Dim strSQL As String
                Dim ds As DataSet
                strSQL = "SELECT CatID FROM Cats "
                strSQL &= "WHERE Category = N'" & txtName.Text.Trim.Replace("'", "''") & "' AND "
                strSQL &= "CatID <> " & CInt(txtCatID.Text)
                ds = objHelp.GetDataSet(strSQL)

                Return ds.Tables(0).Rows.Count = 0

            Catch ex As Exception
                ValidateErr = ex.Message & vbNewLine & vbNewLine & ex.StackTrace
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function


    End Class
End Namespace
