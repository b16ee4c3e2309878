' Edits or creates one row of the Brands table through a web form. Page_Load copies the brand ID
' from the query string into txtBrandID, loads the current name with BindBrand, and shows the save
' button only when Secure grants permission. cmdSave_Click checks permission again, gets a new ID
' when txtBrandID is 0, and checks with ValidateName that the name is unused. It then writes
' through Save and GetSQL and records the outcome with AddSysLog. txtBrandID is the state that
' every method reads: 0 selects insert and the add permission, and any other value selects update
' and the edit permission.
Namespace Peripherals
    Public Class EditBrand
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

        ''' <summary>
        ''' Both fields are set again in every Page_Load, because each request builds a new page
        ''' instance. Every AddSysLog call in this class passes UserName, which comes from the
        ''' REMOTE_USER server variable.
        ''' </summary>
        Private objHelp As Helper
        Private UserName As String

        ''' <summary>
        ''' Fills txtName and keeps the loaded name in lblName, which cmdSave_Click later quotes as
        ''' the old name in its edit log. If no row matches, Rows(0) throws, and the catch path logs
        ''' the failure with its stack trace and shows only the message.
        ''' </summary>
        Private Sub BindBrand()

            Try

                Dim strSQL As String
                Dim ds As DataSet
                strSQL = "SELECT Brand FROM Brands WHERE BrandID = " & CInt(txtBrandID.Text)
                ds = objHelp.GetDataSet(strSQL)

                txtName.Text = ds.Tables(0).Rows(0)("Brand")
                lblName.Text = txtName.Text

            Catch ex As Exception
                Dim strMsg As String
                strMsg = "读取品牌 (编号 " & txtBrandID.Text & ") 失败。"
                strMsg &= vbNewLine & vbNewLine

                strMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
                objHelp.AddSysLog(strMsg, SysLogCategory.Error, UserName)

                ' Appends rather than replaces, so messages from several failures in one request
                ' build up in the panel.
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True

            End Try

        End Sub

