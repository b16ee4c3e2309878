Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Namespace FendaVia
    Public Class Log
        Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub
        Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
        Protected WithEvents cmdFind As System.Web.UI.WebControls.Button
        Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
        Protected WithEvents txtKeyword As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtTo As System.Web.UI.WebControls.TextBox
        Protected WithEvents cmdClearLog As System.Web.UI.HtmlControls.HtmlInputButton
        Protected WithEvents txtUserName As System.Web.UI.WebControls.TextBox
        Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
        Protected WithEvents lnkTo As System.Web.UI.WebControls.HyperLink
        Protected WithEvents cboCats As System.Web.UI.WebControls.DropDownList
        Protected WithEvents txtFrom As System.Web.UI.WebControls.TextBox
        Protected WithEvents lnkFrom As System.Web.UI.WebControls.HyperLink
        Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
        Protected WithEvents cboPageSize As System.Web.UI.WebControls.DropDownList

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            '
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            '
            InitializeComponent()
        End Sub

#End Region

        Private objHelp As Helper
        Private preDate As String

        ''' <summary>
        ''' Fills the category list from SysLogCats and adds a row with CatID 0 that stands for all
        ''' categories. BindGridFilter treats index 0 as "no category filter", so this row relies on
        ''' its label sorting ahead of every CatName once the view is sorted. Errors are shown on
        ''' the page rather than thrown.
        ''' </summary>
        Private Sub BindCats()
            Try
                Dim CatsDS As DataSet
                Dim CatsDT As DataTable
                Dim NewCatRow As DataRow
                Dim CatsDV As DataView
                Dim SQL As String

                SQL = "SELECT CatID, CatName FROM SysLogCats" & _
                    " ORDER BY CatName"

                CatsDS = objHelp.GetDataSet(SQL)
                CatsDT = CatsDS.Tables(0)

                NewCatRow = CatsDT.NewRow()
                NewCatRow(0) = 0
                NewCatRow(1) = "< 全部 >"
                CatsDT.Rows.Add(NewCatRow)

                CatsDV = CatsDT.DefaultView
                CatsDV.Sort = "CatName"
                cboCats.DataSource = CatsDV
                cboCats.DataBind()
            Catch ex As Exception
                lblErrorMsg.Text += ex.Message & "<br>"
                divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Rebuilds the log query from the current filter controls on every call and binds the
        ''' result to the grid. Line feeds in Details are turned into &lt;br&gt; for display. An
        ''' empty keyword gives LIKE '%%', which matches every row whose Details is not null.
        ''' </summary>
        Private Sub BindGrid()
            Dim Logs As DataSet
            Dim SQL As String

            Try
                SQL = "SELECT LogDate, LogTime, UserName, CatName, "
                SQL += "REPLACE(Details, CHAR(10), '<br>') AS Details "
                SQL += "FROM SysLog Log INNER JOIN "
                SQL += "SysLogCats Cats ON Log.CatID = Cats.CatID "
                SQL += "WHERE "
                SQL += "(Details LIKE '%" + txtKeyword.Text.Trim.Replace("'", "''") + "%') "
                ' Each fragment from BindGridFilter starts with AND and ends with a space, so it
                ' fits between the keyword clause and ORDER BY. With no filters set it adds
                ' nothing.
                SQL += BindGridFilter()
                ' Newest entries come first, ordered by LogID rather than by date and time.
                SQL += "ORDER BY LogID DESC"

                Logs = objHelp.GetDataSet(SQL)

                With dgItems
                    ' Paging is turned on only when the row count exceeds the page size. For
                    ' example, 25 rows at size 20 shows a pager, but 20 rows at size 20 does not.
                    .AllowPaging = (Logs.Tables(0).Rows.Count > .PageSize)
                    .DataSource = Logs
                    .DataBind()
                End With
            Catch ex As Exception
                lblErrorMsg.Text += ex.Message + "<br>"
                divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Returns the extra WHERE conditions for category, user name and date range, each starting
        ''' with AND. When none apply, the result is never assigned and stays Nothing, which the
        ''' string concatenation in BindGrid treats as empty.
        ''' </summary>
        Private Function BindGridFilter() As String
            Dim tFrom As Date
            Dim tTo As Date
            Dim tTemp As Date

            ' category
            If cboCats.SelectedIndex > 0 Then
                ' CInt on the selected value keeps the category id numeric in the SQL text.
                BindGridFilter = "AND (Log.CatID = " & CInt(cboCats.SelectedItem.Value).ToString() & ") "
            End If

            ' user name
            If txtUserName.Text.Trim <> "" Then
                BindGridFilter += _
                    "AND (UserName LIKE '%" + txtUserName.Text.Trim.Replace("'", "''") + "%') "
            End If

            ' date range
            If txtFrom.Text <> "" Or txtTo.Text <> "" Then

                ' If only one box holds a valid date, it is copied into the other, so the range
                ' covers that single day. The text boxes themselves are updated, so the user sees
                ' the range that was used.
                If IsDate(txtFrom.Text) And Not (IsDate(txtTo.Text)) Then
                    txtTo.Text = txtFrom.Text
                ElseIf Not (IsDate(txtFrom.Text)) And IsDate(txtTo.Text) Then
                    txtFrom.Text = txtTo.Text
                End If

                ' If neither box holds a valid date but one is non-empty, this conversion throws,
                ' and BindGrid shows the error instead of the grid.
                tFrom = Convert.ToDateTime(txtFrom.Text)
                tTo = Convert.ToDateTime(txtTo.Text)
                ' Dates entered in reverse order are swapped, so a From later than To still gives
                ' a valid BETWEEN range.
                If tFrom > tTo Then
                    tTemp = tFrom
                    tFrom = tTo
                    tTo = tTemp
                End If

                BindGridFilter += "AND (LogDate BETWEEN '" & tFrom.ToString("yyyy-MM-dd") & "' AND "
                ' The upper bound is the last second of the To day, so entries logged at any time
                ' during that day are included.
                BindGridFilter += "'" & tTo.ToString("yyyy-MM-dd 23:59:59") + "') "
            End If
        End Function

        Private Sub cmdFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFind.Click
            lblErrorMsg.Text = ""
            divError.Visible = False

            ' A new search applies the chosen page size and returns to the first page, so a
            ' smaller result set is never shown at a page index beyond its end.
            dgItems.PageSize = CInt(cboPageSize.SelectedItem.Value)
            dgItems.CurrentPageIndex = 0
            BindGrid()
        End Sub

        ''' <summary>
        ''' Groups rows by date. Only the first row of each run of equal dates keeps its date text
        ''' and gets a shaded background; later rows with the same date have their first cell
        ''' blanked. preDate is a page field, so it starts empty on each request and only spans the
        ''' rows bound in that call. Header, footer and pager items have ItemIndex -1 and are
        ''' skipped.
        ''' </summary>
        Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
            If e.Item.ItemIndex >= 0 Then
                If e.Item.Cells(0).Text = preDate Then
                    e.Item.Cells(0).Text = ""
                Else
                    preDate = e.Item.Cells(0).Text
                    e.Item.BackColor = Drawing.Color.WhiteSmoke
                End If

                ' Rows whose category cell reads 错误 or error have that cell shown in red.
                If e.Item.Cells(3).Text.ToLower = "错误" Or e.Item.Cells(3).Text.ToLower = "error" Then
                    e.Item.Cells(3).ForeColor = Drawing.Color.Red
                End If
            End If
        End Sub

        Private Sub dgItems_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgItems.PageIndexChanged
            lblErrorMsg.Text = ""
            divError.Visible = False

            dgItems.CurrentPageIndex = e.NewPageIndex
            BindGrid()
        End Sub

        Private Sub InitAttributes()
            cboCats.Attributes.Add("style", "width:100%")
            txtUserName.Attributes.Add("style", "width:100%")
            txtKeyword.Attributes.Add("style", "width:100%")
            txtFrom.Attributes.Add("style", "width:100%")
            txtTo.Attributes.Add("style", "width:100%")
        End Sub

        ''' <summary>
        ''' On first load the page sets permissions, widths, page size and categories but does not
        ''' bind the grid. No log rows appear until a search or a reload.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            ' Put user code to initialize the page here
            objHelp = New Helper

            If Not (Page.IsPostBack) Then

                Secure()
                InitAttributes()

                dgItems.PageSize = CInt(cboPageSize.SelectedItem.Value)
                BindCats()

            Else
                ' A postback with chkReload checked rebinds from page 0. The box is cleared so
                ' that the next postback does not rebind again unless it is checked anew.
                If chkReload.Checked Then
                    chkReload.Checked = False
                    dgItems.CurrentPageIndex = 0
                    BindGrid()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Shows the clear-log button only to users holding the LogDelete permission. A failure in
        ''' the check is shown on the page.
        ''' </summary>
        Private Sub Secure()
            Try
                Dim objSec As New Security

                cmdClearLog.Visible = objSec.GetPermission(Task.LogDelete)
            Catch e As Exception
                lblErrorMsg.Text += e.Message
                divError.Visible = True
            End Try
        End Sub

    End Class
End Namespace
