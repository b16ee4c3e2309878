' Lists every peripheral assigned to a computer, with that computer's details, filtered by four
' dropdowns (department, site, brand, category) and sorted by grid column. On first load Page_Load
' fills the dropdowns and then the grid; after that, each dropdown change or column sort clears
' the error area and calls BindGrid again. BindGrid joins the tables, appends the WHERE clause
' from GetFilter and the ORDER BY held in lblSort, and sends the query through objHelp. The
' lblSort label carries the current sort between postbacks, and every bind appends failures to
' lblErrorMsg and shows divError.
Namespace Report
Public Class PeripheralList
    Inherits System.Web.UI.Page

#Region " Web 表單設計工具產生的程式碼 "

    '此為 Web 表單設計工具所需的呼叫。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents lnkExport As System.Web.UI.WebControls.HyperLink
    Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblSort As System.Web.UI.WebControls.Label
    Protected WithEvents cboCats As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboBrands As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboSites As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboDepts As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Recreated in Page_Load on every request, since page fields do not survive between requests;
    ''' every query goes through its GetDataSet.
    ''' </summary>
    Private objHelp As Helper
    Private strDefaultSort As String
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 此為 Web 表單設計工具所需的呼叫。
        '請勿使用程式碼編輯器修改它。
        InitializeComponent()
        ' Init runs before view state is restored, so this reads the sort written in the markup,
        ' not any sort a user picked later.
        strDefaultSort = Me.lblSort.Text
    End Sub

