Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Computer


#Region " web page 'status.aspx'"

''' <summary>
''' Lists computer statuses in a sortable grid with per-row delete checkboxes. Statuses with ID
''' below 2 and statuses still used by computers cannot be deleted. The add and delete controls are
''' shown only when the matching permissions are granted.
''' </summary>
Public Class Status
    Inherits System.Web.UI.Page

    Protected WithEvents lblErrorMsg As Label
    ''' <summary>
    ''' Holds the current sort expression across postbacks; BindGrid uses it in ORDER BY only after
    ''' IsGridSortExpression matches it to a grid column.
    ''' </summary>
    Protected WithEvents lblSort As Label
    Protected WithEvents dgItems As DataGrid
    Protected WithEvents trDel As HtmlControls.HtmlTableRow
    ''' <summary>
    ''' When a postback arrives with this box checked, Page_Load clears it and rebinds the grid
    ''' once.
    ''' </summary>
    Protected WithEvents chkReload As CheckBox
    Protected WithEvents cmdDelete As LinkButton
    Protected WithEvents tblAction As HtmlControls.HtmlTable
    Protected WithEvents trNew As HtmlControls.HtmlTableRow

    ''' <summary>
    ''' Sort direction flag kept across postbacks; dgItems_SortCommand flips it when the same column
    ''' is clicked twice.
    ''' </summary>
    Protected WithEvents chkDesc As System.Web.UI.WebControls.CheckBox
    
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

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

    Private objHelp As Helper
    Private UserName As String

    ''' <summary>
    ''' The delete link runs the client-side checkDelete() first; returning false from that script
    ''' cancels the postback.
    ''' </summary>
    Private Sub AddAttributes()
        cmdDelete.Attributes.Add("onclick", "return checkDelete();")
        cmdDelete.Attributes.Add("style", "width:100%")
    End Sub

    ''' <summary>
    ''' Builds the status query, appends the validated sort, and binds the result to dgItems; on
    ''' failure it logs the message and stack trace and shows the message on the page.
    ''' </summary>
    Private Sub BindGrid()
        Try
            Dim ds As DataSet
            Dim strSQL As String

            strSQL = "SELECT ComputerStatuses.*, "
            ' The correlated subquery counts computers per status, and NULLIF turns a zero count
            ' into NULL so unused statuses carry no number.
            strSQL &= "NULLIF((SELECT COUNT(*) FROM Computers WHERE StatusID = ComputerStatuses.StatusID), 0) AS ComputerCount "
            strSQL &= "FROM ComputerStatuses "
            ' Only a sort expression that equals some column's SortExpression is concatenated into
            ' the SQL; anything else leaves the query unsorted.
            If IsGridSortExpression(lblSort.Text) Then
                strSQL &= "ORDER BY " & lblSort.Text
                If chkDesc.Checked Then
                    strSQL &= " DESC"
                End If
            End If

            ds = objHelp.GetDataSet(strSQL)
            dgItems.DataSource = ds
            dgItems.DataBind()
        Catch Exp As Exception
            Dim strError As String
            strError = "读取计算机状态列表失败。"
            strError &= vbNewLine & vbNewLine
            strError &= Exp.Message & vbNewLine & vbNewLine & Exp.StackTrace
            objHelp.AddSysLog(strError, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= Exp.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Permission is checked again at click time. If it is denied, the delete row and checkbox
    ''' column are hidden, and the attempt is logged as a Security event.
    ''' </summary>
    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Dim objSecure As New Security
        If objSecure.GetPermission(Task.ComputerStatusDelete) Then
            DeleteClick()
        Else
            lblErrorMsg.Text = "删除计算机状态记录被拒绝"
            divError.Visible = True
            trDel.Visible = False
            dgItems.Columns(0).Visible = trDel.Visible
            ToggleActionTable()
            Dim strNotice As String
            strNotice = "删除计算机状态记录被拒绝。"
            objHelp.AddSysLog(strNotice, SysLogCategory.Security, UserName)
        End If
    End Sub

    ''' <summary>
    ''' nID is a comma-separated ID list, e.g. "3,5", which produces "WHERE StatusID IN (3,5)".
    ''' Because the function return is never assigned on an exception, it returns False and the
    ''' error text goes into ErrMsg.
    ''' </summary>
    Private Function Delete(ByVal nID As String, ByRef ErrMsg As String) As Boolean
        Try
            Dim strSQL As String
            strSQL = "DELETE FROM ComputerStatuses WHERE StatusID IN (" & nID & ")"

            Delete = objHelp.Execute(strSQL)
        Catch Exp As Exception
            ErrMsg &= Exp.Message & vbNewLine & vbNewLine & Exp.StackTrace
            lblErrorMsg.Text &= Exp.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Collects the checked rows into an ID list and detail text. It stops at the first forbidden
    ''' row, so nothing is deleted if any selected row fails validation. Otherwise it deletes all
    ''' collected IDs in one statement and logs the outcome.
    ''' </summary>
    Private Sub DeleteClick()
        Dim cbEdit As CheckBox
        Dim ErrMsg As String = ""
        lblErrorMsg.Text = ""
        divError.Visible = False
        Dim nID, strDetails As String
        Dim hl As HyperLink
        Dim StatusID As Integer
        For Each dgItem As DataGridItem In dgItems.Items
            ' The row checkbox is expected at Controls(1) of the first cell, the same position
            ' dgItems_ItemDataBound uses.
            cbEdit = CType(dgItem.Cells(0).Controls(1), CheckBox)
            hl = CType(dgItem.Cells(1).Controls(0), HyperLink)
            ' The key comes from DataKeys by item index, not from cell text, so it matches the
            ' bound StatusID.
            StatusID = CInt(dgItems.DataKeys(dgItem.ItemIndex))
            If cbEdit.Checked Then
                ' IDs below 2 are refused with the reserved-status message; their checkboxes are
                ' also hidden at bind time.
                If StatusID < 2 Then
                    lblErrorMsg.Text = "计算机状态名称 """ & hl.Text & """ 是留作计算机扫瞄之用，不能删除。"
                    divError.Visible = True
                    Exit Sub
                Else
                    If ValidateDelete(StatusID) Then
                        nID &= StatusID & ","
                        strDetails &= hl.Text & vbNewLine
                    Else
                        ' If ValidateDelete already failed with an exception and showed its
                        ' message, that message is kept instead of the "computers belong to this
                        ' status" text.
                        If Not divError.Visible Then
                            lblErrorMsg.Text &= "删除计算机状态 '" & hl.Text & "' 被拒绝因为有计算机属於这状态。"
                        End If
                        divError.Visible = True
                        Exit Sub
                    End If
                End If
            End If
        Next

        ' nID is never assigned when nothing is checked, and VB treats Nothing as equal to "", so
        ' this block is skipped.
        If nID <> "" Then
            ' This drops the trailing comma, e.g. "3,5," becomes "3,5".
            nID = nID.Substring(0, nID.Length - 1)
            Dim strDesc As String = "删除以下计算机状态记录"
            Dim nCat As SysLogCategory

            If Delete(nID, ErrMsg) Then
                strDesc &= "成功。"
                nCat = SysLogCategory.Modification
                ' The grid is rebound only on success so that deleted rows disappear. On failure
                ' the current rows stay and only the log entry is written.
                BindGrid()
            Else
                strDesc &= "失败。"
                nCat = SysLogCategory.Error
            End If
            strDesc &= vbNewLine & vbNewLine
            strDesc &= strDetails
            strDesc &= vbNewLine & vbNewLine
            If ErrMsg <> "" Then
                strDesc &= ErrMsg
            End If
            objHelp.AddSysLog(strDesc, nCat, UserName)
        End If
    End Sub

    Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
        ' Header and footer items have ItemIndex -1, so only data rows are processed.
        If e.Item.ItemIndex >= 0 Then
            Dim StatusID As Integer = CInt(dgItems.DataKeys(e.Item.ItemIndex))
            Dim cb As CheckBox
            cb = CType(e.Item.Cells(0).Controls(1), CheckBox)

            If StatusID < 2 Then
                cb.Visible = False
            Else
                cb.Attributes.Add("onclick", "setTDColor(this)")
            End If
        End If
    End Sub

    Private Sub dgItems_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgItems.SortCommand
        lblErrorMsg.Text = ""
        divError.Visible = False

        ' Clicking the active sort column toggles descending order. Clicking a different column
        ' switches to it in ascending order.
        If lblSort.Text.Equals(e.SortExpression) Then
            chkDesc.Checked = Not chkDesc.Checked
        Else
            chkDesc.Checked = False
            lblSort.Text = e.SortExpression
        End If
        BindGrid()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        ' On postback, errors from the previous request are cleared. Security and attributes are
        ' set up only on the first request, and the grid is rebound here only when the reload flag
        ' is set.
        If Me.Page.IsPostBack Then
            lblErrorMsg.Text = ""
            divError.Visible = False

            If chkReload.Checked Then
                chkReload.Checked = False
                BindGrid()
            End If
        Else
            Secure()
            AddAttributes()
            BindGrid()
        End If
    End Sub

    Private Sub Secure()
        Try
            Dim objSecure As New Security
            ' An expired session is sent to the expired page. Otherwise the add row, the delete
            ' row and the checkbox column follow the add and delete permissions.
            If objSecure.IsExpired Then
                Response.Redirect("../expired.aspx")
            Else
                trNew.Visible = objSecure.GetPermission(Task.ComputerStatusAdd)
                trDel.Visible = objSecure.GetPermission(Task.ComputerStatusDelete)
                dgItems.Columns(0).Visible = trDel.Visible
                ToggleActionTable()
            End If
        Catch Exp As System.Threading.ThreadAbortException
            Throw
        Catch Exp As Exception
            lblErrorMsg.Text &= Exp.Message
            divError.Visible = True
            Response.Redirect("../default.aspx")
        End Try
    End Sub

    ''' <summary>
    ''' The action table is hidden entirely when neither the add row nor the delete row is visible.
    ''' </summary>
    Private Sub ToggleActionTable()
        tblAction.Visible = (trDel.Visible Or trNew.Visible)
    End Sub

    Private Function IsGridSortExpression(ByVal expr As String) As Boolean
        For Each col As DataGridColumn In dgItems.Columns
            ' Columns without a SortExpression are skipped, so an empty expr never matches.
            If col.SortExpression <> "" AndAlso col.SortExpression = expr Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns True only when no computer has this StatusID. On an exception it logs the error and,
    ''' with no return assigned, yields False, so the delete is refused.
    ''' </summary>
    Private Function ValidateDelete(ByVal Key As Integer) As Boolean
        Try
            Dim ds As DataSet
            Dim strSQL As String
            strSQL = "SELECT ComputerID FROM Computers WHERE StatusID = " & CStr(Key)
            ds = objHelp.GetDataSet(strSQL)

            Return (ds.Tables(0).Rows.Count = 0)
        Catch Exp As Exception
            objHelp.AddSysLog(Exp.Message & vbNewLine & vbNewLine & Exp.StackTrace, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= Exp.Message
            divError.Visible = True
        End Try
    End Function

End Class

#End Region

#Region " web page status_edit.aspx "

''' <summary>
''' Add/edit form for one computer status. An ID of 0 means insert and any other ID means update.
''' Names must be non-empty and unique, and every save attempt is logged with its old and new name.
''' </summary>
Public Class StatusEdit
    Inherits System.Web.UI.Page

    Protected WithEvents lblName As Label
    Protected WithEvents txtName As TextBox
    Protected WithEvents chkClose As CheckBox
    Protected WithEvents lblErrorMsg As Label
    ''' <summary>
    ''' Holds the edited StatusID across postbacks; it stays at its markup value when the query
    ''' string gives none.
    ''' </summary>
    Protected WithEvents lblStatusID As Label
    Protected WithEvents rfvName As RequiredFieldValidator
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmdSave As Button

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

    Private objHelp As Helper
    Private UserName As String

    Private Sub BindStatus()
        Try
            Dim ds As DataSet
            Dim strSQL As String
            ' CInt converts the ID before it is concatenated, so only a number reaches the SQL.
            strSQL = "SELECT Status FROM ComputerStatuses WHERE StatusID = " & CStr(CInt(lblStatusID.Text))
            ds = objHelp.GetDataSet(strSQL)

            ' Rows(0) throws when the ID does not exist, and the catch below logs and shows that
            ' error.
            txtName.Text = ds.Tables(0).Rows(0)("Status")
            ' lblName keeps the name as loaded, which cmdSave_Click uses as the "from" value in
            ' the edit log message.
            lblName.Text = txtName.Text
        Catch Exp As Exception
            Dim strError As String
            strError = "读取计算机状态记录 (编号 " & lblStatusID.Text & ") 失败。"
            strError &= vbNewLine & vbNewLine
            strError &= Exp.Message & vbNewLine & vbNewLine & Exp.StackTrace
            objHelp.AddSysLog(strError, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= Exp.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Checks permission, skips blank names, builds the log text, validates uniqueness, saves, and
    ''' logs a single entry with the outcome.
    ''' </summary>
    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Dim ErrMsg As String
        lblErrorMsg.Text = ""
        divError.Visible = False

        ' When permission is denied, the save button is hidden; Secure has already shown and
        ' logged the denial.
        If Not Secure() Then
            cmdSave.Visible = False
        Else
            If txtName.Text.Trim = "" Then
                Exit Sub
            Else
                Dim strAction As String
                Dim nCat As SysLogCategory

                If CDbl(lblStatusID.Text) = 0 Then
                    strAction = "新增计算机状态记录"
                    strAction &= vbNewLine
                    strAction &= "状态名称 - '" & txtName.Text & "'。"
                Else
                    strAction = "修改计算机状态记录 (编号 " & lblStatusID.Text & ")"
                    strAction &= vbNewLine
                    strAction &= "状态名称由 '" & _
                        lblName.Text & "' 修改为 '" & txtName.Text & "'。"
                End If
                strAction &= vbNewLine

                If ValidateName() Then
                    If Save(ErrMsg) Then
                        ' Setting chkClose marks success in the rendered page; the log category
                        ' becomes Modification.
                        chkClose.Checked = True
                        nCat = SysLogCategory.Modification
                        strAction &= "成功"
                    Else
                        nCat = SysLogCategory.Error
                        strAction &= "失敗"
                        strAction &= vbNewLine & vbNewLine
                        strAction &= ErrMsg
                    End If
                Else
                    nCat = SysLogCategory.Error
                    ' A visible error at this point means ValidateName failed with an exception
                    ' rather than finding a duplicate, so that error text is logged instead of the
                    ' duplicate message.
                    If divError.Visible Then
                        strAction &= "失敗"
                        strAction &= vbNewLine & vbNewLine
                        strAction &= lblErrorMsg.Text
                    Else
                        strAction &= "失敗，由於状态名称"
                        strAction &= "'" & txtName.Text & "' 經已存在。"
                        lblErrorMsg.Text &= "状态名称經已存在。"
                        divError.Visible = True
                    End If
                End If
                objHelp.AddSysLog(strAction, nCat, UserName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns an INSERT with the next ID from Helper.GetNextID when the ID is 0, otherwise an
    ''' UPDATE of that ID. The name is trimmed and single quotes are doubled, e.g. O'Neil becomes
    ''' N'O''Neil'.
    ''' </summary>
    Private Function GetSQL() As String
        Dim strSQL As String
        If CDbl(lblStatusID.Text) = 0 Then
            strSQL = "INSERT INTO ComputerStatuses (StatusID, Status)"
            strSQL &= "VALUES ("
            strSQL &= objHelp.GetNextID("ComputerStatuses", "StatusID", 1, 1) & ", "
            strSQL &= "N'" & txtName.Text.Trim.Replace("'", "''") & "'"
            strSQL &= ")"
        Else
            strSQL = "UPDATE ComputerStatuses SET "
            strSQL &= "Status = N'" & txtName.Text.Trim.Replace("'", "''") & "' "
            strSQL &= "WHERE StatusID = " & CStr(CInt(lblStatusID.Text))
        End If

        Return strSQL
    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        ' The first request loads the record only for a numeric StatusID query value. The save
        ' button then follows the add or edit permission for that ID.
        If Page.IsPostBack = False Then
            txtName.Attributes.Add("style", "width:100%")
            If Not Request.QueryString("StatusID") Is Nothing Then
                If IsNumeric(Request.QueryString("StatusID")) Then
                    lblStatusID.Text = Request.QueryString("StatusID")
                    BindStatus()
                End If
            End If
            cmdSave.Visible = Secure()
        End If
    End Sub

    ''' <summary>
    ''' Returns Helper.Execute's result. On an exception it returns False and appends the message
    ''' and stack trace to ErrMsg.
    ''' </summary>
    Private Function Save(ByRef ErrMsg As String) As Boolean
        Try
            Save = objHelp.Execute(GetSQL())
        Catch Exp As Exception
            ErrMsg &= Exp.Message & vbNewLine & vbNewLine & Exp.StackTrace
            lblErrorMsg.Text &= Exp.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Checks the add permission for ID 0 and the edit permission otherwise, and logs each denial
    ''' as a Security event. An exception shows its message and returns False.
    ''' </summary>
    Private Function Secure() As Boolean
        Try
            Dim objSecure As New Security
            If CDbl(lblStatusID.Text) = 0 Then
                If Not objSecure.GetPermission(Task.ComputerStatusAdd) Then
                    lblErrorMsg.Text = "新增计算机状态记录被拒绝"
                    divError.Visible = True
                    Dim strAction As String
                    strAction = "新增计算机状态记录被拒绝"
                    objHelp.AddSysLog(strAction, SysLogCategory.Security, UserName)
                    Return False
                End If
            Else
                If Not objSecure.GetPermission(Task.ComputerStatusEdit) Then
                    lblErrorMsg.Text = "修改计算机状态记录被拒绝"
                    divError.Visible = True
                    Dim strAction As String
                    strAction = "修改计算机状态记录被拒绝"
                    objHelp.AddSysLog(strAction, SysLogCategory.Security, UserName)
                    Return False
                End If
            End If
            Return True
        Catch Exp As Exception
            lblErrorMsg.Text &= Exp.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Returns True when no other status has the trimmed name. Excluding the current ID lets an
    ''' unchanged name pass, while a new record (ID 0) is compared against every row. An exception
    ''' yields False with the error shown.
    ''' </summary>
    Private Function ValidateName() As Boolean
        Try
            Dim ds As DataSet
            Dim strSQL As String
            strSQL = "SELECT StatusID FROM ComputerStatuses "
            strSQL &= "WHERE Status = N'" & txtName.Text.Trim.Replace("'", "''") & "' AND "
            strSQL &= "StatusID <> " & CStr(CInt(lblStatusID.Text))
            ds = objHelp.GetDataSet(strSQL)

            Return (ds.Tables(0).Rows.Count = 0)
        Catch Exp As Exception
            lblErrorMsg.Text &= Exp.Message
            divError.Visible = True
        End Try
    End Function

End Class

#End Region

End Namespace
