' Builds a cross-tab report of how many peripheral links exist per peripheral item (brand,
' description and category joined into one label) against departments, sites or single computers,
' as chosen in cboColumnType. On first load it fills four filter lists, each with an all entry of
' ID 0, then builds the table; changing any of the five lists clears the error area and rebuilds.
' BindResult runs two queries that share the WHERE clause from GetFilter: distinct column names
' become the header row, and grouped counts fill the body rows and the footer totals. The header
' must be added first, because the body and footer code read tblResult.Rows(0) to size and match
' their columns. Errors are appended to lblErrorMsg and shown by making divError visible.
Namespace Report

    Public Class PeripheralUsage
        Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

        '此调用是 Web 窗体设计器所必需的。
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            '不要删除或移动此行代码 
            InitializeComponent()
        End Sub

#End Region

        Protected WithEvents cboDepts As System.Web.UI.WebControls.DropDownList
        Protected WithEvents cboSites As System.Web.UI.WebControls.DropDownList
        Protected WithEvents cboBrands As System.Web.UI.WebControls.DropDownList
        Protected WithEvents cboCats As System.Web.UI.WebControls.DropDownList
        Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
        Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
        Protected WithEvents cboColumnType As System.Web.UI.WebControls.DropDownList
        Protected WithEvents lnkExport As System.Web.UI.WebControls.HyperLink
        Protected WithEvents tblResult As System.Web.UI.HtmlControls.HtmlTable

        ''' <summary>
        ''' Created again in each Page_Load, before any change handler runs, and used for every
        ''' query through GetDataSet.
        ''' </summary>
        Private objHelp As Helper

