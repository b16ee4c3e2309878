' Lists computers in a DataGrid, narrowed by five dropdowns: machine type, status, department,
' site and age of last scan. On the first request Page_Load fills the dropdowns from lookup tables
' and then binds the grid. On later postbacks each selection change or column sort clears the
' error display and calls BindGrid, which appends the WHERE clause from GetFilter and the ORDER BY
' held in lblSort. As each grid row binds, its NIC names are fetched by a separate query and
' written into one cell. All queries go through the Helper in objHelp, and bind errors are
' appended to lblErrorMsg and shown through divError.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Namespace Report
    Public Class ComputerList
        Inherits Page

        ''' <summary>
        ''' GetFilter compares cboLastScan's item values with these members as numbers (Double, and
        ''' VB's numeric String form), so those item values are expected to be 0 through 5 in this
        ''' order.
        ''' </summary>
        Private Enum LastScanDays
            All
            Days0To7
            Days8To14
            Days15To30
            Over30
            Never
        End Enum
        ''' <summary>
        ''' Created anew in every Page_Load, which runs before the postback event handlers that
        ''' rebind through it.
        ''' </summary>
        Private objHelp As Helper

        Protected WithEvents lnkExport As HyperLink
        Protected WithEvents cboLastScan As DropDownList
        Protected WithEvents cboMachineType As DropDownList
        Protected WithEvents cboSites As DropDownList
        Protected WithEvents cboDepts As DropDownList
        Protected WithEvents lblErrorMsg As Label
        Protected WithEvents dgItems As DataGrid
        Protected WithEvents lblSort As Label
        Protected WithEvents cboStatus As DropDownList
        Protected WithEvents divError As HtmlGenericControl

#Region " Web Form Designer Generated Code "

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

#End Region

#Region "Bind"
        ''' <summary>
        ''' The union adds two extra rows: ID 0 means no department filter and ID -1 means computers
        ''' with no department. GetFilter treats index 0 as "no filter", so the sort must leave the
        ''' ID 0 row first.
        ''' </summary>
        Private Sub BindDepts()
            Try
                Dim strSql As String
                strSql = "SELECT DeptID, DeptName FROM Depts "
                strSql += "UNION SELECT 0 AS DeptID, N'< 全部 >' AS DeptName "
                strSql += "UNION SELECT -1 AS DeptID, N'< 空 >' AS DeptName "
                strSql += "ORDER BY DeptName"

                cboDepts.DataSource = objHelp.GetDataSet(strSql)
                cboDepts.DataBind()

            Catch ex As Exception
                ' Appended rather than assigned, so several failing binds on the first load all
                ' show their messages.
                lblErrorMsg.Text += ex.Message
                divError.Visible = True
            End Try
        End Sub

        Private Sub BindGrid()
            Try
                Dim strSql As String
                strSql = "SELECT ComputerID, ComputerName, TypeName, UserName, DeptName, SiteName, Status, "
                strSql += "SIName, MAStartDate, MAExpiryDate, MANo, PONo, Remarks, Owner, "
                ' In SQL Server's default NULL handling, ' ' + NULL is NULL, so ISNULL drops a
                ' missing part together with its separator. For example, OS 'X', Version NULL,
                ' Build '123' and ServicePack NULL give 'X build 123'.
                strSql += "OS + ISNULL(' ' + Version, '') + ISNULL(' build ' + Build, '') + ISNULL(' ' + ServicePack, '')  AS OS, "
                strSql += "ISNULL(Make + ' ', '') + ISNULL(Model, '') AS Model, AssetNo, BIOSDate, BIOSVersion, "
                strSql += "IP, SerialNo, Memory, Language, Vendor, PurchaseDate, InvoiceNo, MailTo, Cc, "
                strSql += "("
                ' Takes the alphabetically lowest CPU description and adds ' xN' when the computer
                ' has more than one CPU row. Two rows give 'desc x2', and no rows give NULL.
                strSql += "SELECT MIN(Description) + CASE  "
                strSql += "WHEN COUNT(CPUID) > 1 THEN ' x' + CONVERT(VARCHAR(2), COUNT(CPUID)) ELSE '' END AS CPU "
                strSql += "FROM CPUs "
                strSql += "WHERE ComputerID = Computers.ComputerID"
                strSql += ") AS CPU "
                ' The inner joins on status and type keep only computers that have both. The outer
                ' joins keep computers whose department, site or vendor is missing.
                strSql += "FROM Computers INNER JOIN "
                strSql += "ComputerStatuses ON Computers.StatusID = ComputerStatuses.StatusID INNER JOIN "
                strSql += "MachineTypes ON Computers.TypeID = MachineTypes.TypeID LEFT OUTER JOIN "
                strSql += "Depts ON Computers.DeptID = Depts.DeptID LEFT OUTER JOIN "
                strSql += "Sites ON Computers.SiteID = Sites.SiteID LEFT OUTER JOIN "
                strSql += "SI ON Computers.MAVendor = SI.SID "
                ' GetFilter returns Nothing when no dropdown filters, and appending Nothing leaves
                ' the query unchanged.
                strSql += Me.GetFilter
                ' Nothing here sets lblSort before the first BindGrid, so the query relies on the
                ' label's initial text being a valid sort list. The text then persists across
                ' postbacks in the label's view state.
                strSql += "ORDER BY " + Me.lblSort.Text

                dgItems.DataSource = objHelp.GetDataSet(strSql)
                ' DataBind raises dgItems_ItemDataBound for every row, which runs one extra NIC
                ' query per computer.
                dgItems.DataBind()

            Catch ex As Exception
                lblErrorMsg.Text += ex.Message
                divError.Visible = True
            End Try
        End Sub

        Private Sub BindMachineTypes()
            Try
                Dim strSql As String
                strSql = "SELECT TypeID, TypeName FROM MachineTypes "
                ' Only an ID 0 "all" row is added here, with no "empty" row, because
                ' Computers.TypeID is joined with an inner join.
                strSql += "UNION SELECT 0 AS TypeID, N'< 全部 >' AS TypeName "
                strSql += "ORDER BY TypeName"

                cboMachineType.DataSource = objHelp.GetDataSet(strSql)
                cboMachineType.DataBind()

            Catch ex As Exception
                lblErrorMsg.Text += ex.Message
                divError.Visible = True
            End Try
        End Sub

        Private Sub BindSites()
            Try
                Dim strSql As String
                strSql = "SELECT SiteID, SiteName FROM Sites "
                strSql += "UNION SELECT 0 AS SiteID, N'< 全部 >' AS SiteName "
                ' Same sentinel scheme as BindDepts, with -1 mapped to SiteID IS NULL in
                ' GetFilter.
                strSql += "UNION SELECT -1 AS SiteID, N'< 空 >' AS SiteName "
                strSql += "ORDER BY SiteName"

                cboSites.DataSource = objHelp.GetDataSet(strSql)
                cboSites.DataBind()

            Catch ex As Exception
                lblErrorMsg.Text += ex.Message
                divError.Visible = True
            End Try
        End Sub

        Private Sub BindStatus()
            Try
                Dim strSql As String
                strSql = "SELECT StatusID, Status FROM ComputerStatuses "
                ' Only the ID 0 "all" row is added, as in BindMachineTypes.
                strSql += "UNION SELECT 0 AS StatusID, N'< 全部 >' AS Status "
                strSql += "ORDER BY Status"

                cboStatus.DataSource = objHelp.GetDataSet(strSql)
                cboStatus.DataBind()

            Catch ex As Exception
                lblErrorMsg.Text += ex.Message
                divError.Visible = True
            End Try
        End Sub