#End Region

        Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
            ' The panel is cleared first, so later checks of divError.Visible reflect only errors
            ' raised during this click.
            lblErrorMsg.Text = ""
            divError.Visible = False

            Dim ErrMsg As String
            Dim Log As String
            Dim Category As SysLogCategory

            ' Permission is checked again on every postback instead of relying on the hidden
            ' button. On denial, Secure has already shown and logged the reason.
            If Not Secure() Then
                cmdSave.Visible = False
                Return
            End If

            ' A blank or whitespace-only name ends the click with no message and no log entry.
            If txtName.Text.Trim = "" Then
                Return
            End If

            ' The text converts implicitly to Integer; 0 means a new brand, so GetNextID supplies
            ' the BrandID to insert.
            Dim BrandID As Integer = txtBrandID.Text

            If BrandID = 0 Then
                BrandID = objHelp.GetNextID("Brands", "BrandID", 1, 1)
            End If

            ' The log text is built before the save, while txtBrandID still tells an add from an
            ' edit.
            If CType(txtBrandID.Text, Double) = 0 Then
                Log = "新增品牌"
                Log &= vbNewLine
                Log &= "品牌名称 - '" & txtName.Text & "'."

            Else
                Log = "修改品牌 (编号 " & txtBrandID.Text & "). "
                Log &= vbNewLine
                Log &= "品牌名称由 '" & lblName.Text & "' 修改为 '" & txtName.Text & "'."

            End If
            Log &= vbNewLine

            ' ValidateName also returns False if its query throws; its error panel then tells that
            ' case apart from a duplicate name.
            If ValidateName() Then
                If Save(BrandID, ErrMsg) Then
                    ' txtBrandID is updated only after Save, because GetSQL reads it to choose
                    ' INSERT. Once it holds the new ID, a second click on the same page issues an
                    ' UPDATE instead of another insert.
                    If CType(txtBrandID.Text, Double) = 0 Then
                        txtBrandID.Text = BrandID
                    End If
                    ' Set only on a successful save.
                    chkClose.Checked = True
                    Category = SysLogCategory.Modification
                    Log &= "成功"
                Else
                    Category = SysLogCategory.Error
                    Log &= "失败"
                    Log &= vbNewLine & vbNewLine
                    Log &= ErrMsg
                End If
            ElseIf divError.Visible Then
                Category = SysLogCategory.Error
                Log &= "失败"
                Log &= vbNewLine & vbNewLine & lblErrorMsg.Text
            Else
                Category = SysLogCategory.Error
                Log &= "失败。品牌名称 "
                Log &= "'" & txtName.Text & "' 已经存在。"
                lblErrorMsg.Text &= "品牌名称已经存在"
                divError.Visible = True
            End If

            ' One entry is written for each click that gets past the permission and blank-name
            ' checks, with Category chosen by the branch above.
            objHelp.AddSysLog(Log, Category, UserName)
        End Sub

        ''' <summary>
        ''' Chooses the statement from txtBrandID rather than from ID: 0 gives an INSERT using ID,
        ''' and anything else gives an UPDATE of row ID. Single quotes are doubled inside the N''
        ''' Unicode literal, so the name O'Hara is written as N'O''Hara'.
        ''' </summary>
        Private Function GetSQL(ByVal ID As Integer) As String
            Dim strSQL As String

            If CType(txtBrandID.Text, Double) = 0 Then
                strSQL = "INSERT INTO Brands (BrandID, Brand) VALUES ("
                strSQL &= ID & ", "
                strSQL &= "N'" & txtName.Text.Trim.Replace("'", "''") & "'"
                strSQL &= ")"
            Else
                strSQL &= "UPDATE Brands SET "
                strSQL &= "Brand = N'" & txtName.Text.Trim.Replace("'", "''") & "' "
                strSQL &= "WHERE BrandID = " & ID
            End If

            Return strSQL

        End Function

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            'Put user code to initialize the page here

            objHelp = New Helper
            UserName = Request.ServerVariables("REMOTE_USER")

            If Not Page.IsPostBack Then
                txtName.Attributes.Add("style", "width:100%")
                ' Only a numeric BrandID is bound; otherwise txtBrandID keeps its initial value.
                If Not Request.QueryString("BrandID") Is Nothing Then
                    If IsNumeric(Request.QueryString("BrandID")) Then
                        txtBrandID.Text = Request.QueryString("BrandID")
                        BindBrand()
                    End If
                End If

                ' Secure runs after txtBrandID is set, so an existing brand is checked against the
                ' edit permission and anything else against the add permission.
                cmdSave.Visible = Secure()

            End If

        End Sub

        ''' <summary>
        ''' Returns whatever Execute reports. If it throws, the message and stack trace are appended
        ''' to ErrMsg for the log, the message alone is shown, and the function falls through to its
        ''' default result of False.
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
        ''' If the permission lookup throws, the message is shown and the function ends without a
        ''' Return, so it yields False and callers treat the user as denied.
        ''' </summary>
        Private Function Secure() As Boolean
            Try
                Dim objSecure As New Security
                Dim Log As String
                If CType(txtBrandID.Text, Double) = 0 Then
                    If Not objSecure.GetPermission(Task.BrandAdd) Then
                        lblErrorMsg.Text = "新增品牌被拒绝"
                        divError.Visible = True

                        Log = "新增品牌被拒绝。"
                        objHelp.AddSysLog(Log, SysLogCategory.Security, UserName)
                        Return False
                    End If
                Else
                    If Not objSecure.GetPermission(Task.BrandEdit) Then
                        lblErrorMsg.Text = "修改品牌被拒绝"
                        divError.Visible = True

                        Log = "修改品牌被拒绝。"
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
        ''' Looks for another brand with the same trimmed name, excluding the current ID. For
        ''' example, renaming BrandID 5 to a name held by BrandID 7 finds one row and returns False.
        ''' For a new brand the ID is 0, so rows whose BrandID is not 0 are compared. If the query
        ''' throws, the message is shown and the function returns False.
        ''' </summary>
        Private Function ValidateName() As Boolean
            Try

                Dim strSQL As String
                Dim ds As DataSet
                strSQL = "SELECT BrandID FROM Brands "
                strSQL &= "WHERE Brand = N'" & txtName.Text.Trim.Replace("'", "''") & "' AND "
                strSQL &= "BrandID <> " & CInt(txtBrandID.Text)
                ds = objHelp.GetDataSet(strSQL)

                Return ds.Tables(0).Rows.Count = 0

            Catch ex As Exception
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function

    End Class
End Namespace
