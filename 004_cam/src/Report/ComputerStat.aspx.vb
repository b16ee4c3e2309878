' Renders a cross-tab report that counts computers. Each table row is one value of the chosen row
' field, and each column is one entry of the chosen column field's filter list. On the first
' request Page_Load fills the filter dropdowns from lookup tables and then calls BindResult; every
' later filter change clears the error area and calls BindResult again. BindResult checks that the
' two fields differ and gets grouped counts from GetData, which appends GetFilter's WHERE clause.
' It then writes the header, body and footer rows into tblResult, in that order, and body and
' total cells link to a javascript openComputer call whose query string names the cell's row
' value, column value and remaining filters.
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace Report
Public Class ComputerStat
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "
    ' Web Form Designer Generated Code
    ' ================================
    ' Buitin components and control variable declaration.
    ' --------------------------------------------------------------------------------

    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' These four filter lists also supply the report's column headers when their field is chosen
    ''' as the column field, so their item text must match the ColName values that GetData produces.
    ''' </summary>
    Protected WithEvents cboDepts As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboSites As System.Web.UI.WebControls.DropDownList
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cboMachineType As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' cboRowFields and cboColumnField hold the numeric RowField and ColumnField values that
    ''' GetData, BindResultHeader and BindResultContent switch on.
    ''' </summary>
    Protected WithEvents cboRowFields As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboColumnField As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboLastScan As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lnkExport As System.Web.UI.WebControls.HyperLink
    Protected WithEvents cboStatus As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Rows are added at run time. Row 0 is the header built by BindResultHeader, and later code
    ''' reads it back by position.
    ''' </summary>
    Protected WithEvents tblResult As System.Web.UI.HtmlControls.HtmlTable

    ' --------------------------------------------------------------------------------
    ' End of builtin components and control variable declaration.

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region " Enumeration and constantans. "
    ' Enumeration and constantans.
    ' --------------------------------------------------------------------------------

    ' Enumeration for column field.
    Private Enum ColumnField As Integer
        ''' <summary>
        ''' Department, Site and Status use the same numbers 1, 2 and 3 as in RowField, so
        ''' BindResult can compare the two dropdown values directly to reject the same field on both
        ''' axes. MachineType uses 4, which RowField leaves unused.
        ''' </summary>
        Department = 1
        Site = 2
        MachineType = 4
        Status = 3
    End Enum

    ' Enumeration for row field.
    Private Enum RowField As Integer
        Department = 1
        Site = 2
        Status = 3

        ''' <summary>
        ''' Values from 5 up exist only as row fields; they group on a computer's own text columns
        ''' instead of on a lookup ID.
        ''' </summary>
        Model = 5
        OS = 6
        RAM = 7
        Language = 8
        CPU = 9
    End Enum

    ' Enumeration for Last Scan Days
    Private Enum LastScanDays As Integer
        ''' <summary>
        ''' All adds no last-scan filter, and Never selects computers with no scan log entry. Values
        ''' 1 to 4 map to the day windows computed in GetFilter.
        ''' </summary>
        All = 0
        Days0To7 = 1
        Days8To14 = 2
        Days15To30 = 3
        Over30 = 4
        Never = 5
    End Enum

    ' --------------------------------------------------------------------------------
    ' End of enumeration and constantans.
#End Region

#Region " Page load and initial methods. "
    ' Page load and initial methods.
    ' --------------------------------------------------------------------------------

    Private objHelp As Helper

    ' Bind department list.
    Private Sub BindDepts()
        Try
            ' Build SQL.
            Dim strSQL As String
            strSQL = "SELECT DeptID, DeptName FROM Depts "
            ' The ID 0 entry is the no-filter choice. GetFilter and BindResultHeader treat list
            ' index 0 as that entry, so the sorted list is expected to put it first.
            strSQL &= "UNION SELECT 0 AS DeptID, N'< 全部 >' AS DeptName "
            ' The ID -1 entry stands for computers with no department. GetFilter turns it into IS
            ' NULL, and GetData yields -1 with the same text through ISNULL, so the header cell
            ' text matches ColName for that group.
            strSQL &= "UNION SELECT -1 AS DeptID, N'< 空 >' AS DeptName "
            strSQL &= "ORDER BY DeptName"

            ' Bind data to dropdown list.
            cboDepts.DataSource = objHelp.GetDataSet(strSQL)
            cboDepts.DataBind()
        Catch ex As Exception
            ' Errors are appended rather than assigned, so failures from several bind calls in one
            ' Page_Load all show together.
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ' Bind machine type list.
    Private Sub BindMachineTypes()
        Try
            ' Build SQL.
            Dim strSQL As String
            ' Machine types get no -1 entry because GetData joins MachineTypes with an inner join,
            ' so no counted computer has a null type.
            strSQL = "SELECT TypeID, TypeName FROM MachineTypes "
            strSQL &= "UNION SELECT 0 AS TypeID, N'< 全部 >' AS TypeName "
            strSQL &= "ORDER BY TypeName"

            ' Bind data to dropdown list.
            cboMachineType.DataSource = objHelp.GetDataSet(strSQL)
            cboMachineType.DataBind()
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ' Bind site list.
    Private Sub BindSites()
        Try
            ' Build SQL.
            Dim strSQL As String
            strSQL = "SELECT SiteID, SiteName FROM Sites "
            strSQL &= "UNION SELECT 0 AS SiteID, N'< 全部 >' AS SiteName "
            ' The -1 entry pairs with ISNULL(Computers.SiteID, -1) in GetData, just as for
            ' departments.
            strSQL &= "UNION SELECT -1 AS SiteID, N'< 空 >' AS SiteName "
            strSQL &= "ORDER BY SiteName"

            ' Bind data to dropdown list.
            cboSites.DataSource = objHelp.GetDataSet(strSQL)
            cboSites.DataBind()
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ' Bind status list.
    Private Sub BindStatus()
        Try
            ' Build SQL.
            Dim strSQL As String
            ' Statuses, like machine types, are inner-joined in GetData and so have no empty
            ' entry.
            strSQL = "SELECT StatusID, Status FROM ComputerStatuses "
            strSQL &= "UNION SELECT 0 AS StatusID, N'< 全部 >' AS Status "
            strSQL &= "ORDER BY Status"

            ' Bind data to dropdown list.
            cboStatus.DataSource = objHelp.GetDataSet(strSQL)
            cboStatus.DataBind()
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ' --------------------------------------------------------------------------------
    ' End of page load and initial methods.
#End Region

#Region " Control events handler. "
    ' Control events handler.
    ' --------------------------------------------------------------------------------

    ' Main program entry point.
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Initial helper object.
        objHelp = New Helper()

        ' objHelp is created above on every request because postback handlers reach GetData
        ' through BindResult. The lists are filled only on the first request and keep their items
        ' through view state on postbacks. They must be bound before BindResult, because the
        ' header reads their items and the filter reads their selections.
        If Not Page.IsPostBack Then
            ' Initial filter object.
            InitAttributes()

            ' Initial dropdown list data.
            BindDepts()
            BindSites()
            BindMachineTypes()
            BindStatus()

            ' Bind result.
            BindResult()

        End If
    End Sub

    ' --------------------------------------------------------------------------------
    ' Filter control selected default event handler.
    ' --------------------------------------------------------------------------------

    ' Department selected index changed event handler.
    Private Sub cboDepts_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDepts.SelectedIndexChanged
        ' The label is cleared first because BindResult and GetData append to it; without this,
        ' messages from earlier postbacks would pile up.
        lblErrorMsg.Text = ""
        divError.Visible = False
        Me.BindResult()
    End Sub

    ' Machine type selected index changed event handler.
    Private Sub cboMachineType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboMachineType.SelectedIndexChanged
        lblErrorMsg.Text = ""
        divError.Visible = False
        Me.BindResult()
    End Sub

    ' Row field selected index changed event handler.
    Private Sub cboRowFields_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboRowFields.SelectedIndexChanged
        lblErrorMsg.Text = ""
        divError.Visible = False
        ' Changing either axis reruns BindResult, which rejects equal row and column fields before
        ' any query runs.
        Me.BindResult()
    End Sub

    ' Column field selected index changed event handler.
    Private Sub cboColumnField_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboColumnField.SelectedIndexChanged
        lblErrorMsg.Text = ""
        divError.Visible = False
        Me.BindResult()
    End Sub

    ' Site selected index changed event handler.
    Private Sub cboSites_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSites.SelectedIndexChanged
        lblErrorMsg.Text = ""
        divError.Visible = False
        Me.BindResult()
    End Sub

    ' Status selected index changed event handler.
    Private Sub cboStatus_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboStatus.SelectedIndexChanged
        lblErrorMsg.Text = ""
        divError.Visible = False
        Me.BindResult()
    End Sub

    ' Last scan days selected index changed event handler.
    Private Sub cboLastScan_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboLastScan.SelectedIndexChanged
        lblErrorMsg.Text = ""
        divError.Visible = False
        Me.BindResult()
    End Sub

    ' --------------------------------------------------------------------------------
    ' End of filter control selected default event handler.
#End Region

#Region " Generate filter method. "
    ' Generate filter method.
    ' --------------------------------------------------------------------------------

    ' Generate result filter.
    Private Function GetFilter() As String
        ' filter object.
        Dim strAllFilter As String
        ' strFilter starts as Nothing, and VB string comparison treats Nothing as empty. So the
        ' first clause added skips the leading AND, and a Nothing result adds nothing when
        ' concatenated into GetData's SQL.
        Dim strFilter As String

        ' Column filter.
        If cboMachineType.SelectedIndex > 0 Then strFilter = "(Computers.TypeID = " & CLng(cboMachineType.SelectedItem.Value) & ") "

        ' Dept filter.
        If cboDepts.SelectedIndex > 0 Then
            If strFilter <> "" Then strFilter &= "AND "
            ' A negative value is the -1 entry, meaning computers with no department. Any other
            ' value passes through CLng before going into the SQL text.
            If CDbl(cboDepts.SelectedItem.Value) < 0 Then strFilter &= "(Computers.DeptID IS NULL) " Else strFilter &= "(Computers.DeptID = " & CLng(cboDepts.SelectedItem.Value) & ") "
        End If

        ' Site filter
        If cboSites.SelectedIndex > 0 Then
            If strFilter <> "" Then strFilter &= "AND "
            If CDbl(cboSites.SelectedItem.Value) < 0 Then strFilter &= "(Computers.SiteID IS NULL) " Else strFilter &= "(Computers.SiteID = " & CLng(cboSites.SelectedItem.Value) & ") "
        End If

        ' Status filter
        If cboStatus.SelectedIndex > 0 Then
            If strFilter <> "" Then strFilter &= "AND "
            ' There is no null case here because status is inner-joined in GetData.
            strFilter &= "(Computers.StatusID = " & CLng(cboStatus.SelectedItem.Value) & ") "
        End If

        ' Last scan filter.
        If cboLastScan.SelectedIndex > 0 Then
            ' Both dates stay unused in the Never branch.
            Dim ToDate, FromDate As Date
            If strFilter <> "" Then strFilter &= "AND "

            ' Never excludes every computer that has any 'Computer Scan' log row. The other
            ' choices instead test each computer's latest such log time.
            If CDbl(cboLastScan.SelectedItem.Value) = LastScanDays.Never Then
                strFilter &= "(ComputerName NOT IN ("
                strFilter &= "SELECT ComputerName FROM ScanLog "
                strFilter &= "WHERE Status = 'Computer Scan' "
                strFilter &= ")) "
            Else

                ' The windows are contiguous and never overlap. 0 to 7 runs from today-7 through
                ' today, which is eight calendar days; 8 to 14 runs from today-14 to today-8; 15
                ' to 30 runs from today-30 to today-15; Over30 runs from a fixed early date to
                ' today-31.
                Select Case cboLastScan.SelectedItem.Value
                    Case LastScanDays.Days0To7
                        FromDate = Date.Today.AddDays(-7)
                        ToDate = Date.Today
                    Case LastScanDays.Days8To14
                        FromDate = Date.Today.AddDays(-14)
                        ToDate = Date.Today.AddDays(-8)
                    Case LastScanDays.Days15To30
                        FromDate = Date.Today.AddDays(-30)
                        ToDate = Date.Today.AddDays(-15)
                    Case LastScanDays.Over30
                        ' Over30 needs a lower bound for BETWEEN, so it uses this fixed early
                        ' date.
                        FromDate = Convert.ToDateTime("2000-01-01")
                        ToDate = Date.Today.AddDays(-31)
                End Select

                strFilter &= "(ComputerName IN ("
                strFilter &= "SELECT ComputerName FROM ScanLog "
                strFilter &= "WHERE Status = 'Computer Scan' "
                ' MAX(LogTime) classifies each computer by its most recent scan only. A computer
                ' scanned yesterday and also 20 days ago therefore falls only under 0 to 7.
                strFilter &= "GROUP BY ComputerName HAVING MAX(LogTime) BETWEEN "
                ' FromDate is written without a time, which is midnight, and ToDate ends at
                ' 23:59:59, so both end days are included whole. For Days8To14 the window runs
                ' from the start of today-14 to the end of today-8.
                strFilter &= "'" & FromDate.ToString("yyyy-MM-dd") & "' AND '" & ToDate.ToString("yyyy-MM-dd 23:59:59") & "'"
                strFilter &= ")) "
            End If
        End If

        ' WHERE is added only when at least one clause exists; with no filters the function
        ' returns Nothing.
        If strFilter <> "" Then strAllFilter = "WHERE " & strFilter
        Return strAllFilter

    End Function

    ' --------------------------------------------------------------------------------
    ' End of generate filter event method.
#End Region

#Region " Load page data method. "
    ' Load page data method.
    ' --------------------------------------------------------------------------------

    ' Initial all combobox attributes.
    Private Sub InitAttributes()
        ' Only the five filter lists get a fixed width; the two axis lists keep their markup
        ' styling.
        cboMachineType.Attributes.Add("style", "width:220")
        cboDepts.Attributes.Add("style", "width:220")
        cboSites.Attributes.Add("style", "width:220")
        cboStatus.Attributes.Add("style", "width:220")
        cboLastScan.Attributes.Add("style", "width:220")
    End Sub

    ' Bind result data into table.
    Private Sub BindResult()
        Try

            ' The check compares raw dropdown values, which works because shared axes carry equal
            ' numbers in both enums. The thrown message reaches the label through the Catch below.
            If cboColumnField.SelectedItem.Value = cboRowFields.SelectedItem.Value Then Throw New Exception("Row field and column field must different.")

            ' Get data.
            Dim ds As DataSet = GetData()
            ' The header is built before the empty check, so an empty result still shows column
            ' titles. BindResultContent reads this header as row 0 to size its totals and to
            ' locate columns.
            BindResultHeader()
            If ds.Tables(0).Rows.Count = 0 Then
                ' This message is assigned, not appended, so it replaces any earlier text.
                lblErrorMsg.Text = "There is no data in the report. Please reset report filter and try again."
                divError.Visible = True
            Else
                ' Bind result into table.
                BindResultContent(ds)
            End If
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ' Encode a value for a query string passed through a javascript: link in an attribute.
    Private Function EncodeLinkValue(ByVal value As Object) As String
        ' UrlEncode leaves the apostrophe as is, so it becomes %27 to stop it from closing the
        ' single-quoted href. Every % is then escaped again as %25, because the browser
        ' percent-decodes a javascript: URL once before running it. For example, O'Neil becomes
        ' O%27Neil, then O%2527Neil, and openComputer receives O%27Neil. The apostrophe
        ' replacement must come first so that its % is escaped too.
        Dim strValue As String = System.Web.HttpUtility.UrlEncode(Convert.ToString(value)).Replace("'", "%27")
        Return strValue.Replace("%", "%25")
    End Function

    ''' <summary>
    ''' Walks the DataSet rows, which GetData orders by RowName, and starts a new table row each
    ''' time RowName changes, so all counts for one row value must be adjacent. A new table row gets
    ''' a name cell plus one cell per header column, and later DataRows with the same row value fill
    ''' in their matching cell. A row is finished with its total cell when the next row value
    ''' begins, or after the loop ends.
    ''' </summary>
    Private Sub BindResultContent(ByVal ds As DataSet)
        Dim strDestination As String
        Dim dr As DataRow
        Dim col, colCount As Integer
        Dim strRowID As String
        '用来保存每列最底下的total
        Dim arrColTotal(tblResult.Rows(0).Cells.Count - 1) As Integer
        Dim strTitleID As String
        Dim strColumnName As String
        Dim t As HtmlTableCell
        Dim row As HtmlTableRow
        Dim strHeader As HtmlTableRow

        Dim strLinkQuery As String
        Dim strLinkHot As String

        '给strHeader赋值为第0行
        strHeader = tblResult.Rows(0)

        strTitleID = ""
        ' Body cells are placed by matching header cell text against this column, so header text
        ' and ColName must be identical, including the empty placeholder.
        strColumnName = "ColName"

        ' strLinkQuery collects the active filters to append to every link. It skips a filter
        ' whose field is the row or column axis, since the cell's own parameter already carries
        ' that value. The no-filter entry is detected here by value 0, not by index as in
        ' GetFilter.
        If CDbl(cboDepts.SelectedValue) <> 0 Then
            If CDbl(cboRowFields.SelectedValue) <> RowField.Department And CDbl(cboColumnField.SelectedValue) <> ColumnField.Department Then strLinkQuery = "&DeptID=" & cboDepts.SelectedValue
        End If

        If CDbl(cboSites.SelectedValue) <> 0 Then
            If CDbl(cboRowFields.SelectedValue) <> RowField.Site And CDbl(cboColumnField.SelectedValue) <> ColumnField.Site Then strLinkQuery &= "&SiteID=" & cboSites.SelectedValue
        End If

        If CDbl(cboMachineType.SelectedValue) <> 0 Then
            ' Machine type is checked only against the column axis because RowField has no machine
            ' type.
            If CDbl(cboColumnField.SelectedValue) <> ColumnField.MachineType Then strLinkQuery &= "&TypeID=" & cboMachineType.SelectedValue
        End If

        If CDbl(cboStatus.SelectedValue) <> 0 Then
            If CDbl(cboRowFields.SelectedValue) <> RowField.Status And CDbl(cboColumnField.SelectedValue) <> ColumnField.Status Then strLinkQuery &= "&StatusID=" & cboStatus.SelectedValue
        End If

        ' LastScan is passed on whenever it is set, since it can never be an axis.
        If CDbl(cboLastScan.SelectedValue) <> LastScanDays.All Then
            strLinkQuery &= "&LastScan=" & cboLastScan.SelectedValue
        End If

        '循环datatable里面的每一行
        For Each dr In ds.Tables(0).Rows
            '判断第一个字段是什么
            Select Case cboRowFields.SelectedItem.Value
                Case RowField.CPU
                    ' strDestination is rebuilt for each DataRow: first the row parameter from
                    ' RowID, then the column parameter below from ColID. A text row's missing
                    ' value travels as the literal 'null' that GetData assigns.
                    strDestination = "?CPU=" & EncodeLinkValue(dr("RowID"))
                Case RowField.Department
                    strDestination = "?DeptID=" & EncodeLinkValue(dr("RowID"))
                Case RowField.Language
                    strDestination = "?Language=" & EncodeLinkValue(dr("RowID"))
                Case RowField.Model
                    strDestination = "?Model=" & EncodeLinkValue(dr("RowID"))
                Case RowField.OS
                    strDestination = "?OS=" & EncodeLinkValue(dr("RowID"))
                Case RowField.RAM
                    strDestination = "?RAM=" & EncodeLinkValue(dr("RowID"))
                Case RowField.Site
                    strDestination = "?SiteID=" & EncodeLinkValue(dr("RowID"))
                Case RowField.Status
                    strDestination = "?StatusID=" & EncodeLinkValue(dr("RowID"))
            End Select

            ' At most one branch applies per DataRow. For example, row Site with RowID 2 and
            ' column Status with ColID 3 give ?SiteID=2&StatusID=3.
            Select Case cboColumnField.SelectedItem.Value
                Case ColumnField.Department
                    strDestination &= "&DeptID=" & EncodeLinkValue(dr("ColID"))
                Case ColumnField.MachineType
                    strDestination &= "&TypeID=" & EncodeLinkValue(dr("ColID"))
                Case ColumnField.Site
                    strDestination &= "&SiteID=" & EncodeLinkValue(dr("ColID"))
                Case ColumnField.Status
                    strDestination &= "&StatusID=" & EncodeLinkValue(dr("ColID"))
            End Select

            '比较TitleID
            If dr("RowName") <> strTitleID Then
                '第二行开始 判断上一行是否为空
                If Not row Is Nothing Then
                    t = New HtmlTableCell
                    ' This closes the previous table row. strLinkHot still holds that row's link,
                    ' and strLinkQuery is inserted before the closing quote and parenthesis; for
                    ' example, openComputer("?DeptID=3") becomes
                    ' openComputer("?DeptID=3&SiteID=2").
                    t.InnerHtml = "<a href='" & strLinkHot.Replace(Chr(34) & ")", strLinkQuery & Chr(34) & ")") & "'><strong>" & colCount & "</strong></a>"
                    t.Align = "center"
                    t.BgColor = "whitesmoke"
                    row.Cells.Add(t)
                    tblResult.Rows.Add(row)

                    ' Each row total also adds into the grand-total slot, the last index of the
                    ' array.
                    arrColTotal(arrColTotal.GetUpperBound(0)) += colCount

                End If
                '新的一行开始
                colCount = 0
                '记录strRowID
                strRowID = dr("RowID")
                ' The new row starts with the name cell. strTitleID stores RowName, so rows are
                ' grouped by display text, not by RowID.
                row = New HtmlTableRow
                row.BgColor = "white"
                t = New HtmlTableCell
                t.InnerText = dr("RowName")
                t.NoWrap = True
                row.Cells.Add(t)
                strTitleID = dr("RowName")
                '头开始循环
                For col = 1 To strHeader.Cells.Count - 2
                    '创建新的cell
                    t = New HtmlTableCell
                    ' The loop skips header cell 0 (name) and the last cell (total). Every column
                    ' gets a cell, so later DataRows of this row value can address it by index.
                    t.Align = "center"
                    '判断任一URL中的任一名称是否和header中的名称一致
                    If strHeader.Cells(col).InnerText = dr(strColumnName) Then
                        '将URL放到Cell中
                        strDestination = "javascript:openComputer(" & Chr(34) & strDestination & strLinkQuery & Chr(34) & ")"
                        ' Only the matching column gets the openComputer link, built from this
                        ' DataRow's row and column parameters plus strLinkQuery.
                        t.InnerHtml = "<a href='" & strDestination & "'>" & dr("ComputerCount") & "</a>"
                        ' Assignment is enough here because colCount was just reset to zero.
                        colCount = dr("ComputerCount")
                        arrColTotal(col) += dr("ComputerCount")
                    Else
                        ' Unmatched columns hold a non-breaking space until a later DataRow of the
                        ' same row value fills them.
                        t.InnerHtml = "&nbsp;"
                    End If
                    row.Cells.Add(t)

                Next
            Else
                '同一行Cell开始循环
                For col = 1 To strHeader.Cells.Count - 2
                    ' This reuses the cell created when the row began, so the column index lines
                    ' up with the header.
                    t = row.Cells(col)
                    t.Align = "center"
                    If strHeader.Cells(col).InnerText = dr(strColumnName) Then
                        '将URL放到Cell中
                        strDestination = "javascript:openComputer(" & Chr(34) & strDestination & strLinkQuery & Chr(34) & ")"
                        t.InnerHtml = "<a href='" & strDestination & "'>" & dr("ComputerCount") & "</a>"
                        ' Counts accumulate into both the running row total and the column total.
                        colCount += dr("ComputerCount")
                        arrColTotal(col) += dr("ComputerCount")
                    End If
                Next
            End If
            '生成URL
            Select Case cboRowFields.SelectedItem.Value
                ' strLinkHot is refreshed after every DataRow, so when the next row value starts
                ' or the loop ends it holds the row-only link for the row being closed. The total
                ' cell therefore adds strLinkQuery but no column parameter.
                Case RowField.CPU
                    strLinkHot = "javascript:openComputer(" & Chr(34) & "?CPU=" & EncodeLinkValue(dr("RowID")) & Chr(34) & ")"
                Case RowField.Department
                    strLinkHot = "javascript:openComputer(" & Chr(34) & "?DeptID=" & EncodeLinkValue(dr("RowID")) & Chr(34) & ")"
                Case RowField.Language
                    strLinkHot = "javascript:openComputer(" & Chr(34) & "?Language=" & EncodeLinkValue(dr("RowID")) & Chr(34) & ")"
                Case RowField.Model
                    strLinkHot = "javascript:openComputer(" & Chr(34) & "?Model=" & EncodeLinkValue(dr("RowID")) & Chr(34) & ")"
                Case RowField.OS
                    strLinkHot = "javascript:openComputer(" & Chr(34) & "?OS=" & EncodeLinkValue(dr("RowID")) & Chr(34) & ")"
                Case RowField.RAM
                    strLinkHot = "javascript:openComputer(" & Chr(34) & "?RAM=" & EncodeLinkValue(dr("RowID")) & Chr(34) & ")"
                Case RowField.Site
                    strLinkHot = "javascript:openComputer(" & Chr(34) & "?SiteID=" & EncodeLinkValue(dr("RowID")) & Chr(34) & ")"
                Case RowField.Status
                    strLinkHot = "javascript:openComputer(" & Chr(34) & "?StatusID=" & EncodeLinkValue(dr("RowID")) & Chr(34) & ")"
            End Select

        Next
        '最后一行
        If Not row Is Nothing Then
            ' The last row is closed here, because no later change of RowName triggers the close
            ' inside the loop.
            t = New HtmlTableCell
            t.InnerHtml = "<a href='" & strLinkHot.Replace(Chr(34) & ")", strLinkQuery & Chr(34) & ")") & "'><strong>" & colCount & "</strong></a>"
            t.Align = "center"
            t.BgColor = "whitesmoke"
            row.Cells.Add(t)
            tblResult.Rows.Add(row)

            arrColTotal(arrColTotal.GetUpperBound(0)) += colCount
        End If

        ' Bind result footer.
        BindResultFooter(arrColTotal)
    End Sub

    ' Bind result footer into table.
    Private Sub BindResultFooter(ByVal ColTotal() As Integer)
        Dim dataRow As HtmlTableRow
        Dim header As HtmlTableRow

        ' Get result header.
        header = tblResult.Rows(0)

        ' Create new data row.
        dataRow = New HtmlTableRow
        dataRow.BgColor = "gainsboro"

        ' Add result footer title.
        Dim dataCell As New HtmlTableCell
        ' The footer's first cell sits under the name column, where arrColTotal(0) is never used.
        dataCell.InnerHtml = "<strong>总数</strong>"
        dataRow.Cells.Add(dataCell)

        ' Add column totals.
        For intColumn As Integer = 1 To ColTotal.GetUpperBound(0)
            ' The loop runs from 1 through the last index, writing the N column totals and then
            ' the grand total, so the footer lines up under header cells 1 through N+1.
            dataCell = New HtmlTableCell()
            dataCell.InnerHtml = "<strong>" & ColTotal(intColumn) & "</strong>"
            dataCell.Align = "center"
            dataRow.Cells.Add(dataCell)
        Next

        ' Insert data row.
        tblResult.Rows.Add(dataRow)
    End Sub

    ' Bind result header into table.
    Private Sub BindResultHeader()
        ' The column axis reuses the matching filter dropdown's item list. Columns follow that
        ' list's order and include the -1 entry for departments and sites.
        Dim dataRow As New HtmlTableRow
        Dim dataCell As HtmlTableCell
        Dim cboColumn As DropDownList
        Dim intColumn As Integer

        ' Select header field from dropdown list.
        Select Case cboColumnField.SelectedItem.Value
            Case ColumnField.Department
                cboColumn = cboDepts
            Case ColumnField.MachineType
                cboColumn = cboMachineType
            Case ColumnField.Site
                cboColumn = cboSites
            Case ColumnField.Status
                cboColumn = cboStatus
        End Select

        ' Insert list item title into table header.
        Dim item As ListItem
        dataCell = New HtmlTableCell()
        dataCell.InnerText = "名称"
        dataCell.Attributes.Add("class", "header")
        dataRow.Cells.Add(dataCell)

        '列开始循环
        For intColumn = 1 To cboColumn.Items.Count - 1
            ' The loop starts at item 1 to skip the no-filter entry. Every entry becomes a column
            ' whether or not any computer falls in it, and even when that same list is used as a
            ' filter.
            item = cboColumn.Items(intColumn)

            ' Add result header.
            dataCell = New HtmlTableCell()
            dataCell.InnerText = item.Text
            dataCell.Align = "center"
            dataCell.NoWrap = True
            dataCell.Attributes.Add("class", "header")
            dataRow.Cells.Add(dataCell)
        Next

        ' Add result footer.
        dataCell = New HtmlTableCell()
        ' The total header makes the header one cell wider than the data columns, which
        ' BindResultContent relies on when it stops one short.
        dataCell.InnerText = "总数"
        dataCell.Attributes.Add("class", "header")
        dataCell.Align = "center"
        dataRow.Cells.Add(dataCell)

        ' Insert data row.
        dataRow.BgColor = "indianred"
        ' BindResultContent and BindResultFooter read tblResult.Rows(0) as this row.
        tblResult.Rows.Add(dataRow)
    End Sub

    ' Get data from database.
    Private Function GetData() As DataSet
        ' Declaration object.
        Dim dsoData As DataSet
        ' Builds one grouped query where each result row is a (row value, column value) pair with
        ' its COUNT(*). The row and column expressions must appear identically in SELECT and GROUP
        ' BY, so a change to one Select Case must be mirrored in its twin below. ORDER BY RowName
        ' keeps each row value's DataRows adjacent for BindResultContent.
        Dim strSQL As String

        Try
            ' Generate SQL command.
            strSQL = "SELECT "

            ' Generate row field.
            Select Case cboRowFields.SelectedItem.Value
                Case RowField.Department
                    ' Null department IDs become -1 and null names become the placeholder text,
                    ' matching the -1 list entry and its header cell.
                    strSQL &= "ISNULL(Computers.DeptID, -1) AS RowID, "
                    strSQL &= "ISNULL(Depts.DeptName, N'< 空 >') AS RowName, "
                Case RowField.Site
                    strSQL &= "ISNULL(Computers.SiteID, -1) AS RowID, "
                    strSQL &= "ISNULL(SiteName, N'< 空 >') AS RowName, "
                Case RowField.CPU
                    ' Text row fields use the literal 'null' as RowID for missing values, and that
                    ' literal is what ends up in the openComputer link.
                    strSQL &= "ISNULL(CPUs.CPU, 'null') AS RowID, "
                    strSQL &= "CASE WHEN CPUs.CPU IS NULL THEN N'< 空 >' ELSE CPUs.CPU END AS RowName, "
                Case RowField.Model
                    ' Make + ' ' is NULL when Make is NULL, so a missing make drops out: no make
                    ' with model X1 gives X1. When both are missing the result is an empty string,
                    ' which NULLIF turns into NULL and then 'null'.
                    strSQL &= "ISNULL(NULLIF(ISNULL(Make + ' ', '') + ISNULL(Model, ''), ''), 'null') AS RowID, "
                    strSQL &= "ISNULL(NULLIF(ISNULL(Make + ' ', '') + ISNULL(Model, ''), ''), N'< 空 >') AS RowName,"
                Case RowField.OS
                    ' RTRIM followed by NULLIF puts blank and all-space values in the same group
                    ' as NULL.
                    strSQL &= "ISNULL(NULLIF(RTRIM(OS), ''), 'null') AS RowID, "
                    strSQL &= "ISNULL(NULLIF(RTRIM(OS), ''), N'< 空 >') AS RowName, "
                Case RowField.RAM
                    strSQL &= "ISNULL(NULLIF(RTRIM(Memory), ''), 'null') AS RowID, "
                    strSQL &= "ISNULL(NULLIF(RTRIM(Memory), ''), N'< 空 >') AS RowName,"
                Case RowField.Language
                    strSQL &= "ISNULL(NULLIF(RTRIM(Language), ''), 'null') AS RowID, "
                    strSQL &= "ISNULL(NULLIF(RTRIM(Language), ''), N'< 空 >') AS RowName,"
                Case RowField.Status
                    ' Status comes through an inner join, so it has no null case.
                    strSQL &= "Computers.StatusID AS RowID, "
                    strSQL &= "Status AS RowName,"
            End Select

            ' Generate column field.
            Select Case cboColumnField.SelectedItem.Value
                Case ColumnField.Department
                    strSQL &= "ISNULL(Computers.DeptID, -1) AS ColID, ISNULL(DeptName, N'< 空 >') AS ColName, "
                Case ColumnField.Site
                    strSQL &= "ISNULL(Computers.SiteID, -1) AS ColID, ISNULL(SiteName, N'< 空 >') AS ColName, "
                Case ColumnField.MachineType
                    strSQL &= "Computers.TypeID AS ColID, TypeName AS ColName, "
                Case ColumnField.Status
                    strSQL &= "Computers.StatusID AS ColID, Status AS ColName, "
            End Select

            ' Generate computer count statement.
            strSQL &= "COUNT(*) AS ComputerCount "

            ' Generate from table statement.
            strSQL &= "FROM Computers INNER JOIN "
            ' The inner joins leave out computers without a matching status or machine type row,
            ' while the left joins keep computers lacking a department, site or CPU.
            strSQL &= "ComputerStatuses ON Computers.StatusID = ComputerStatuses.StatusID INNER JOIN "
            strSQL &= "MachineTypes ON Computers.TypeID = MachineTypes.TypeID LEFT OUTER JOIN "
            strSQL &= "Depts ON Computers.DeptID = Depts.DeptID LEFT OUTER JOIN "
            strSQL &= "Sites ON Computers.SiteID = Sites.SiteID LEFT OUTER JOIN ("
            ' The derived table keeps one CPU description per computer (the MIN), so a computer
            ' with several CPU rows is counted once.
            strSQL &= "SELECT ComputerID, MIN(Description) AS CPU FROM CPUs GROUP BY ComputerID"
            strSQL &= ") AS CPUs ON Computers.ComputerID = CPUs.ComputerID "

            ' Generate filter.
            strSQL &= GetFilter()

            ' Generate group by statement.
            strSQL &= "GROUP BY "

            ' Generate row field.
            Select Case cboRowFields.SelectedItem.Value
                Case RowField.Department
                    strSQL &= "ISNULL(Computers.DeptID, -1), "
                    strSQL &= "ISNULL(Depts.DeptName, N'< 空 >'), "
                Case RowField.Site
                    strSQL &= "ISNULL(Computers.SiteID, -1), "
                    strSQL &= "ISNULL(SiteName, N'< 空 >'), "
                Case RowField.CPU
                    strSQL &= "ISNULL(CPUs.CPU, 'null'), "
                    strSQL &= "CASE WHEN CPUs.CPU IS NULL THEN N'< 空 >' ELSE CPUs.CPU END, "
                Case RowField.Model
                    strSQL &= "ISNULL(NULLIF(ISNULL(Make + ' ', '') + ISNULL(Model, ''), ''), 'null'), "
                    strSQL &= "ISNULL(NULLIF(ISNULL(Make + ' ', '') + ISNULL(Model, ''), ''), N'< 空 >'), "
                Case RowField.OS
                    strSQL &= "ISNULL(NULLIF(RTRIM(OS), ''), 'null'), "
                    strSQL &= "ISNULL(NULLIF(RTRIM(OS), ''), N'< 空 >'), "
                Case RowField.RAM
                    strSQL &= "ISNULL(NULLIF(RTRIM(Memory), ''), 'null'), "
                    strSQL &= "ISNULL(NULLIF(RTRIM(Memory), ''), N'< 空 >'),"
                Case RowField.Language
                    strSQL &= "ISNULL(NULLIF(RTRIM(Language), ''), 'null'), "
                    strSQL &= "ISNULL(NULLIF(RTRIM(Language), ''), N'< 空 >'),"
                Case RowField.Status
                    strSQL &= "Computers.StatusID, Status, "
            End Select

            ' Generate column field.
            Select Case cboColumnField.SelectedItem.Value
                Case ColumnField.Department
                    strSQL &= "ISNULL(Computers.DeptID, -1), ISNULL(DeptName, N'< 空 >') "
                Case ColumnField.Site
                    strSQL &= "ISNULL(Computers.SiteID, -1), ISNULL(SiteName, N'< 空 >') "
                Case ColumnField.MachineType
                    strSQL &= "Computers.TypeID, TypeName "
                Case ColumnField.Status
                    strSQL &= "Computers.StatusID, Status "
            End Select

            ' Generate order by statement.
            strSQL &= "ORDER BY RowName "

            ' Get data source data.
            dsoData = objHelp.GetDataSet(strSQL)
        Catch ex As Exception
            ' On failure dsoData stays Nothing and is returned. The message and the stack trace,
            ' with its line breaks turned into <br>, are appended to the label.
            lblErrorMsg.Text &= ex.Message & "<br>" & ex.StackTrace.Replace(ControlChars.CrLf, "<br>")
            divError.Visible = True
        End Try

        ' Return value.
        Return dsoData
    End Function

    ' --------------------------------------------------------------------------------
    ' End of load page data method.
#End Region

End Class
End Namespace
