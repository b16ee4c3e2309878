' Renders a cross-tab on an ASP.NET page in which each row is an ungrouped software title or a
' software group, each column is a department, site or computer, and each cell is a computer
' count. On first load Page_Load fills the department and site lists and builds the table.
' Afterwards each filter-change handler clears the error area and calls BindResult again.
' BindResult takes column labels from GetColumnNames and counts from GetData, which read the same
' dropdowns and share GetFilter, then draws the header, body and footer in that order. The body
' and footer size and match their cells against the header, which must already be row 0 of
' tblResult.
Namespace Report

Public Class SoftwareStat
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Created fresh in Page_Load on every request, before any bind method runs, so every query in
    ''' the page goes through its GetDataSet.
    ''' </summary>
    Private objHelp As Helper

    ''' <summary>
    ''' The values match the item values of cboColumnField, which are compared numerically against
    ''' these members to decide what becomes a table column.
    ''' </summary>
    Private Enum ColumnField
        Department = 0
        Site = 1
        Computer = 2
    End Enum

    ''' <summary>
    ''' The values match cboOption items. Exception switches both queries to a different shape, and
    ''' GetFilter adds no option clause for it.
    ''' </summary>
    Private Enum ReportOption
        Installed = 0
        NonAuthorized = 1
        Licensed = 2
        Exception = 3
    End Enum

    Private Enum RowField
        Software = 0
        SoftwareGroup = 1
    End Enum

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


    ''' <summary>
    ''' Fills the department dropdown and adds an ID 0 entry. GetFilter filters by department only
    ''' when SelectedIndex is above 0, so it depends on that entry sorting to index 0 under ORDER BY
    ''' DeptName.
    ''' </summary>
    Private Sub BindDepts()
        Try
            Dim strSQL As String

            strSQL = "SELECT DeptID, DeptName FROM Depts "
            strSQL &= "UNION SELECT 0 AS DeptID, N'< 全部 >' AS DeptName "
            strSQL &= "ORDER BY DeptName"

            cboDepts.DataSource = objHelp.GetDataSet(strSQL)
            cboDepts.DataBind()

        Catch ex As Exception
            ' Appends rather than replaces, so errors from both list binds on first load show
            ' together.
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the whole result table from the current filters. The column query decides whether
    ''' anything is drawn: with no column labels only the message is shown, even if the data query
    ''' returned rows.
    ''' </summary>
    Private Sub BindResult()
        Try
            Dim dsColumnNames As DataSet
            Dim dsResult As DataSet

            dsColumnNames = GetColumnNames()

            dsResult = GetData()

            ' Two change handlers can run in one postback, so the table is emptied before each build.
            tblResult.Rows.Clear()

            ' The no-data message replaces any text already in the label instead of appending to
            ' it.
            If dsColumnNames.Tables(0).Rows.Count = 0 Then
                lblErrorMsg.Text = "There is no data in the report. Please reset report filter and try again."
                divError.Visible = True

            Else
                BindResultHeader(dsColumnNames)

                BindResultContent(dsResult)

            End If

        Catch ex As Exception
            ' Shows the stack trace with its line breaks turned into HTML breaks, so the whole
            ' trace renders inside the label.
            lblErrorMsg.Text &= ex.Message
            lblErrorMsg.Text &= "<br>" & ex.StackTrace.Replace(vbCrLf, "<br>")
            divError.Visible = True

        End Try
    End Sub

    ''' <summary>
    ''' Turns the data rows, which arrive sorted by RowName, into one table row per distinct
    ''' RowName. A row is started when the name changes, later rows with the same name fill cells of
    ''' that open row, and a row is only added to the table once the next name begins or the loop
    ''' ends. For example, with header cells Name, A, B and total, data (X,A,2), (X,B,3), (Y,A,1)
    ''' gives X: 2, blank, 5 and Y: 1, blank, 1, with column totals 2, 3, 6.
    ''' </summary>
    Private Sub BindResultContent(ByVal ds As DataSet)

        Dim objRow As DataRow

        Dim objTr As System.Web.UI.HtmlControls.HtmlTableRow
        Dim objTd As System.Web.UI.HtmlControls.HtmlTableCell

        Dim i As Integer
        Dim ColNo As Integer
        Dim RowID As Integer
        Dim GroupID As Integer

        Dim LastRowName As String = ""
        Dim ColName As String
        ' Has one slot per header cell. Slot 0 (the name column) stays unused, slots 1 to Count-2
        ' hold the column totals, and the last slot holds the grand total of all row totals.
        Dim ColTotal(tblResult.Rows(0).Cells.Count - 1) As Integer
        Dim href As String
        Dim PreRowTotal As Integer
        Dim RowTotal As Integer
        Dim strStatus As String

        Dim CountRows As Integer
        Dim FieldName As String
        Dim FieldLen As Integer

        Dim objTrHeader As System.Web.UI.HtmlControls.HtmlTableRow

        objTrHeader = tblResult.Rows(0)

        ColName = "ColName"

        For Each objRow In ds.Tables(0).Rows

            ' A different RowName closes the current row. Because rows are grouped only by
            ' adjacent equal names, the ORDER BY RowName in GetData is required, or a title would
            ' be split over several table rows.
            If objTr Is Nothing OrElse objRow("RowName") <> LastRowName Then

                ' 上一行为汇总行
                If Not objTr Is Nothing Then
                    ' The row total links to openComputers with only the software ID, or with an
                    ' empty first argument and the group ID when the row came from the grouped
                    ' half of GetData (GroupID not null).
                    href = "javascript:openComputers("
                    If GroupID = 0 Then
                        href &= RowID
                    Else
                        href &= """""," & GroupID
                    End If
                    href &= ")"

                    objTd = New System.Web.UI.HtmlControls.HtmlTableCell
                    ' A zero row total is shown as a blank cell instead of a link.
                    If PreRowTotal = 0 Then
                        objTd.InnerHtml = "&nbsp;"

                    Else
                        objTd.InnerHtml = "<a href='" & href & "'><strong>" & PreRowTotal & "</strong></a>"

                    End If
                    objTd.Align = "center"
                    objTd.BgColor = "whitesmoke"
                    objTr.Cells.Add(objTd)

                    tblResult.Rows.Add(objTr)

                    ' Only the total of a finished row is added here. Per-column sums were already
                    ' added cell by cell.
                    ColTotal(ColTotal.GetUpperBound(0)) += PreRowTotal
                End If

                ' 当前行
                PreRowTotal = 0
                ' RowID and GroupID are kept from the first data row of the name, since the
                ' closing total cell is only built when the next name appears.
                RowID = objRow("RowID")

                If objRow.IsNull("GroupID") Then
                    GroupID = 0
                Else
                    GroupID = objRow("GroupID")
                End If

                objTr = New System.Web.UI.HtmlControls.HtmlTableRow
                objTr.BgColor = "white"

                ' 此行名称
                objTd = New System.Web.UI.HtmlControls.HtmlTableCell
                objTd.InnerText = objRow("RowName")
                objTd.NoWrap = True
                objTr.Cells.Add(objTd)

                ' 相同行
                LastRowName = objRow("RowName")

                ' Builds every data cell of the new row in one pass, skipping the name cell and
                ' the total cell at the ends of the header. This lets later rows of the same name
                ' address cells by index.
                For ColNo = 1 To objTrHeader.Cells.Count - 2
                    objTd = New System.Web.UI.HtmlControls.HtmlTableCell
                    objTd.Align = "center"

                    ' A column is matched by comparing its header text with ColName. This relies
                    ' on GetColumnNames and GetData producing identical labels, including the same
                    ' ISNULL placeholder for a missing department or site.
                    If objTrHeader.Cells(ColNo).InnerText = objRow(ColName) Then
                        ' For computer columns the cell links to a single computer by ColID.
                        ' Otherwise the link carries the software ID or the group ID, then the
                        ' department ID as the next argument or, for sites, an empty argument
                        ' followed by the site ID.
                        If CDbl(cboColumnField.SelectedItem.Value) = ColumnField.Computer Then
                            href = "javascript:openComputer(" & objRow("ColID") & ")"

                        Else
                            href = "javascript:openComputers("
                            If objRow.IsNull("GroupID") Then
                                href &= RowID & ","""","
                            Else
                                href &= """""," & objRow("GroupID") & ","
                            End If
                            Select Case cboColumnField.SelectedItem.Value
                                Case CStr(ColumnField.Department)
                                    href &= objRow("ColID")

                                Case CStr(ColumnField.Site)
                                    href &= """""," & objRow("ColID")

                            End Select
                            href &= ")"

                        End If

                        ' A null or zero count leaves the cell blank, but the count is still added
                        ' to the totals below.
                        If objRow.IsNull("ComputerCount") Then
                            objTd.InnerHtml = "&nbsp;"

                        Else
                            If objRow("ComputerCount") = 0 Then
                                objTd.InnerHtml = "&nbsp;"

                            Else
                                objTd.InnerHtml = "<a href='" & href & "'>" & objRow("ComputerCount") & "</a>"

                            End If

                        End If

                        ' Calculate Total
                        PreRowTotal = objRow("ComputerCount")
                        ColTotal(ColNo) += objRow("ComputerCount")
                    Else
                        objTd.InnerHtml = "&nbsp;"

                    End If

                    objTr.Cells.Add(objTd)
                Next

            Else
                ' 相同的行
                For ColNo = 1 To objTrHeader.Cells.Count - 2
                    ' Reuses the cells created for this row and overwrites only the one whose
                    ' header matches.
                    objTd = objTr.Cells(ColNo)
                    objTd.Align = "center"
                    If objTrHeader.Cells(ColNo).InnerText = objRow(ColName) Then
                        If CDbl(cboColumnField.SelectedItem.Value) = ColumnField.Computer Then
                            href = "javascript:openComputer(" & objRow("ColID") & ")"

                        Else
                            href = "javascript:openComputers("
                            If objRow.IsNull("GroupID") Then
                                href &= RowID & ","""","
                            Else
                                href &= """""," & objRow("GroupID") & ","
                            End If
                            Select Case cboColumnField.SelectedItem.Value
                                Case CStr(ColumnField.Department)
                                    href &= objRow("ColID")

                                Case CStr(ColumnField.Site)
                                    href &= """""," & objRow("ColID")

                            End Select
                            href &= ")"

                        End If

                        ' Unlike the first row of a name, this writes the link without checking
                        ' the count for null or zero.
                        objTd.InnerHtml = "<a href='" & href & "'>" & objRow("ComputerCount") & "</a>"

                        ' Calculate Total
                        PreRowTotal += objRow("ComputerCount")
                        ColTotal(ColNo) += objRow("ComputerCount")

                    End If
                Next

            End If
        Next

        ' 最后一个汇总行
        If Not objTr Is Nothing Then
            ' Closes the last open row, which the loop never closes because no later name follows
            ' it. This total is always written as a link, even when it is zero.
            href = "javascript:openComputers("
            If GroupID = 0 Then
                href &= RowID
            Else
                href &= """""," & GroupID
            End If
            href &= ")"

            objTd = New System.Web.UI.HtmlControls.HtmlTableCell
            objTd.InnerHtml = "<a href='" & href & "'><strong>" & PreRowTotal & "</strong></a>"
            objTd.Align = "center"
            objTd.BgColor = "whitesmoke"
            objTr.Cells.Add(objTd)

            tblResult.Rows.Add(objTr)

            ColTotal(ColTotal.GetUpperBound(0)) += PreRowTotal
        End If
        ' Must run after the last row is closed so that the grand-total slot includes it.
        BindResultFooter(ColTotal)

    End Sub

    ''' <summary>
    ''' Appends a summary row whose cells come from ColTotal slots 1 to the upper bound, so it lines
    ''' up with the header's column and total cells.
    ''' </summary>
    Private Sub BindResultFooter(ByVal ColTotal() As Integer)
        Dim objTr As System.Web.UI.HtmlControls.HtmlTableRow
        Dim objTd As System.Web.UI.HtmlControls.HtmlTableCell
        Dim i As Integer

        Dim objTrHeader As System.Web.UI.HtmlControls.HtmlTableRow

        objTrHeader = tblResult.Rows(0)

        objTr = New System.Web.UI.HtmlControls.HtmlTableRow
        objTr.BgColor = "gainsboro"

        ' 此行名称
        objTd = New System.Web.UI.HtmlControls.HtmlTableCell
        objTd.InnerHtml = "<strong>总数</strong>"
        objTr.Cells.Add(objTd)

        For i = 1 To ColTotal.GetUpperBound(0)
            objTd = New System.Web.UI.HtmlControls.HtmlTableCell
            ' N0 formats each total with group separators and no decimals.
            objTd.InnerHtml = "<strong>" & ColTotal(i).ToString("N0") & "</strong>"
            objTd.Align = "center"
            objTr.Cells.Add(objTd)
        Next

        tblResult.Rows.Add(objTr)
    End Sub

    ''' <summary>
    ''' Builds the header as one fixed name cell, one cell per column label in query order, and a
    ''' fixed total cell. Its cell count (labels + 2) later sets the size of ColTotal and the cell
    ''' range that BindResultContent fills.
    ''' </summary>
    Private Sub BindResultHeader(ByVal ColumnNames As DataSet)
        Dim objRow As DataRow
        Dim objTr As System.Web.UI.HtmlControls.HtmlTableRow
        Dim objTd As System.Web.UI.HtmlControls.HtmlTableCell

        objTr = New System.Web.UI.HtmlControls.HtmlTableRow

        ' 此行名称
        objTd = New System.Web.UI.HtmlControls.HtmlTableCell
        objTd.InnerText = "名称"
        objTd.Attributes.Add("class", "header")
        objTr.Cells.Add(objTd)

        ' The labels are read from the first column of each row, so the column query's column
        ' order matters and its name does not.
        For Each objRow In ColumnNames.Tables(0).Rows

            objTd = New System.Web.UI.HtmlControls.HtmlTableCell
            objTd.InnerText = objRow(0)
            objTd.Align = "center"
            objTd.NoWrap = True
            objTd.Attributes.Add("class", "header")
            objTr.Cells.Add(objTd)
        Next

        objTd = New System.Web.UI.HtmlControls.HtmlTableCell
        objTd.InnerText = "总数"
        objTd.Attributes.Add("class", "header")
        objTd.Align = "center"
        objTr.Cells.Add(objTd)

        objTr.BgColor = "indianred"
        tblResult.Rows.Add(objTr)

    End Sub

    ''' <summary>
    ''' Fills the site dropdown in the same way as BindDepts. GetFilter's SelectedIndex &gt; 0 check
    ''' depends on the ID 0 entry sorting first here too.
    ''' </summary>
    Private Sub BindSites()
        Try
            Dim strSQL As String

            strSQL = "SELECT SiteID, SiteName FROM Sites "
            strSQL &= "UNION SELECT 0 AS SiteID, N'< 全部 >' AS SiteName "
            strSQL &= "ORDER BY SiteName"

            cboSites.DataSource = objHelp.GetDataSet(strSQL)
            cboSites.DataBind()

        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub


    ''' <summary>
    ''' Each filter handler resets the error display before rebuilding, so only errors from this
    ''' rebuild are shown.
    ''' </summary>
    Private Sub cboColumnField_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboColumnField.SelectedIndexChanged
        lblErrorMsg.Text = ""
        divError.Visible = False

        BindResult()
    End Sub

    Private Sub cboDepts_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDepts.SelectedIndexChanged
        lblErrorMsg.Text = ""
        divError.Visible = False

        BindResult()
    End Sub

    Private Sub cboOption_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboOption.SelectedIndexChanged
        lblErrorMsg.Text = ""
        divError.Visible = False

        BindResult()
    End Sub

    Private Sub cboRowFields_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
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
    ''' Returns the distinct column labels, one per row, sorted by name. Returns Nothing if the
    ''' query throws, after writing the error to the label.
    ''' </summary>
    Private Function GetColumnNames() As DataSet
        Dim ds As DataSet
        Dim strFilter As String
        Dim strSQL, strRowField, strColumnField As String

        Try
            strSQL = "SELECT DISTINCT "

            ' In Exception mode the columns are all departments plus an empty placeholder, all
            ' sites plus the placeholder, or all computers. The filters are not applied here, so
            ' columns can appear that have no counts.
            If CDbl(cboOption.SelectedItem.Value) = ReportOption.Exception Then
                Select Case cboColumnField.SelectedItem.Value
                    Case ColumnField.Department
                        strSQL = "SELECT N'< 空 >' AS RowName UNION ALL "
                        strSQL &= "SELECT DeptName AS RowName FROM Depts "
                        strSQL &= "ORDER BY RowName "

                    Case ColumnField.Site
                        strSQL = "SELECT N'< 空 >' AS RowName UNION ALL "
                        strSQL &= "SELECT SiteName AS RowName FROM Sites "
                        strSQL &= "ORDER BY RowName "

                    Case ColumnField.Computer
                        strSQL = "SELECT ComputerName AS RowName FROM Computers ORDER BY RowName"

                End Select

            Else
                ' Otherwise the labels come only from installations that pass the filters, so
                ' columns appear only where data can exist. A missing department or site becomes
                ' the same placeholder used in GetData.
                Select Case cboColumnField.SelectedItem.Value
                    Case ColumnField.Department
                        strSQL &= "ISNULL(DeptName, N'< 空 >') "

                    Case ColumnField.Site
                        strSQL &= "ISNULL(SiteName, N'< 空 >') "

                    Case ColumnField.Computer
                        strSQL &= "ComputerName "

                End Select
                strSQL &= "AS RowName "
                strSQL &= "FROM Software s LEFT OUTER JOIN "
                strSQL &= "ComputerSoftware ON s.SoftwareID = ComputerSoftware.SoftwareID LEFT OUTER JOIN "
                strSQL &= "Computers ON ComputerSoftware.ComputerID = Computers.ComputerID LEFT OUTER JOIN "
                strSQL &= "Depts ON Computers.DeptID = Depts.DeptID LEFT OUTER JOIN "
                strSQL &= "Sites ON Computers.SiteID = Sites.SiteID "
                ' The first half covers software outside any group, with the filter ANDed after
                ' the group test.
                strSQL &= "WHERE (s.GroupID IS NULL) "

                strFilter = GetFilter()

                If strFilter <> "" Then
                    strSQL &= "AND " & strFilter
                End If

                ' UNION, not UNION ALL, so a label found in both halves appears once in the
                ' header.
                strSQL &= "UNION "
                strSQL &= "SELECT DISTINCT "
                Select Case cboColumnField.SelectedItem.Value
                    Case ColumnField.Department
                        strSQL &= "ISNULL(DeptName, N'< 空 >') "

                    Case ColumnField.Site
                        strSQL &= "ISNULL(SiteName, N'< 空 >') "

                    Case ColumnField.Computer
                        strSQL &= "ComputerName "

                End Select
                strSQL &= "AS RowName "
                strSQL &= "FROM Software INNER JOIN "
                ' Here the alias s refers to SoftwareGroups, not Software, so the s.Approved
                ' clause from GetFilter tests the group's flag in this half.
                strSQL &= "SoftwareGroups s ON Software.GroupID = s.GroupID LEFT OUTER JOIN "
                strSQL &= "ComputerSoftware ON Software.SoftwareID = ComputerSoftware.SoftwareID LEFT OUTER JOIN "
                strSQL &= "Computers ON ComputerSoftware.ComputerID = Computers.ComputerID LEFT OUTER JOIN "
                strSQL &= "Depts ON Computers.DeptID = Depts.DeptID LEFT OUTER JOIN "
                strSQL &= "Sites ON Computers.SiteID = Sites.SiteID "

                ' GetFilter(True) matches the name box against GroupName instead of Description.
                strFilter = GetFilter(True)

                If strFilter <> "" Then
                    strSQL &= "WHERE " & strFilter
                End If

                strSQL &= "ORDER BY RowName "

            End If

            ds = objHelp.GetDataSet(strSQL)

        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True

        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Returns one row per row label and column label with RowID, GroupID, ColID, ColName and
    ''' ComputerCount, sorted by RowName as BindResultContent requires. Returns Nothing after
    ''' writing the error to the label if the query throws.
    ''' </summary>
    Private Function GetData() As DataSet
        Dim objDs As DataSet
        Dim strSQL As String
        Dim strFilter As String
        Dim strColumnField As String
        Dim strRowField As String

        Dim RowFieldTable, RowFieldName As String

        Try
            ' Exception mode counts computers that lack each software title. The filtered cross
            ' join pairs every title with every computer, the left join to ComputerSoftware with
            ' ComputerID Is null keeps only pairs with no installation, and the SUM counts those
            ' per title and column.
            If CDbl(cboOption.SelectedItem.Value) = ReportOption.Exception Then
                strSQL = "select NULL AS GroupID, "
                strSQL &= "ComSoft.SoftwareID AS RowID, ComSoft.Description AS RowName, "

                Select Case cboColumnField.SelectedItem.Value
                    Case ColumnField.Department
                        strSQL &= "ISNULL(ComSoft.DeptID, -1) AS ColID, "
                        strSQL &= "ISNULL(DeptName, N'< 空 >') AS ColName, "

                    Case ColumnField.Site
                        strSQL &= "ISNULL(ComSoft.SiteID, -1) AS ColID, "
                        strSQL &= "ISNULL(SiteName, N'< 空 >') AS ColName, "

                    Case ColumnField.Computer
                        strSQL &= "ComSoft.ComputerID AS ColID, "
                        strSQL &= "ComputerName AS ColName, "
                End Select

                strSQL &= "SUM(CASE WHEN ComSoft.ComputerName IS NULL THEN 0 ELSE 1 END) AS ComputerCount "
                strSQL &= "from ("

                strSQL &= "select SoftwareID, ComputerID, ComputerName, Description, SiteID, DeptID "
                strSQL &= "from Software, Computers "
                ' Inside this subquery GetFilter adds no option clause (none exists for
                ' Exception), only department, site and name clauses, which refer to columns of
                ' the cross-joined Software and Computers.
                strFilter = GetFilter()
                If strFilter <> "" Then
                    strSQL &= "WHERE " & strFilter
                End If
                strSQL &= ") ComSoft left outer join "

                strSQL &= "ComputerSoftware on "
                strSQL &= "ComSoft.ComputerID = ComputerSoftware.ComputerID and "
                strSQL &= "ComSoft.SoftwareID = ComputerSoftware.SoftwareID left outer join "

                strSQL &= "Sites ON ComSoft.SiteID = Sites.SiteID left outer join "
                strSQL &= "Depts ON ComSoft.DeptID = Depts.DeptID "

                strSQL &= "where ComputerSoftware.ComputerID Is null "

                strSQL &= "group by ComSoft.SoftwareID, ComSoft.Description, "

                Select Case cboColumnField.SelectedItem.Value
                    Case ColumnField.Department
                        strSQL &= "ComSoft.DeptID, DeptName "

                    Case ColumnField.Site
                        strSQL &= "ComSoft.SiteID, SiteName "

                    Case ColumnField.Computer
                        strSQL &= "ComSoft.ComputerID, ComputerName "
                End Select

                strSQL &= "ORDER BY RowName"

            Else
                ' The other options return ungrouped titles (GroupID null, RowID = SoftwareID)
                ' followed by groups (RowID = GroupID), combined with UNION ALL and sorted
                ' together.
                strSQL = "SELECT NULL AS GroupID, s.SoftwareID AS RowID, Description AS RowName, "

                Select Case cboColumnField.SelectedItem.Value
                    Case ColumnField.Department
                        ' A missing department or site becomes ColID -1 with the placeholder
                        ' label, so those installations still land in a column.
                        strSQL &= "ISNULL(Computers.DeptID, -1) AS ColID, "
                        strSQL &= "ISNULL(DeptName, N'< 空 >') AS ColName, "

                    Case ColumnField.Site
                        strSQL &= "ISNULL(Computers.SiteID, -1) AS ColID, "
                        strSQL &= "ISNULL(SiteName, N'< 空 >') AS ColName, "

                    Case ColumnField.Computer
                        strSQL &= "Computers.ComputerID AS ColID, "
                        strSQL &= "ComputerName AS ColName, "
                End Select

                ' Counts joined rows that have a computer. A title matched only by the left join
                ' (no installs) still yields a row with a count of 0.
                strSQL &= "SUM(CASE WHEN Computers.ComputerName IS NULL THEN 0 ELSE 1 END) AS ComputerCount "

                strSQL &= "FROM Software s LEFT OUTER JOIN "
                strSQL &= "ComputerSoftware ON s.SoftwareID = ComputerSoftware.SoftwareID LEFT OUTER JOIN "
                strSQL &= "Computers ON ComputerSoftware.ComputerID = Computers.ComputerID LEFT OUTER JOIN "
                strSQL &= "Depts ON Computers.DeptID = Depts.DeptID LEFT OUTER JOIN "
                strSQL &= "Sites ON Computers.SiteID = Sites.SiteID "
                strSQL &= "WHERE s.GroupID IS NULL "

                strFilter = GetFilter()

                If strFilter <> "" Then
                    strSQL &= "AND " & strFilter
                End If

                strSQL &= "GROUP BY s.SoftwareID, Description, "

                Select Case cboColumnField.SelectedItem.Value
                    Case ColumnField.Department
                        strSQL &= "Computers.DeptID, DeptName "

                    Case ColumnField.Site
                        strSQL &= "Computers.SiteID, SiteName "

                    Case ColumnField.Computer
                        strSQL &= "Computers.ComputerID, ComputerName "
                End Select

                strSQL &= "UNION ALL "

                ' Group rows get a trailing marker on their name so they can be told apart from
                ' single titles in the table.
                strSQL &= "SELECT Software.GroupID, Software.GroupID AS RowID, GroupName + ' **' AS RowName, "

                Select Case cboColumnField.SelectedItem.Value
                    Case ColumnField.Department
                        strSQL &= "ISNULL(Computers.DeptID, -1) AS ColID, "
                        strSQL &= "ISNULL(DeptName, N'< 空 >') AS ColName, "

                    Case ColumnField.Site
                        strSQL &= "ISNULL(Computers.SiteID, -1) AS ColID, "
                        strSQL &= "ISNULL(SiteName, N'< 空 >') AS ColName, "

                    Case ColumnField.Computer
                        strSQL &= "Computers.ComputerID AS ColID, "
                        strSQL &= "ComputerName AS ColName, "
                End Select

                ' COUNT(DISTINCT) counts a computer once per group even when several titles of
                ' that group are installed on it.
                strSQL &= "COUNT(DISTINCT ComputerSoftware.ComputerID) AS ComputerCount "

                strSQL &= "FROM Software INNER JOIN "
                strSQL &= "SoftwareGroups s ON Software.GroupID = s.GroupID LEFT OUTER JOIN "
                strSQL &= "ComputerSoftware ON Software.SoftwareID = ComputerSoftware.SoftwareID LEFT OUTER JOIN "
                strSQL &= "Computers ON ComputerSoftware.ComputerID = Computers.ComputerID LEFT OUTER JOIN "
                strSQL &= "Depts ON Computers.DeptID = Depts.DeptID LEFT OUTER JOIN "
                strSQL &= "Sites ON Computers.SiteID = Sites.SiteID "

                strFilter = GetFilter(True)

                If strFilter <> "" Then
                    strSQL &= "WHERE " & strFilter
                End If

                strSQL &= "GROUP BY Software.GroupID, Software.GroupID, GroupName, "

                Select Case cboColumnField.SelectedItem.Value
                    Case ColumnField.Department
                        strSQL &= "Computers.DeptID, DeptName "

                    Case ColumnField.Site
                        strSQL &= "Computers.SiteID, SiteName "

                    Case ColumnField.Computer
                        strSQL &= "Computers.ComputerID, ComputerName "
                End Select

                strSQL &= "ORDER BY RowName"
            End If

            objDs = objHelp.GetDataSet(strSQL)

        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            lblErrorMsg.Text &= "<br>" & ex.StackTrace.Replace(vbCrLf, "<br>") & "<br>"
            divError.Visible = True

        End Try

        Return objDs
    End Function

    ''' <summary>
    ''' Builds an AND-joined condition from the report option, department, site and name box, each
    ''' clause in parentheses with a trailing space. For Installed, department 5 and the name a'b,
    ''' the result is "(ComputerSoftware.ComputerID IS NOT NULL) AND (Computers.DeptID = 5) AND
    ''' (Description LIKE N'%a''b%') ". With no clauses it returns Nothing, which callers' &lt;&gt;
    ''' "" checks treat as empty.
    ''' </summary>
    Private Function GetFilter(Optional ByVal IsGroup As Boolean = False) As String
        Dim strFilter As String
        Dim strListFilter As String

        Select Case cboOption.SelectedItem.Value
            Case ReportOption.Installed
                ' Installed and NonAuthorized require an installation row. Licensed does not, so
                ' approved titles with no installs still produce rows in the report.
                strListFilter = "(ComputerSoftware.ComputerID IS NOT NULL) "

            Case ReportOption.NonAuthorized
                strListFilter = "(ComputerSoftware.ComputerID IS NOT NULL) AND "
                strListFilter &= "(s.Approved = 0) "

            Case ReportOption.Licensed
                strListFilter = "(s.Approved = 1) "

        End Select

        If cboDepts.SelectedIndex > 0 Then
            ' In VB a Nothing string equals "", so the first clause added gets no leading AND.
            If strListFilter <> "" Then
                strListFilter &= "AND "
            End If
            ' CInt turns the selected value into a number before it is placed in the SQL.
            strListFilter &= "(Computers.DeptID = " & CInt(cboDepts.SelectedItem.Value) & ") "

        End If

        If cboSites.SelectedIndex > 0 Then
            If strListFilter <> "" Then
                strListFilter &= "AND "
            End If
            strListFilter &= "(Computers.SiteID = " & CInt(cboSites.SelectedItem.Value) & ") "

        End If

        strFilter = txtName.Text.Trim
        If strFilter <> "" Then
            If strListFilter <> "" Then
                strListFilter &= "AND "
            End If

            If IsGroup Then
                ' Single quotes in the search text are doubled so they stay inside the SQL string
                ' literal.
                strListFilter &= "(GroupName LIKE N'%" & txtName.Text.Trim.Replace("'", "''") & "%') "
            Else
                strListFilter &= "(Description LIKE N'%" & txtName.Text.Trim.Replace("'", "''") & "%') "
            End If

        End If

        If strListFilter <> "" Then
            Return strListFilter
        End If
    End Function

    ''' <summary>
    ''' Runs only on first load. It sets fixed widths and ties the option dropdown to the
    ''' client-side checkFilter script.
    ''' </summary>
    Private Sub InitAttributes()
        cboOption.Attributes.Add("style", "width:220")
        cboDepts.Attributes.Add("style", "width:220")
        cboSites.Attributes.Add("style", "width:220")
        txtName.Attributes.Add("style", "width:220")

        cboOption.Attributes.Add("onchange", "checkFilter();")
    End Sub

    ''' <summary>
    ''' On postback no binding happens here. The change handlers, which run after Load, rebuild the
    ''' table, and the dropdowns keep their items from the earlier request.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        objHelp = New Helper

        If Not Page.IsPostBack Then
            InitAttributes()

            BindDepts()
            BindSites()

            BindResult()
        End If
    End Sub

    Private Sub txtName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtName.TextChanged
        lblErrorMsg.Text = ""
        divError.Visible = False

        BindResult()
    End Sub

End Class

End Namespace
