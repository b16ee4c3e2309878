Namespace Computer
''' <summary>
''' Searches scan log entries for a piece of text and shows the matches in a grid that the user can
''' sort and page through.
''' </summary>
Public Class FindLog
    Inherits System.Web.UI.Page

#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cboPageSize As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' lblSort and chkDesc hold the current sort column and direction between postbacks, and
    ''' lblFindText holds the HTML-encoded search text.
    ''' </summary>
    Protected WithEvents lblSort As System.Web.UI.WebControls.Label
    Protected WithEvents chkDesc As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblRowCount As System.Web.UI.WebControls.Label
    Protected WithEvents lblFindText As System.Web.UI.WebControls.Label

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 该方法调用是 Web 窗体设计器所必需的
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

#Region " Private Fields "
    Private objHelp As Helper
    Private UserName As String
#End Region

    Private Sub BindGrid()
        Try
            Dim dsLogItems As DataSet
            Dim sSQL As String
            Dim sFindText As String
            ' Decodes the stored text back to the raw search string, then doubles single quotes so
            ' that input like O'Brien stays inside the N'...' literals.
            sFindText = Server.HtmlDecode(lblFindText.Text).Trim.Replace("'", "''")
            sSQL = "SELECT ComputerName, LogTime, Description, OldValue, NewValue "
            sSQL &= "FROM ScanLog Log INNER JOIN "
            sSQL &= "ScanLogItems Items ON Log.LogID = Items.LogID "
            sSQL &= "WHERE "
            ' A row matches if any of the three columns contains the text. Text that is empty
            ' after trimming gives '%%', which matches every non-null value.
            sSQL &= "(Description LIKE N'%" & sFindText & "%') OR "
            sSQL &= "(OldValue LIKE N'%" & sFindText & "%') OR "
            sSQL &= "(NewValue LIKE N'%" & sFindText & "%') "
            sSQL &= "ORDER BY " & lblSort.Text
            If chkDesc.Checked Then sSQL &= " DESC"

            dsLogItems = objHelp.GetDataSet(sSQL)

            lblRowCount.Text = dsLogItems.Tables(0).Rows.Count

            With dgItems
                ' The pager appears only when there is more than one page. For example, 25 rows
                ' with a page size of 20 gives two pages, while exactly 20 rows shows one page
                ' with no pager.
                .AllowPaging = (dsLogItems.Tables(0).Rows.Count > .PageSize)
                .DataSource = dsLogItems
                .DataBind()
            End With

        Catch ex As Exception
            Dim sError As String
            sError = "读取计算机日志失败。"
            sError &= vbCrLf & vbCrLf
            sError &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            ' The system log gets the full message and stack trace, but the user sees only the
            ' message. The event handlers clear this text before rebinding.
            objHelp.AddSysLog(sError, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

#Region " Web Form Events "

    Private Sub cboPageSize_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboPageSize.SelectedIndexChanged
        lblErrorMsg.Text = ""
        divError.Visible = False

        ' Goes back to the first page because the old page index may be past the new page count.
        dgItems.PageSize = CInt(cboPageSize.SelectedValue)
        dgItems.CurrentPageIndex = 0
        Call BindGrid()
    End Sub

    Private Sub dgItems_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) _
    Handles dgItems.PageIndexChanged
        lblErrorMsg.Text = ""
        divError.Visible = False

        dgItems.CurrentPageIndex = e.NewPageIndex()
        Call BindGrid()
    End Sub

    Private Sub dgItems_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgItems.SortCommand
        lblErrorMsg.Text = ""
        divError.Visible = False

        ' Clicking the same column again flips the direction, and a different column starts
        ' ascending.
        If lblSort.Text = e.SortExpression Then
            chkDesc.Checked = Not chkDesc.Checked
        Else
            chkDesc.Checked = False
            lblSort.Text = e.SortExpression
        End If
        Call BindGrid()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页的用户代码

        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        If Page.IsPostBack = False Then
            dgItems.PageSize = CInt(cboPageSize.SelectedValue)

            ' Without the s parameter, the grid is never bound and stays empty.
            If Not (Request.QueryString("s") Is Nothing) Then
                lblFindText.Text = Server.HtmlEncode(Request.QueryString("s"))
                Call BindGrid()
            End If
        End If
    End Sub

#End Region

End Class
End Namespace