#End Region

    Private Sub BindBrands()
        Try
            ' Build query
            Dim strSQL As String
            strSQL = "SELECT BrandID, Brand FROM Brands "
            ' The added row with ID 0 is the no-filter entry; GetFilter ignores a selection at
            ' index 0, and ORDER BY Brand sorts this row among the real names.
            strSQL &= "UNION SELECT 0 AS BrandID, N'< 全部 >' AS Brand "
            strSQL &= "ORDER BY Brand"

            ' Bind data
            cboBrands.DataSource = objHelp.GetDataSet(strSQL)
            cboBrands.DataBind()

        Catch ex As Exception
            ' Appended rather than assigned, so when several binds fail on first load every
            ' message shows together.
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub BindCats()
        Try
            ' Build query
            Dim strSQL As String
            strSQL = "SELECT CatID, Category FROM Cats "
            strSQL &= "UNION SELECT 0 AS CatID, N'< 全部 >' AS Category "
            strSQL &= "ORDER BY Category"

            ' Bind data
            cboCats.DataSource = objHelp.GetDataSet(strSQL)
            cboCats.DataBind()

        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub BindDepts()
        Try
            ' Build query
            Dim strSQL As String
            strSQL = "SELECT DeptID, DeptName FROM Depts "
            strSQL &= "UNION SELECT 0 AS DeptID, N'< 全部 >' AS DeptName "
            strSQL &= "ORDER BY DeptName"

            ' Bind data
            cboDepts.DataSource = objHelp.GetDataSet(strSQL)
            cboDepts.DataBind()

        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub BindGrid()
        Try
            ' Build query
            Dim strSQL As String
            strSQL = "SELECT Peripherals.PeripheralID, ComputerPeripherals.SerialNo, "
            ' With SQL Server's + operator a NULL in any of these three parts makes the whole
            ' Description NULL.
            strSQL &= "Brand + ' ' + Description + ' ' + Category AS Description, "
            strSQL &= "Computers.ComputerID, ComputerName, TypeName, UserName, DeptName, SiteName, "
            ' Each optional part is joined to its own separator inside ISNULL, so a missing part
            ' drops out with its space; for example OS 'A', Version NULL, Build '7' and
            ' ServicePack 'SP1' give 'A build 7 SP1'.
            strSQL &= "OS + ISNULL(' ' + Version, '') + ISNULL(' build ' + Build, '') + ISNULL(' ' + ServicePack, '')  AS OS, "
            strSQL &= "ISNULL(Make + ' ', '') + ISNULL(Model, '') AS Model, "
            strSQL &= "IP, Memory, Language "
            strSQL &= "FROM Peripherals INNER JOIN "
            strSQL &= "Brands ON Peripherals.BrandID = Brands.BrandID INNER JOIN "
            strSQL &= "Cats ON Peripherals.CatID = Cats.CatID INNER JOIN "
            ' Inner joins here keep only peripherals linked to a computer that has a machine type,
            ' one row per link, so a peripheral linked to two computers appears twice.
            strSQL &= "ComputerPeripherals ON Peripherals.PeripheralID = ComputerPeripherals.PeripheralID INNER JOIN "
            strSQL &= "Computers ON ComputerPeripherals.ComputerID = Computers.ComputerID INNER JOIN "
            strSQL &= "MachineTypes ON Computers.TypeID = MachineTypes.TypeID LEFT OUTER JOIN "
            ' Outer joins keep computers with no department or site; DeptName and SiteName are
            ' then NULL.
            strSQL &= "Depts ON Computers.DeptID = Depts.DeptID LEFT OUTER JOIN "
            strSQL &= "Sites ON Computers.SiteID = Sites.SiteID "
            ' GetFilter returns Nothing when no filter is chosen, which VB concatenates as an
            ' empty string; each clause ends in a space so ORDER BY follows cleanly.
            strSQL &= Me.GetFilter
            ' The sort comes back from the label, so anything other than the default or a grid
            ' column's sort expression is replaced by the default.
            If Not Me.IsSortExpression(Me.lblSort.Text) Then
                Me.lblSort.Text = strDefaultSort
            End If
            strSQL &= "ORDER BY " & Me.lblSort.Text

            ' Bind data to datagrid
            Me.dgItems.DataSource = Me.objHelp.GetDataSet(strSQL)
            Me.dgItems.DataBind()

        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub BindSites()
        Try
            ' Build query
            Dim strSQL As String
            strSQL = "SELECT SiteID, SiteName FROM Sites "
            strSQL &= "UNION SELECT 0 AS SiteID, N'< 全部 >' AS SiteName "
            strSQL &= "ORDER BY SiteName"

            ' Bind data
            cboSites.DataSource = objHelp.GetDataSet(strSQL)
            cboSites.DataBind()

        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    Private Sub cboBrands_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboBrands.SelectedIndexChanged
        ' Refresh form
        Me.lblErrorMsg.Text = ""
        Me.divError.Visible = False

        ' Bind grid
        Me.BindGrid()
    End Sub

    Private Sub cboCats_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboCats.SelectedIndexChanged
        ' Refresh form
        Me.lblErrorMsg.Text = ""
        Me.divError.Visible = False

        ' Bind grid
        Me.BindGrid()
    End Sub

    Private Sub cboDepts_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboDepts.SelectedIndexChanged
        ' Refresh form
        Me.lblErrorMsg.Text = ""
        Me.divError.Visible = False

        ' Bind grid
        Me.BindGrid()
    End Sub

    Private Sub cboSites_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboSites.SelectedIndexChanged
        ' Refresh form
        Me.lblErrorMsg.Text = ""
        Me.divError.Visible = False

        ' Bind grid
        Me.BindGrid()
    End Sub

    ''' <summary>
    ''' The chosen expression is stored in lblSort, so later filter changes keep this sort; clicking
    ''' the same column again sets the same expression and does not reverse the order.
    ''' </summary>
    Private Sub dgItems_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgItems.SortCommand
        ' Refresh form
        Me.lblErrorMsg.Text = ""
        Me.divError.Visible = False

        ' Set sort order
        Me.lblSort.Text = e.SortExpression

        ' Bind grid
        Me.BindGrid()
    End Sub

    ''' <summary>
    ''' Builds the clause from each dropdown whose index is above 0; for example brand value 5 plus
    ''' site value 3 gives "WHERE (Peripherals.BrandID = 5) AND (Computers.SiteID = 3) ". CLng
    ''' throws on a non-numeric value, and BindGrid's Try block catches that.
    ''' </summary>
    Private Function GetFilter() As String
        Dim strSQL As String
        Dim strWhere As String

        ' Brand
        If Me.cboBrands.SelectedIndex > 0 Then
            strWhere = "(Peripherals.BrandID = " & CLng(Me.cboBrands.SelectedItem.Value) & ") "
        End If

        ' Category
        If Me.cboCats.SelectedIndex > 0 Then
            ' strWhere starts as Nothing, which VB treats as equal to "", so the first clause gets
            ' no leading AND.
            If strWhere <> "" Then
                strWhere &= "AND "
            End If
            strWhere &= "(Peripherals.CatID = " & CLng(Me.cboCats.SelectedItem.Value) & ") "
        End If

        ' Department
        If Me.cboDepts.SelectedIndex > 0 Then
            If strWhere <> "" Then
                strWhere &= "AND "
            End If
            strWhere &= "(Computers.DeptID = " & CLng(Me.cboDepts.SelectedItem.Value) & ") "
        End If

        ' Site
        If Me.cboSites.SelectedIndex > 0 Then
            If strWhere <> "" Then
                strWhere &= "AND "
            End If
            strWhere &= "(Computers.SiteID = " & CLng(Me.cboSites.SelectedItem.Value) & ") "
        End If

        If strWhere <> "" Then
            strSQL = "WHERE " & strWhere
        End If

        Return strSQL
    End Function

    Private Function IsSortExpression(ByVal strSort As String) As Boolean
        ' The default is checked first because it need not match any column's sort expression.
        If strSort = strDefaultSort Then Return True
        For Each col As System.Web.UI.WebControls.DataGridColumn In Me.dgItems.Columns
            If col.SortExpression <> "" AndAlso col.SortExpression = strSort Then Return True
        Next
        Return False
    End Function

    Private Sub InitAttributes()
        ' Applied only on first load; control attributes are kept in view state across postbacks.
        Me.cboBrands.Attributes.Add("style", "width:220")
        Me.cboCats.Attributes.Add("style", "width:220")
        Me.cboDepts.Attributes.Add("style", "width:220")
        Me.cboSites.Attributes.Add("style", "width:220")
    End Sub

    ''' <summary>
    ''' On postback nothing is rebound here: the dropdowns and grid keep their contents from view
    ''' state, and the change and sort handlers rebind the grid.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Instantiate objects
        objHelp = New Helper

        ' Populate page on initial load
        If Not Page.IsPostBack Then
            ' Initialize attributes
            Me.InitAttributes()

            ' Bind dropdowns
            Me.BindDepts()
            Me.BindSites()
            Me.BindBrands()
            Me.BindCats()

            ' Bind grid
            Me.BindGrid()
        End If
    End Sub

End Class
End Namespace