#End Region

#Region "Get"
        ''' <summary>
        ''' Each dropdown whose SelectedIndex is above 0 adds one parenthesized clause, and the
        ''' clauses are joined with AND. A non-numeric item value makes CType throw, and the Try in
        ''' BindGrid reports it.
        ''' </summary>
        Private Function GetFilter() As String
            Dim strFilter, strWhere As String

            If Me.cboMachineType.SelectedIndex > 0 Then
                strFilter += "(Computers.TypeID = " + CType(cboMachineType.SelectedItem.Value, Integer).ToString() + ") "
            End If

            If Me.cboStatus.SelectedIndex > 0 Then
                ' strFilter starts as Nothing, and VB treats Nothing as equal to "", so the first
                ' clause gets no leading AND.
                If strFilter <> "" Then
                    strFilter += "AND "
                End If
                strFilter += "(Computers.StatusID = " + CType(cboStatus.SelectedItem.Value, Integer).ToString() + ") "
            End If

            If Me.cboDepts.SelectedIndex > 0 Then
                If strFilter <> "" Then
                    strFilter += "AND "
                End If
                ' The -1 sentinel row selects computers with no department instead of matching an
                ' ID.
                If CType(cboDepts.SelectedItem.Value, Double) < 0 Then
                    strFilter += "(Computers.DeptID IS NULL) "
                Else
                    strFilter += "(Computers.DeptID = " + CType(cboDepts.SelectedItem.Value, Integer).ToString() + ") "
                End If
            End If

            If Me.cboSites.SelectedIndex > 0 Then
                If strFilter <> "" Then
                    strFilter += "AND "
                End If

                If CType(cboSites.SelectedItem.Value, Double) < 0 Then
                    strFilter += "(Computers.SiteID IS NULL) "
                Else
                    strFilter += "(Computers.SiteID = " + CType(cboSites.SelectedItem.Value, Integer).ToString() + ") "
                End If
            End If

            If Me.cboLastScan.SelectedIndex > 0 Then
                If strFilter <> "" Then
                    strFilter += "AND "
                End If

                Dim dtmFrom, dtmTo As Date

                ' "Never" picks computers that have no 'Computer Scan' entry in ScanLog at all.
                If CType(cboLastScan.SelectedItem.Value, Double) = LastScanDays.Never Then

                    strFilter += "(ComputerName NOT IN ("
                    strFilter += "SELECT ComputerName FROM ScanLog "
                    strFilter += "WHERE Status = 'Computer Scan' "
                    strFilter += ")) "

                Else

                    ' Each case sets a window that the computer's latest scan must fall into. With
                    ' today as D, Days8To14 gives D-14 00:00 through D-8 23:59:59, and Over30 runs
                    ' from a fixed 2000-01-01 floor to D-31.
                    Select Case cboLastScan.SelectedItem.Value
                        Case CType(LastScanDays.Days0To7, String)
                            dtmFrom = Date.Today.AddDays(-7)
                            dtmTo = Date.Today
                        Case CType(LastScanDays.Days8To14, String)
                            dtmFrom = Date.Today.AddDays(-14)
                            dtmTo = Date.Today.AddDays(-8)
                        Case CType(LastScanDays.Days15To30, String)
                            dtmFrom = Date.Today.AddDays(-30)
                            dtmTo = Date.Today.AddDays(-15)
                        Case CType(LastScanDays.Over30, String)
                            dtmFrom = Convert.ToDateTime("2000-01-01")
                            dtmTo = Date.Today.AddDays(-31)
                    End Select

                    strFilter += "(ComputerName IN ("
                    strFilter += "SELECT ComputerName FROM ScanLog "
                    strFilter += "WHERE Status = 'Computer Scan' "
                    strFilter += "GROUP BY ComputerName "
                    ' HAVING MAX(LogTime) tests only the newest scan, so a computer scanned both
                    ' 20 days ago and 3 days ago counts only as 0–7.
                    strFilter += "HAVING MAX(LogTime) BETWEEN "
                    strFilter += "'" + dtmFrom.ToString("yyyy-MM-dd") + "' AND "
                    ' Writing 23:59:59 into the upper bound makes the end day inclusive, because
                    ' BETWEEN compares against full timestamps.
                    strFilter += "'" + dtmTo.ToString("yyyy-MM-dd 23:59:59") + "'"
                    strFilter += ")) "

                End If

            End If

            If strFilter <> "" Then
                strWhere = "WHERE " + strFilter
            End If

            Return strWhere

        End Function

        ''' <summary>
        ''' One query per grid row. On error the message is shown and the function returns Nothing.
        ''' </summary>
        Private Function GetNIC(ByVal ComputerID As Integer) As DataSet
            Try
                Dim strSql As String
                strSql = "SELECT NICName FROM NIC WHERE ComputerID = " + CType(ComputerID, String) + " order by NICName"
                Return objHelp.GetDataSet(strSql)

            Catch ex As Exception
                lblErrorMsg.Text += ex.Message
                divError.Visible = True
            End Try

        End Function