#Region " Public Methods "

        Private Sub BindBrands()
            Try
                ' The UNION adds a row with ID 0 for the all choice. GetFilter skips this filter
                ' when SelectedIndex is 0, so it relies on that row sorting first by its text.
                Dim sSQL As String = "SELECT BrandID, Brand FROM Brands "
                sSQL &= "UNION SELECT 0 AS BrandID, N'< 全部 >' AS Brand "
                sSQL &= "ORDER BY Brand"

                cboBrands.DataSource = objHelp.GetDataSet(sSQL)
                cboBrands.DataBind()
            Catch ex As Exception
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Same pattern as BindBrands for categories: an all row with ID 0 is added to the real
        ''' rows and sorted by name.
        ''' </summary>
        Private Sub BindCats()
            Try
                Dim sSQL As String = "SELECT CatID, Category FROM Cats "
                sSQL &= "UNION SELECT 0 AS CatID, N'< 全部 >' AS Category "
                sSQL &= "ORDER BY Category"

                cboCats.DataSource = objHelp.GetDataSet(sSQL)
                cboCats.DataBind()
            Catch ex As Exception
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Same pattern for departments; a selected department later filters on Computers.DeptID.
        ''' </summary>
        Private Sub BindDepts()
            Try
                Dim sSQL As String = "SELECT DeptID, DeptName FROM Depts "
                sSQL &= "UNION SELECT 0 AS DeptID, N'< 全部 >' AS DeptName "
                sSQL &= "ORDER BY DeptName"

                cboDepts.DataSource = objHelp.GetDataSet(sSQL)
                cboDepts.DataBind()
            Catch ex As Exception
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Sub

        Private Sub BindResult()
            Try
                ' If a query fails, its function records the message and returns Nothing. The
                ' Tables access below then throws, and the catch also appends the stack trace.
                Dim dsColumnNames As DataSet = GetColumnNames()
                Dim dsData As DataSet = GetData()
                ' With no column names there is nothing to cross-tabulate, so the table is left
                ' without a header row.
                If dsColumnNames.Tables(0).Rows.Count = 0 Then
                    lblErrorMsg.Text = "There is no data in the report. Please reset report filter and try again."
                    divError.Visible = True
                Else
                    BindResultHeader(dsColumnNames)
                    BindResultContent(dsData)
                End If
            Catch ex As Exception
                lblErrorMsg.Text &= ex.Message & "<br>" & ex.StackTrace.Replace(vbCrLf, "<br>") & "<br>"
                divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Turns the grouped rows from GetData into table rows. The input must be sorted by Item,
        ''' because consecutive rows with the same Item share one table row. When a new item starts,
        ''' a row is created with the label and one blank cell per data column, and the matching
        ''' cell is filled. Later rows for that item fill their own cells in place. When the item
        ''' changes, the finished row gets its total cell and is appended to the table.
        ''' </summary>
        Private Sub BindResultContent(ByVal ds As DataSet)
            Dim strColID As String
            Dim strColName As String
            Dim arColTotal() As Integer
            Dim dr As DataRow
            Dim i As Integer
            Dim nPeripheralID As Integer
            Dim strPeripheral As String
            Dim HeaderRow As System.Web.UI.HtmlControls.HtmlTableRow = tblResult.Rows(0)
            Dim tableRow As System.Web.UI.HtmlControls.HtmlTableRow
            Dim tableCell As System.Web.UI.HtmlControls.HtmlTableCell

            'Init RowTotal and ColTotal
            Dim iRowTotal As Integer
            ' Sized to the header cell count. Index 0 is unused, indices 1 to Count-2 hold column
            ' sums, and the last index holds the grand total. Example: header [名称, A, B, 总数] gives
            ' indices 0..3. An item with rows (A,2) and (B,3) leaves this array as [0,2,3,5].
            ReDim arColTotal(tblResult.Rows(0).Cells.Count - 1)

            strPeripheral = ""
            For Each dr In ds.Tables(0).Rows
                ' strPeripheral starts empty, so the first data row always opens a new table row.
                If dr("Item") <> strPeripheral Then
                    'Output the total cell of the previous row
                    If Not tableRow Is Nothing Then
                        tableCell = New System.Web.UI.HtmlControls.HtmlTableCell
                        ' The row total links to openComputers with only the peripheral ID.
                        tableCell.InnerHtml = "<a href='javascript:openComputers(" & CStr(nPeripheralID) & ")'><strong>" & CStr(iRowTotal) & "</strong></a>"
                        tableCell.Align = "center"
                        tableCell.BgColor = "whitesmoke"
                        tableRow.Cells.Add(tableCell)
                        tblResult.Rows.Add(tableRow)

                        'ColTotal & RowTotal
                        arColTotal(arColTotal.GetUpperBound(0)) = arColTotal(arColTotal.GetUpperBound(0)) + iRowTotal
                    End If

                    'Start a new row for the new item
                    iRowTotal = 0
                    ' The ID and column come from the first row of the item; later rows update
                    ' only the column.
                    nPeripheralID = dr("PeripheralID")
                    strColName = dr("ColName")
                    strColID = dr("ColID")
                    tableRow = New System.Web.UI.HtmlControls.HtmlTableRow
                    tableRow.BgColor = "white"
                    tableCell = New System.Web.UI.HtmlControls.HtmlTableCell
                    tableCell.InnerText = dr("Item")
                    tableRow.Cells.Add(tableCell)
                    strPeripheral = dr("Item")

                    'Scan the header row for the colname matching the value at cboColumnType, then output data
                    For i = 1 To HeaderRow.Cells.Count - 2
                        tableCell = New System.Web.UI.HtmlControls.HtmlTableCell
                        tableCell.Align = "center"
                        ' Matching is by text. It works because both queries build ColName from
                        ' the same ISNULL expression, so a null department or site shows as < 空 >
                        ' in both the header and the data.
                        If HeaderRow.Cells(i).InnerText = strColName Then
                            'This cell is the veritical and horizontal insect point
                            Select Case cboColumnType.SelectedIndex
                                Case ColumnField.Department
                                    tableCell.InnerHtml = "<a href='javascript:openComputers(" & CStr(nPeripheralID) & "," & strColID & ")'>" & dr("ComputerCount") & "</a>"
                                Case ColumnField.Site
                                    tableCell.InnerHtml = "<a href='javascript:openComputers(" & CStr(nPeripheralID) & ",""""," & strColID & ")'>" & dr("ComputerCount") & "</a>"
                                Case ColumnField.Computer
                                    tableCell.InnerHtml = "<a href='javascript:openComputer(" & strColID & ")'>" & dr("ComputerCount") & "</a>"
                            End Select
                            ' Plain assignment works because iRowTotal was just reset to 0 for
                            ' this new row.
                            iRowTotal = dr("ComputerCount")
                            arColTotal(i) = arColTotal(i) + dr("ComputerCount")
                        Else
                            tableCell.InnerHtml = "&nbsp;"
                        End If
                        tableRow.Cells.Add(tableCell)
                    Next
                Else
                    'If the same item continue on current row
                    strColName = dr("ColName")
                    strColID = dr("ColID")

                    'Search for the cell in the same row as the current PeripheralID
                    For i = 1 To HeaderRow.Cells.Count - 2
                        ' Reuses the blank cells created when the row was started, so only the
                        ' matching cell changes.
                        tableCell = tableRow.Cells(i)
                        tableCell.Align = "center"
                        If HeaderRow.Cells(i).InnerText = strColName Then
                            Select Case cboColumnType.SelectedIndex
                                Case ColumnField.Department
                                    tableCell.InnerHtml = "<a href='javascript:openComputers(" & CStr(nPeripheralID) & "," & strColID & ")'>" & dr("ComputerCount") & "</a>"
                                Case ColumnField.Site
                                    tableCell.InnerHtml = "<a href='javascript:openComputers(" & CStr(nPeripheralID) & ",""""," & strColID & ")'>" & dr("ComputerCount") & "</a>"
                                Case ColumnField.Computer
                                    tableCell.InnerHtml = "<a href='javascript:openComputer(" & strColID & ")'>" & dr("ComputerCount") & "</a>"
                            End Select
                            ' Adds to the running totals begun when the row was opened.
                            iRowTotal += dr("ComputerCount")
                            arColTotal(i) += dr("ComputerCount")
                        End If
                    Next
                End If
            Next

            'Output footer at the end of the rows
            If Not tableRow Is Nothing Then
                tableCell = New System.Web.UI.HtmlControls.HtmlTableCell
                ' After the loop, dr still holds the last data row, which belongs to the item in
                ' tableRow, so its PeripheralID is the right one.
                tableCell.InnerHtml = "<a href='javascript:openComputers(" & dr("PeripheralID") & ")'><strong>" & iRowTotal & "</strong></a>"
                tableCell.Align = "center"
                tableCell.BgColor = "whitesmoke"
                tableRow.Cells.Add(tableCell)
                tblResult.Rows.Add(tableRow)

                'ColTotal & RowTotal
                arColTotal(arColTotal.GetUpperBound(0)) = arColTotal(arColTotal.GetUpperBound(0)) + iRowTotal
            End If

            'Ouput ColTotal
            BindResultFooter(arColTotal)

        End Sub

        ''' <summary>
        ''' Writes the totals row. It has one label cell, then one cell per array index from 1
        ''' upward, ending with the grand total, which lines up with the header's data and total
        ''' cells.
        ''' </summary>
        Private Sub BindResultFooter(ByVal ColTotal() As Integer)
            Dim FooterRow As System.Web.UI.HtmlControls.HtmlTableRow
            Dim tableCell As System.Web.UI.HtmlControls.HtmlTableCell
            Dim HeaderRow As System.Web.UI.HtmlControls.HtmlTableRow = tblResult.Rows(0)
            Dim i As Integer

            FooterRow = New System.Web.UI.HtmlControls.HtmlTableRow
            FooterRow.BgColor = "gainsboro"
            tableCell = New System.Web.UI.HtmlControls.HtmlTableCell
            tableCell.InnerHtml = "<strong>总数</strong>"
            FooterRow.Cells.Add(tableCell)
            For i = 1 To ColTotal.GetUpperBound(0)
                tableCell = New System.Web.UI.HtmlControls.HtmlTableCell
                tableCell.InnerHtml = "<strong>" & CStr(ColTotal(i)) & "</strong>"
                tableCell.Align = "center"
                FooterRow.Cells.Add(tableCell)
            Next
            tblResult.Rows.Add(FooterRow)
        End Sub

        ''' <summary>
        ''' Builds the header row: a name cell, one cell per distinct column name in query order,
        ''' and a total cell. Its cell count, the names plus 2, sets the sizes used by
        ''' BindResultContent and BindResultFooter.
        ''' </summary>
        Private Sub BindResultHeader(ByVal ColumnNames As DataSet)
            'Output header at the top of the table, from the 2nd cell of the first row
            Dim tableRow As New System.Web.UI.HtmlControls.HtmlTableRow
            Dim tableCell As New System.Web.UI.HtmlControls.HtmlTableCell

            tableCell.InnerText = "名称"
            tableCell.Attributes.Add("class", "header")
            tableRow.Cells.Add(tableCell)
            For Each dr As DataRow In ColumnNames.Tables(0).Rows
                tableCell = New System.Web.UI.HtmlControls.HtmlTableCell
                ' Column 0 is the ColName alias from GetColumnNames.
                tableCell.InnerText = dr(0)
                tableCell.Align = "center"
                tableCell.Attributes.Add("class", "header")
                tableRow.Cells.Add(tableCell)
            Next
            tableCell = New System.Web.UI.HtmlControls.HtmlTableCell
            tableCell.InnerText = "总数"
            tableCell.Attributes.Add("class", "header")
            tableCell.Align = "center"
            tableRow.Cells.Add(tableCell)
            tableRow.BgColor = "indianred"

            tblResult.Rows.Add(tableRow)
        End Sub

        ''' <summary>
        ''' Same pattern for sites; a selected site later filters on Computers.SiteID.
        ''' </summary>
        Private Sub BindSites()
            Try
                Dim sSQL As String = "SELECT SiteID, SiteName FROM Sites "
                sSQL &= "UNION SELECT 0 AS SiteID, N'< 全部 >' AS SiteName "
                sSQL &= "ORDER BY SiteName"

                cboSites.DataSource = objHelp.GetDataSet(sSQL)
                cboSites.DataBind()
            Catch ex As Exception
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Sub

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Errors are appended with &amp;= elsewhere, so each rebuild first clears the old text and
        ''' hides the area.
        ''' </summary>
        Private Sub cboBrands_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboBrands.SelectedIndexChanged
            lblErrorMsg.Text = ""
            divError.Visible = False
            BindResult()
        End Sub

        Private Sub cboCats_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboCats.SelectedIndexChanged
            lblErrorMsg.Text = ""
            divError.Visible = False
            BindResult()
        End Sub

        ''' <summary>
        ''' Changing the column type changes the column expressions in both queries, so the header
        ''' and body are rebuilt together.
        ''' </summary>
        Private Sub cboColumnType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboColumnType.SelectedIndexChanged
            lblErrorMsg.Text = ""
            divError.Visible = False
            BindResult()
        End Sub

        Private Sub cboDepts_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDepts.SelectedIndexChanged
            lblErrorMsg.Text = ""
            divError.Visible = False
            BindResult()
        End Sub

        Private Sub cboSites_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSites.SelectedIndexChanged
            lblErrorMsg.Text = ""
            divError.Visible = False
            BindResult()
        End Sub

        ''' <summary>
        ''' Returns the distinct column labels for the chosen column type, under the same filter as
        ''' GetData. Unlike GetData it does not join Brands and Cats, so a label can appear here
        ''' without matching data rows; that column then stays blank with a zero total.
        ''' </summary>
        Private Function GetColumnNames() As DataSet
            Dim sSQL As String
            Try
                sSQL = "SELECT DISTINCT "
                ' The list value is compared with the numeric ColumnField members, so the
                ' column-type values must be 0, 1 and 2.
                Select Case cboColumnType.SelectedItem.Value
                    Case ColumnField.Department
                        sSQL &= "ISNULL(DeptName, N'< 空 >') "
                    Case ColumnField.Site
                        sSQL &= "ISNULL(SiteName, N'< 空 >') "
                    Case ColumnField.Computer
                        sSQL &= "ComputerName "
                End Select
                sSQL &= "AS ColName "
                sSQL &= "FROM ComputerPeripherals INNER JOIN "
                sSQL &= "Computers ON ComputerPeripherals.ComputerID = Computers.ComputerID INNER JOIN "
                sSQL &= "Peripherals ON ComputerPeripherals.PeripheralID = Peripherals.PeripheralID LEFT OUTER JOIN "
                sSQL &= "Depts ON Computers.DeptID = Depts.DeptID LEFT OUTER JOIN "
                sSQL &= "Sites ON Computers.SiteID = Sites.SiteID "
                sSQL &= GetFilter()
                sSQL &= "ORDER BY "
                Select Case cboColumnType.SelectedItem.Value
                    Case ColumnField.Department
                        sSQL &= "ISNULL(DeptName, N'< 空 >') "
                    Case ColumnField.Site
                        sSQL &= "ISNULL(SiteName, N'< 空 >') "
                    Case ColumnField.Computer
                        sSQL &= "ComputerName "
                End Select

                GetColumnNames = objHelp.GetDataSet(sSQL)
            Catch ex As Exception
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function

        ''' <summary>
        ''' Returns one row per item and column with COUNT(*) of the matching ComputerPeripherals
        ''' links, under the filter from GetFilter. Missing department or site IDs become -1 and are
        ''' passed to the page's openComputers links.
        ''' </summary>
        Private Function GetData() As DataSet
            Dim sSQL As String
            Try
                ' This concatenated label is what BindResultContent compares to decide when a new
                ' table row starts.
                sSQL = "SELECT Brand + ' ' + Description + ' ' + Category AS Item, "
                sSQL &= "ComputerPeripherals.PeripheralID, "
                Select Case cboColumnType.SelectedItem.Value
                    Case ColumnField.Department
                        sSQL &= "ISNULL(Computers.DeptID, -1) AS ColID, "
                        sSQL &= "ISNULL(DeptName, N'< 空 >')  AS ColName, "
                    Case ColumnField.Site
                        sSQL &= "ISNULL(Computers.SiteID, -1) AS ColID, "
                        sSQL &= "ISNULL(SiteName, N'< 空 >') AS ColName, "
                    Case ColumnField.Computer
                        sSQL &= "ComputerPeripherals.ComputerID AS ColID, "
                        sSQL &= "ComputerName AS ColName, "
                End Select
                sSQL &= "COUNT(*) AS ComputerCount "
                sSQL &= "FROM ComputerPeripherals INNER JOIN "
                sSQL &= "Computers ON ComputerPeripherals.ComputerID = Computers.ComputerID INNER JOIN "
                sSQL &= "Peripherals ON ComputerPeripherals.PeripheralID = Peripherals.PeripheralID INNER JOIN "
                sSQL &= "Brands ON Peripherals.BrandID = Brands.BrandID INNER JOIN "
                sSQL &= "Cats ON Peripherals.CatID = Cats.CatID LEFT OUTER JOIN "
                sSQL &= "Depts ON Computers.DeptID = Depts.DeptID LEFT OUTER JOIN "
                sSQL &= "Sites ON Computers.SiteID = Sites.SiteID "
                sSQL &= GetFilter()
                ' Grouping also uses PeripheralID, so every output row carries the ID used in the
                ' row links.
                sSQL &= "GROUP BY Brand + ' ' + Description + ' ' + Category, "
                sSQL &= "ComputerPeripherals.PeripheralID, "
                Select Case cboColumnType.SelectedItem.Value
                    Case ColumnField.Department
                        sSQL &= "ISNULL(Computers.DeptID, -1), "
                        sSQL &= "ISNULL(DeptName, N'< 空 >') "
                    Case ColumnField.Site
                        sSQL &= "ISNULL(Computers.SiteID, -1), "
                        sSQL &= "ISNULL(SiteName, N'< 空 >') "
                    Case ColumnField.Computer
                        sSQL &= "ComputerPeripherals.ComputerID, ComputerName "
                End Select
                ' Sorting by Item keeps each item's rows together, which BindResultContent needs.
                ' Sorting by ColName follows the header's left-to-right order.
                sSQL &= "ORDER BY Item, ColName"

                GetData = objHelp.GetDataSet(sSQL)
            Catch ex As Exception
                lblErrorMsg.Text &= ex.Message & "<br>"
                divError.Visible = True
            End Try
        End Function

        ''' <summary>
        ''' Joins the selected filters with AND and returns a WHERE clause, or Nothing when every
        ''' list is on its first entry. VB concatenation treats Nothing as an empty string, so the
        ''' queries then run unfiltered. Example: brand value 5 and site value 3 give "WHERE
        ''' (Peripherals.BrandID = 5) AND (Computers.SiteID = 3) ". The trailing space keeps the
        ''' clause apart from the GROUP BY or ORDER BY that follows.
        ''' </summary>
        Private Function GetFilter() As String
            Dim sResult As String
            Dim sFilter As String

            If cboBrands.SelectedIndex > 0 Then sFilter = "(Peripherals.BrandID = " & CInt(cboBrands.SelectedItem.Value) & ") "
            If cboCats.SelectedIndex > 0 Then
                ' Nothing compares equal to an empty string in VB, so no AND is added before the
                ' first condition.
                If sFilter <> "" Then sFilter &= "AND "
                sFilter &= "(Peripherals.CatID = " & CInt(cboCats.SelectedItem.Value) & ") "
            End If
            If cboDepts.SelectedIndex > 0 Then
                If sFilter <> "" Then sFilter &= "AND "
                sFilter &= "(Computers.DeptID = " & CInt(cboDepts.SelectedItem.Value) & ") "
            End If
            If cboSites.SelectedIndex > 0 Then
                If sFilter <> "" Then sFilter &= "AND "
                sFilter &= "(Computers.SiteID = " & CInt(cboSites.SelectedItem.Value) & ") "
            End If
            If sFilter <> "" Then sResult = "WHERE " & sFilter

            GetFilter = sResult
        End Function

        ''' <summary>
        ''' Applied only on first load, together with the list binding.
        ''' </summary>
        Private Sub InitAttributes()
            cboBrands.Attributes.Add("style", "width:220")
            cboCats.Attributes.Add("style", "width:220")
            cboDepts.Attributes.Add("style", "width:220")
            cboSites.Attributes.Add("style", "width:220")
        End Sub

#End Region

        ''' <summary>
        ''' Lists are bound before BindResult because GetFilter and the column queries read their
        ''' selections. On postback the lists are not rebound here; the change handlers rebuild the
        ''' report.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            objHelp = New Helper

            If Not Page.IsPostBack Then
                InitAttributes()
                BindDepts()
                BindSites()
                BindBrands()
                BindCats()
                BindResult()
            End If
        End Sub

        ''' <summary>
        ''' These values are compared both with cboColumnType.SelectedIndex and with its
        ''' SelectedItem.Value, so the list's order and values must both be 0, 1 and 2.
        ''' </summary>
        Private Enum ColumnField
            Department = 0
            Site = 1
            Computer = 2
        End Enum
    End Class

End Namespace
