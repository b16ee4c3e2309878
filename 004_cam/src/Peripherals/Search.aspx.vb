' Lists peripherals in a sortable, pageable grid, filtered by brand ID, category ID and a text
' fragment, and lets permitted users delete the rows they check. On the first request Page_Load
' applies permissions and query-string filters, then calls BindGrid. BindGrid builds the query
' from BindGridFilter, the sort column held in lblSort and the direction held in chkDesc. Paging,
' sorting and page-size events change the grid state and rebind. Deleting checks every ticked row
' with ValidateDelete, removes them in one statement through Delete and logs the result with
' objHelp.
Imports System.Web.UI.WebControls

Namespace Peripherals
    Public Class Search
        Inherits System.Web.UI.Page
        ''' <summary>
        ''' The first column holds the row checkboxes and is visible only with delete permission.
        ''' The second column holds a hyperlink with the peripheral text. DataKeys supply the ID
        ''' that the delete code matches against PeripheralID.
        ''' </summary>
        Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
        Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
        Protected WithEvents trDel As System.Web.UI.HtmlControls.HtmlTableRow
        Protected WithEvents txtBrandID As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtCatID As System.Web.UI.WebControls.TextBox
        Protected WithEvents trNew As System.Web.UI.HtmlControls.HtmlTableRow
        Protected WithEvents txtDescription As System.Web.UI.WebControls.TextBox
        Protected WithEvents cboPageSize As System.Web.UI.WebControls.DropDownList
        Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
        Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
        Protected WithEvents chkDesc As System.Web.UI.WebControls.CheckBox
        ''' <summary>
        ''' Holds the ORDER BY expression across postbacks and is appended to the SQL as it stands.
        ''' </summary>
        Protected WithEvents lblSort As System.Web.UI.WebControls.Label
        Protected WithEvents lblResult As System.Web.UI.WebControls.Label
        ''' <summary>
        ''' A postback with this box checked makes Page_Load rebind once and clear it.
        ''' </summary>
        Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
        Protected WithEvents cmdDelete As System.Web.UI.WebControls.LinkButton

        ''' <summary>
        ''' Page_Load creates a new instance on every request, so each event handler uses a helper
        ''' that already exists.
        ''' </summary>
        Private objHelp As Helper
        ''' <summary>
        ''' Taken from REMOTE_USER and written with every log entry.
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

        Private Sub AddAttributes()

            cmdDelete.Attributes.Add("style", "width:100%")
            ' The click posts back only when checkDelete() does not return false.
            cmdDelete.Attributes.Add("onclick", "return checkDelete();")

        End Sub


        Private Sub BindGrid()
            Dim ds As DataSet
            Dim SQL As String
            Dim ex As Exception
            Dim ErrMsg As String
            Try
                'bind columns
                SQL = "select Peripherals.PeripheralID, "
                ' The description filter uses the same expression, so a search matches the text
                ' the user sees in the grid.
                SQL &= "Brand + N' ' + Description + N' ' + Category AS Peripheral, "
                ' NULLIF turns a zero count into NULL, so unused peripherals show an empty cell
                ' instead of 0.
                SQL &= "NULLIF((SELECT COUNT(*) FROM ComputerPeripherals WHERE PeripheralID = Peripherals.PeripheralID), 0) AS ComputerCount "
                SQL &= "from Peripherals inner join "
                SQL &= "Brands on Peripherals.BrandID = Brands. BrandID inner join "
                SQL &= "Cats on Peripherals.CatID = Cats.CatID "

                'filter
                SQL &= BindGridFilter()

                'sort
                SQL &= "order by " & lblSort.Text
                If chkDesc.Checked Then SQL &= " DESC"

                'bind grid
                ds = objHelp.GetDataSet(SQL)
                ' The count covers every matching row, not only the current page.
                lblResult.Text = "发现 " & CStr(ds.Tables(0).Rows.Count) & " 个纪录"
                With dgItems
                    ' The pager appears only when the rows need more than one page.
                    .AllowPaging = ds.Tables(0).Rows.Count > .PageSize
                    ' Keeps the page index in range when a filter or delete leaves fewer rows. For
                    ' example, with 25 rows, PageSize 10 and index 3: 30 >= 25, so the index
                    ' becomes 24 \ 10 = 2, the last page. With 0 rows it becomes 0.
                    If .CurrentPageIndex * .PageSize >= ds.Tables(0).Rows.Count Then .CurrentPageIndex = Math.Max(0, (ds.Tables(0).Rows.Count - 1) \ .PageSize)
                    .DataSource = ds
                    .DataBind()
                End With
            Catch ex
                ' The log gets the message and stack trace. The user sees only the message, added
                ' to any errors already shown.
                ErrMsg = "读取外设纪录失败。"
                ErrMsg &= ControlChars.NewLine & ControlChars.NewLine & ex.Message & ControlChars.NewLine & ControlChars.NewLine & ex.StackTrace
                objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Returns an empty string or a "WHERE ..." clause. Each condition ends in a space so ORDER
        ''' BY can follow it. Brand 3, no category and text "mouse" give "WHERE (Peripherals.BrandID
        ''' = 3) AND (... LIKE N'%mouse%') ".
        ''' </summary>
        Private Function BindGridFilter() As String
            Dim SQLFilter As String
            If IsNumeric(txtBrandID.Text) Then
                ' Zero or negative IDs count as "no filter".
                If CDbl(txtBrandID.Text) > 0 Then
                    SQLFilter = "(Peripherals.BrandID = " & txtBrandID.Text & ") "
                End If
            End If

            If IsNumeric(txtCatID.Text) Then
                If CDbl(txtCatID.Text) > 0 Then
                    If SQLFilter <> "" Then SQLFilter &= "AND "
                    SQLFilter &= "(Peripherals.CatID = " & txtCatID.Text & ") "
                End If
            End If

            If txtDescription.Text <> "" Then
                If SQLFilter <> "" Then SQLFilter &= "AND "
                ' Single quotes are doubled so the text stays inside the literal. The emptiness
                ' test above uses the untrimmed text, so text made only of spaces yields LIKE
                ' N'%%', which matches every row.
                SQLFilter &= "(Brand + N' ' + Description + N' ' + Category LIKE N'%" & txtDescription.Text.Trim.Replace("'", "''") & "%') "
            End If

            If SQLFilter <> "" Then SQLFilter = "WHERE " & SQLFilter

            Return SQLFilter
        End Function

        Private Sub cboPageSize_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboPageSize.SelectedIndexChanged
            dgItems.PageSize = CInt(cboPageSize.SelectedValue)
            ' Restarts at the first page because the old index may not exist at the new size.
            dgItems.CurrentPageIndex = 0
            BindGrid()
        End Sub

        Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
            Dim s As Security = New Security

            ' Permission is checked again at click time, not only when the page first loads.
            If s.GetPermission(Task.PeripheralDelete) Then
                DeleteClick()
            Else
                lblErrorMsg.Text = "删除外设被拒绝"
                divError.Visible = True
                trDel.Visible = False
                ' The checkbox column follows the delete row, so a refused user loses both.
                dgItems.Columns(0).Visible = trDel.Visible
                Dim ErrMsg As String = "删除外设被拒绝。"
                objHelp.AddSysLog(ErrMsg, SysLogCategory.Security, UserName)
            End If
        End Sub

        ''' <summary>
        ''' ID is a comma-separated list such as "3,7". Exceptions add to the caller's ErrMsg
        ''' through ByRef so the caller can log them. After an exception no Return runs, so the
        ''' function gives False.
        ''' </summary>
        Private Function Delete(ByVal ID As String, ByRef ErrMsg As String) As Boolean
            Dim SQL As String
            Dim ex As Exception
            Try
                SQL = "DELETE FROM Peripherals WHERE PeripheralID IN (" & ID & ")"
                Return objHelp.Execute(SQL)
            Catch ex
                ErrMsg &= ex.Message & ControlChars.NewLine & ControlChars.NewLine & ex.StackTrace
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function

        ''' <summary>
        ''' All or nothing: if any checked peripheral is still in use, the method leaves before
        ''' anything is deleted.
        ''' </summary>
        Private Sub DeleteClick()
            Dim ErrMsg As String = ""
            lblErrorMsg.Text = ""
            divError.Visible = False

            Dim chk As CheckBox
            Dim dgItem As DataGridItem
            Dim lnkPeripheral As HyperLink
            Dim ID As Integer
            Dim IDs, Msg, Peripherals As String
            For Each dgItem In dgItems.Items
                'Read table cells
                chk = CType(dgItem.Cells(0).Controls(1), CheckBox)
                lnkPeripheral = CType(dgItem.Cells(1).Controls(0), HyperLink)
                ID = CInt(dgItems.DataKeys.Item(dgItem.ItemIndex))
                If chk.Checked Then
                    If ValidateDelete(ID) Then
                        ' Builds a list such as "3,7,12,". The trailing comma is removed below.
                        IDs &= CStr(ID) & ","
                        Peripherals &= lnkPeripheral.Text & ControlChars.NewLine
                    Else
                        lblErrorMsg.Text &= "删除外设 '" & lnkPeripheral.Text & "' 被拒绝。 "
                        lblErrorMsg.Text &= "有计算机纪录包含这外设."
                        divError.Visible = True
                        Exit Sub
                    End If
                End If
            Next

            If IDs <> "" Then
                ' "3,7,12," becomes "3,7,12".
                IDs = IDs.Substring(0, IDs.Length - 1)

                Msg = "删除以下外设"
                Dim Category As SysLogCategory
                If Delete(IDs, ErrMsg) Then
                    Msg &= "成功。"
                    Category = SysLogCategory.Modification
                    ' The grid is rebound only on success so that deleted rows disappear.
                    BindGrid()
                Else
                    Msg &= "失败。"
                    Category = SysLogCategory.Error
                End If
                Msg &= ControlChars.NewLine & ControlChars.NewLine
                Msg &= Peripherals
                Msg &= ControlChars.NewLine & ControlChars.NewLine
                If ErrMsg <> "" Then Msg &= ErrMsg
                ' The log entry names every peripheral that was deleted or failed to delete.
                objHelp.AddSysLog(Msg, Category, UserName)
            End If
        End Sub

        Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
            ' Header, footer and pager items have index -1 and hold no checkbox.
            If e.Item.ItemIndex >= 0 Then
                Dim chk As CheckBox = CType(e.Item.Cells(0).Controls(1), CheckBox)
                chk.Attributes.Add("onclick", "setTDColor(this)")
            End If
        End Sub

        Private Sub dgItems_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgItems.PageIndexChanged
            lblErrorMsg.Text = ""
            divError.Visible = False
            dgItems.CurrentPageIndex = e.NewPageIndex
            BindGrid()
        End Sub

        Private Sub dgItems_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgItems.SortCommand
            lblErrorMsg.Text = ""
            divError.Visible = False
            ' Clicking the current sort column flips the direction. A new column starts in
            ' ascending order.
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

            ' Postbacks skip Secure, AddAttributes and the query-string reading. They rebind only
            ' when a reload is requested.
            If Me.Page.IsPostBack Then
                If chkReload.Checked Then
                    chkReload.Checked = False
                    lblErrorMsg.Text = ""
                    divError.Visible = False
                    BindGrid()
                End If
            Else
                Secure()
                AddAttributes()
                ' Any name value is used as description text. BrandID and CatID are accepted only
                ' when numeric.
                If Not Request.QueryString.Item("name") Is Nothing Then txtDescription.Text = Request.QueryString.Item("name")
                If Not Request.QueryString.Item("BrandID") Is Nothing Then
                    If IsNumeric(Request.QueryString.Item("BrandID")) Then txtBrandID.Text = Request.QueryString.Item("BrandID")
                End If
                If Not Request.QueryString.Item("CatID") Is Nothing Then
                    If IsNumeric(Request.QueryString.Item("CatID")) Then txtCatID.Text = Request.QueryString.Item("CatID")
                End If

                BindGrid()
            End If
        End Sub

        Private Sub Secure()
            Try
                Dim s As Security = New Security
                ' An expired session is sent to the expired page before any permission is applied.
                If s.IsExpired() Then
                    Response.Redirect("../expired.aspx")
                Else
                    trNew.Visible = s.GetPermission(Task.PeripheralAdd)
                    trDel.Visible = s.GetPermission(Task.PeripheralDelete)
                    dgItems.Columns(0).Visible = trDel.Visible
                End If
            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
                ' Any other failure sends the user to the default page.
                Response.Redirect("../default.aspx")
            End Try
        End Sub

        ''' <summary>
        ''' Returns True only when no computer row links to the peripheral. Because of the join,
        ''' links to computers that no longer exist do not block deletion, although the grid count
        ''' includes them. On an exception it returns False, so the delete is refused.
        ''' </summary>
        Private Function ValidateDelete(ByVal Key As Integer) As Boolean
            Dim SQL As String
            Dim ds As DataSet
            Dim ex As Exception
            Try
                SQL = "SELECT c.ComputerID "
                SQL &= "FROM Computers c INNER JOIN "
                SQL &= "ComputerPeripherals cp ON c.ComputerID = cp.ComputerID "
                SQL &= "WHERE PeripheralID = " & CStr(Key)
                ds = objHelp.GetDataSet(SQL)

                Return ds.Tables(0).Rows.Count = 0
            Catch ex
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function

    End Class
End Namespace
