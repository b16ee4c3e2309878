Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Report
''' <summary>
''' A report page that lists computers and their peripherals that have a maintenance vendor,
''' narrowed by department, site, vendor, maintenance number, maintenance expiry date, PO number and
''' invoice number. On the first request Page_Load fills each filter list and then the grid. Every
''' later filter change, search click or header sort rebinds the grid. BindGrid builds a UNION ALL
''' of a computer query and a peripheral query, with a WHERE clause built by GetFilter for each
''' half. The current sort column and direction are kept in lblSort and chkDesc, so they carry
''' across postbacks.
''' </summary>
Public Class MAItemStat
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents cboDepts As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboSites As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lnkExport As System.Web.UI.WebControls.HyperLink
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents tblResult As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
    Protected WithEvents cboSI As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboMANo As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblSort As System.Web.UI.WebControls.Label
    Protected WithEvents chkDesc As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtMAExpiry As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdSearch As System.Web.UI.WebControls.Button
    Protected WithEvents txtPONo As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtInvoiceNo As System.Web.UI.WebControls.TextBox

    ''' <summary>
    ''' Page_Load creates this anew on every request. Each Bind method runs SQL through it, so it
    ''' must be set before any of them is called.
    ''' </summary>
    Private objHelp As Helper

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs only on the first request, from Page_Load, and makes each filter control as wide as its
    ''' container.
    ''' </summary>
    Private Sub AddStyle()
        cboDepts.Style.Add("width", "100%")
        cboSI.Style.Add("width", "100%")
        cboSites.Style.Add("width", "100%")
        cboMANo.Style.Add("width", "100%")

        txtMAExpiry.Style.Add("width", "100%")
        txtPONo.Style.Add("width", "100%")
        txtInvoiceNo.Style.Add("width", "100%")
    End Sub

    ''' <summary>
    ''' The row with ID 0 means no department filter and the row with ID -1 means computers without
    ''' a department, as GetFilter reads them. UNION also removes duplicates, and the whole list is
    ''' ordered by name, sentinel rows included.
    ''' </summary>
    Private Sub BindDepts()
        Try
            Dim strSQL As String

            strSQL = "SELECT DeptID, DeptName FROM Depts "
            strSQL &= "UNION SELECT 0, N'< 全部 >' "
            strSQL &= "UNION SELECT -1, N'< 空 >' "
            strSQL &= "ORDER BY DeptName"

            cboDepts.DataSource = objHelp.GetDataSet(strSQL)
            cboDepts.DataBind()
        Catch ex As Exception
            ' Errors are appended rather than assigned, so failures from several bind calls on one
            ' request all show.
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Both halves of the UNION ALL return the same ten columns in the same order. That is
    ''' required, and ORDER BY then sorts the combined rows, so a sort expression must name a column
    ''' of the combined output.
    ''' </summary>
    Private Sub BindGrid()
        Try
            Dim strFilter As String
            Dim strSQL As String

            ' The table name decides which table's MANo, MAExpiryDate, PONo and InvoiceNo are
            ' tested. Department, site and vendor filters always use Computers and SI.
            strFilter = GetFilter("Computers")

            strSQL = "SELECT "
            strSQL &= "SI.SIName, "
            strSQL &= "Computers.MANo, "
            strSQL &= "Computers.MAExpiryDate, "
            strSQL &= "Computers.ComputerID, "
            strSQL &= "Computers.ComputerName, "
            ' Joins make and model with a space and trims the result. For example, make NULL with
            ' model "X" gives " X", and LTRIM makes that "X". A NULL model makes N' ' + Model
            ' NULL, so nothing is added.
            strSQL &= "LTRIM(ISNULL(Computers.Make, '') + ISNULL(N' ' + Computers.Model, N'')) AS Model, "
            strSQL &= "Computers.SerialNo, "
            strSQL &= "TypeName AS DeviceType,"
            strSQL &= "Sites.SiteName, "
            strSQL &= "Depts.DeptName "
            strSQL &= "FROM "
            ' The inner join on MAVendor drops any computer without a maintenance vendor.
            strSQL &= "SI INNER JOIN "
            strSQL &= "Computers ON SI.SID = Computers.MAVendor INNER JOIN "
            strSQL &= "MachineTypes ON Computers.TypeID = MachineTypes.TypeID LEFT OUTER JOIN "
            strSQL &= "Sites ON Computers.SiteID = Sites.SiteID LEFT OUTER JOIN "
            strSQL &= "Depts ON Computers.DeptID = Depts.DeptID "

            If strFilter <> "" Then
                strSQL &= "WHERE " & strFilter
            End If

            strSQL &= "UNION ALL "
            strSQL &= "SELECT "
            strSQL &= "SI.SIName, "
            strSQL &= "ComputerPeripherals.MANo, "
            strSQL &= "ComputerPeripherals.MAExpiryDate, "
            strSQL &= "Computers.ComputerID, "
            strSQL &= "Computers.ComputerName, "
            strSQL &= "Brands.Brand + N' ' + Peripherals.Description + N' ' + Cats.Category AS Model, "
            strSQL &= "ComputerPeripherals.SerialNo, "
            strSQL &= "Category AS DeviceType,"
            strSQL &= "Sites.SiteName, "
            strSQL &= "Depts.DeptName "
            strSQL &= "FROM "
            strSQL &= "SI INNER JOIN "
            ' The peripheral half reports each peripheral's own maintenance data, with the site
            ' and department of the computer it belongs to.
            strSQL &= "ComputerPeripherals ON SI.SID = ComputerPeripherals.MAVendor INNER JOIN "
            strSQL &= "Peripherals ON ComputerPeripherals.PeripheralID = Peripherals.PeripheralID INNER JOIN "
            strSQL &= "Brands ON Peripherals.BrandID = Brands.BrandID INNER JOIN "
            strSQL &= "Cats ON Peripherals.CatID = Cats.CatID INNER JOIN "
            strSQL &= "Computers ON ComputerPeripherals.ComputerID = Computers.ComputerID INNER JOIN "
            strSQL &= "MachineTypes ON Computers.TypeID = MachineTypes.TypeID LEFT OUTER JOIN "
            strSQL &= "Sites ON Computers.SiteID = Sites.SiteID LEFT OUTER JOIN "
            strSQL &= "Depts ON Computers.DeptID = Depts.DeptID "

            strFilter = GetFilter("ComputerPeripherals")

            If strFilter <> "" Then
                strSQL &= "WHERE " & strFilter
            End If

            ' lblSort.Text holds the last sort expression set by dgItems_SortCommand, and chkDesc
            ' decides whether DESC is added.
            strSQL &= "ORDER BY " & lblSort.Text

            If chkDesc.Checked Then
                strSQL &= " DESC"
            End If

            dgItems.DataSource = objHelp.GetDataSet(strSQL)
            dgItems.DataBind()
        Catch ex As Exception
            ' Newlines in the stack trace become <br> so the trace shows line by line in the HTML
            ' error area.
            lblErrorMsg.Text &= ex.Message & "<br>" & ex.StackTrace.Replace(vbNewLine, "<br>")
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Lists the distinct maintenance numbers from both computers and peripherals for the chosen
    ''' vendor, or for any vendor when the value is 0. The added NULL row binds as an empty value,
    ''' which GetFilter treats as no MA-number filter.
    ''' </summary>
    Private Sub BindMANo()
        Try
            Dim strSQL As String

            strSQL = "SELECT DISTINCT MANo FROM Computers "

            ' The vendor list must already be bound, because the selected value is converted with
            ' CDbl here.
            If CDbl(cboSI.SelectedValue) = 0 Then
                strSQL &= "WHERE MAVendor IS NOT NULL "
            Else
                strSQL &= "WHERE MAVendor = " & cboSI.SelectedValue & " "
            End If

            strSQL &= "UNION SELECT DISTINCT MANo FROM ComputerPeripherals "
            If CDbl(cboSI.SelectedValue) = 0 Then
                strSQL &= "WHERE MAVendor IS NOT NULL "
            Else
                strSQL &= "WHERE MAVendor = " & cboSI.SelectedValue & " "
            End If
            strSQL &= "UNION SELECT NULL "
            strSQL &= "ORDER BY MANo"


            cboMANo.DataSource = objHelp.GetDataSet(strSQL)
            cboMANo.DataBind()
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub BindSI()
        Try
            Dim strSQL As String

            ' The row with ID 0 stands for all vendors. Both BindMANo and GetFilter skip vendor
            ' filtering when it is chosen.
            strSQL = "SELECT SID, SIName FROM SI "
            strSQL &= "UNION SELECT 0, N'< 全部 >' "
            strSQL &= "ORDER BY SIName"

            cboSI.DataSource = objHelp.GetDataSet(strSQL)
            cboSI.DataBind()
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub BindSites()
        Try
            Dim strSQL As String

            ' The same sentinels as departments are used: 0 means no site filter and -1 means
            ' computers without a site.
            strSQL = "SELECT SiteID, SiteName FROM Sites "
            strSQL &= "UNION SELECT 0 AS SiteID, N'< 全部 >' AS SiteName "
            strSQL &= "UNION SELECT -1 AS SiteID, N'< 空 >' AS SiteName "
            strSQL &= "ORDER BY SiteName"

            cboSites.DataSource = objHelp.GetDataSet(strSQL)
            cboSites.DataBind()
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Builds a WHERE body from AND-joined conditions, one for each control that has a value, or an
    ''' empty result when nothing is chosen. For example, department 3 with site -1 gives
    ''' "(Computers.DeptID = 3) AND (Computers.SiteID IS NULL) ". The Items.Count checks skip lists
    ''' that have no items.
    ''' </summary>
    Private Function GetFilter(Optional ByVal TableName As String = "") As String
        Dim strFilter As String

        If cboDepts.Items.Count > 0 Then
            If CDbl(cboDepts.SelectedValue) > 0 Then
                strFilter = "(Computers.DeptID = " & cboDepts.SelectedValue & ") "
            ElseIf CDbl(cboDepts.SelectedValue) < 0 Then
                strFilter = "(Computers.DeptID IS NULL) "
            End If
        End If

        If cboSites.Items.Count > 0 Then
            If CDbl(cboSites.SelectedValue) > 0 Then
                If strFilter <> "" Then
                    strFilter &= "AND "
                End If
                strFilter &= "(Computers.SiteID = " & cboSites.SelectedValue & ") "
            ElseIf CDbl(cboSites.SelectedValue) < 0 Then
                If strFilter <> "" Then
                    strFilter &= "AND "
                End If
                strFilter &= "(Computers.SiteID IS NULL) "
            End If
        End If

        If cboSI.Items.Count > 0 Then
            If CDbl(cboSI.SelectedValue) > 0 Then
                If strFilter <> "" Then
                    strFilter &= "AND "
                End If
                strFilter &= "(SI.SID = " & cboSI.SelectedValue & ") "
            End If
        End If

        If cboMANo.Items.Count > 0 Then
            ' The blank row from BindMANo's NULL gives an empty value here, so no condition is
            ' added.
            If cboMANo.SelectedValue <> "" Then
                If strFilter <> "" Then
                    strFilter &= "AND "
                End If

                ' Doubling single quotes keeps the value inside the N'...' literal. For example,
                ' O'B becomes O''B.
                strFilter &= "(" & TableName & ".MANo = N'" & cboMANo.SelectedValue.Replace("'", "''") & "') "
            End If
        End If

        If txtMAExpiry.Text.Trim() <> "" Then
            ' Text that is not a date is ignored and adds no filter. A valid date is written as
            ' yyyy-MM-dd and matches items expiring on or before that day.
            If IsDate(txtMAExpiry.Text) Then
                If strFilter <> "" Then
                    strFilter &= "AND "
                End If

                strFilter &= "(" & TableName & ".MAExpiryDate <= '" & Convert.ToDateTime(txtMAExpiry.Text).ToString("yyyy-MM-dd") & "') "
            End If
        End If

        If txtPONo.Text.Trim() <> "" Then
            If strFilter <> "" Then
                strFilter &= "AND "
            End If

            ' This is a contains match: for example, entering 12 matches the PO number A12B.
            strFilter &= "(" & TableName & ".PONo LIKE N'%" & txtPONo.Text.Trim().Replace("'", "''") & "%') "
        End If

        If txtInvoiceNo.Text.Trim() <> "" Then
            If strFilter <> "" Then
                strFilter &= "AND "
            End If

            strFilter &= "(" & TableName & ".InvoiceNo LIKE N'%" & txtInvoiceNo.Text.Trim().Replace("'", "''") & "%') "
        End If

        GetFilter = strFilter
    End Function

    Private Sub cboDepts_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDepts.SelectedIndexChanged
        BindGrid()
    End Sub

    Private Sub cboMANo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboMANo.SelectedIndexChanged
        BindGrid()
    End Sub

    ''' <summary>
    ''' The MA-number list is rebuilt first, so it matches the newly chosen vendor before BindGrid
    ''' reads it in GetFilter.
    ''' </summary>
    Private Sub cboSI_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSI.SelectedIndexChanged
        BindMANo()
        BindGrid()
    End Sub

    Private Sub cboSites_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSites.SelectedIndexChanged
        BindGrid()
    End Sub

    Private Sub cmdSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSearch.Click
        BindGrid()
    End Sub

    ''' <summary>
    ''' Clicking the current sort column again flips the direction. Clicking a different column
    ''' sorts by it ascending.
    ''' </summary>
    Private Sub dgItems_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgItems.SortCommand
        If lblSort.Text = e.SortExpression Then
            chkDesc.Checked = Not chkDesc.Checked
        Else
            lblSort.Text = e.SortExpression
            chkDesc.Checked = False
        End If

        BindGrid()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper()

        ' On postbacks the error area is cleared, so only errors from this request show. The lists
        ' keep their items and the event handlers rebind the grid.
        If Page.IsPostBack Then
            lblErrorMsg.Text = ""
            divError.Visible = False
        Else
            AddStyle()
            ' The filter lists are bound before the grid because GetFilter reads them. BindSI
            ' comes before BindMANo because BindMANo reads the selected vendor.
            BindDepts()
            BindSites()
            BindSI()
            BindMANo()
            BindGrid()
        End If
    End Sub

    ''' <summary>
    ''' Like the other change handlers, this refreshes the grid using every current filter, not only
    ''' this text box.
    ''' </summary>
    Private Sub txtMAExpiry_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMAExpiry.TextChanged
        BindGrid()
    End Sub

    Private Sub txtPONo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPONo.TextChanged
        BindGrid()
    End Sub

End Class
End Namespace