#End Region

#Region "Control Events"
        ''' <summary>
        ''' The error label is cleared first because the bind methods append to it, so only errors
        ''' from this rebind are shown.
        ''' </summary>
        Private Sub cboDepts_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboDepts.SelectedIndexChanged
            Me.lblErrorMsg.Text = ""
            Me.divError.Visible = False

            Me.BindGrid()
        End Sub

        Private Sub cboLastScan_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboLastScan.SelectedIndexChanged
            Me.lblErrorMsg.Text = ""
            Me.divError.Visible = False

            Me.BindGrid()
        End Sub

        Private Sub cboMachineType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboMachineType.SelectedIndexChanged
            Me.lblErrorMsg.Text = ""
            Me.divError.Visible = False

            Me.BindGrid()
        End Sub

        Private Sub cboSites_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboSites.SelectedIndexChanged
            Me.lblErrorMsg.Text = ""
            Me.divError.Visible = False

            Me.BindGrid()
        End Sub

        Private Sub cboStatus_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboStatus.SelectedIndexChanged
            Me.lblErrorMsg.Text = ""
            Me.divError.Visible = False

            Me.BindGrid()
        End Sub

        Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles dgItems.ItemDataBound
            ' Header and footer items have ItemIndex -1 and are skipped, so only data rows look up
            ' their ComputerID in DataKeys.
            If e.Item.ItemIndex >= 0 Then
                Dim dsNIC As DataSet = GetNIC(CType(dgItems.DataKeys(e.Item.ItemIndex), Integer))
                Dim drNIC As DataRow
                For Each drNIC In dsNIC.Tables(0).Rows
                    ' Column 15 is the NIC column, so reordering grid columns moves this output.
                    ' Two NICs 'A' and 'B' give 'A<br>B<br>'.
                    Dim cell As TableCell = CType(e.Item, TableRow).Cells(15)
                    cell.Text &= drNIC("NICName") & "<br>"
                Next
            End If
        End Sub

        Private Sub dgItems_SortCommand(ByVal source As Object, ByVal e As DataGridSortCommandEventArgs) Handles dgItems.SortCommand
            lblErrorMsg.Text = ""
            divError.Visible = False

            ' The sort expression is kept in the label so later filter changes keep the chosen
            ' order. It goes straight into the ORDER BY.
            lblSort.Text = e.SortExpression
            Me.BindGrid()
        End Sub
#End Region

#Region "Init & Load"
        ''' <summary>
        ''' Gives all five dropdowns the same width. This runs only on the first request, and the
        ''' attributes persist through view state.
        ''' </summary>
        Private Sub InitAttributes()
            cboMachineType.Attributes.Add("style", "width:220")
            cboDepts.Attributes.Add("style", "width:220")
            cboSites.Attributes.Add("style", "width:220")
            cboStatus.Attributes.Add("style", "width:220")
            cboLastScan.Attributes.Add("style", "width:220")
        End Sub

        Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
            objHelp = New Helper

            ' Dropdown items and the grid are bound only on the first request. On postbacks they
            ' come back from view state, and the event handlers rebind the grid.
            If Page.IsPostBack = False Then
                InitAttributes()
                BindDepts()
                BindSites()
                BindMachineTypes()
                BindStatus()
                BindGrid()
            End If
        End Sub
#End Region

    End Class
End Namespace
