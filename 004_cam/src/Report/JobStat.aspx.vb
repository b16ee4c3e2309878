' Renders a cross-tab of job counts: one dropdown chooses the field for rows, another the field
' for columns, and further dropdowns and two date boxes filter the jobs. The first load, every
' dropdown change and the submit click call BindResult. It runs GetData (grouped counts, using
' GetFilter's WHERE clause), then GetHeaderDataset (the column headings), and draws header, body
' and totals into tblResult in that order. BindResultContent places each count under the heading
' whose text equals its ColName and links it to openJob with the row, column and filter values.
' Errors are appended to lblErrorMsg and shown through divError rather than raised.
Namespace Report
Public Class JobStat
    Inherits System.Web.UI.Page

#Region " WEB Form Designer Generated Code "
    ''' <summary>
    ''' Every query method here passes its SQL string to this object's GetDataSet and binds or reads
    ''' the DataSet it returns. Page_Load creates a new instance on each request, before any control
    ''' event handler runs.
    ''' </summary>
    Private objHelp As Helper

    ''' <summary>
    ''' Codes for the column axis. Fields that can also be a row axis (SI, problem category and
    ''' subcategory, severity, priority, status) carry the same number as in RowField, so BindResult
    ''' can reject equal row and column choices by comparing the two dropdown values. Period (0) and
    ''' the solution fields (21, 22) exist only as columns.
    ''' </summary>
    Private Enum ColumnField
        Period = 0
        SI = 1
        Severity = 13
        Priority = 14
        [Status] = 15
        ProblemCat = 11
        ProblemSubCat = 12
        SolutionCat = 21
        SolutionSubCat = 22
    End Enum

    ''' <summary>
    ''' Codes for the row axis, compared against cboRowFields' selected value in GetData and
    ''' BindResultContent. SI (1) and 11 to 15 coincide with ColumnField; 2 to 10 are row-only
    ''' hardware, user and location fields.
    ''' </summary>
    Private Enum RowField
        [SI] = 1
        [Model] = 2
        [BIOS] = 3
        [RAM] = 4
        [MachineType] = 5
        [User] = 6
        [Department] = 7
        [Site] = 8
        [OS] = 9
        [ComputerName] = 10
        [ProblemCat] = 11
        [ProblemSubCat] = 12
        [Severity] = 13
        [Priority] = 14
        [Status] = 15
    End Enum

    ''' <summary>
    ''' Collects error text. Most Catch blocks append with &amp;=, so several failures in one
    ''' request all appear, and each event handler clears it before rebuilding.
    ''' </summary>
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Made visible whenever lblErrorMsg receives a message, and hidden again by each event handler
    ''' before BindResult runs.
    ''' </summary>
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cboRowFields As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboColumnField As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lnkExport As System.Web.UI.WebControls.HyperLink
    Protected WithEvents cboStatus As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboSeverity As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboProblem As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboSI As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cmdSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents lnkCalendarFrom As System.Web.UI.WebControls.HyperLink
    ''' <summary>
    ''' txtFrom and txtTo hold the date range. When only one of them parses as a date, GetFilter and
    ''' GetHeaderDataset copy it into the other, so the user sees the adjusted range after the
    ''' postback.
    ''' </summary>
    Protected WithEvents txtFrom As System.Web.UI.WebControls.TextBox
    Protected WithEvents lnkCalendarTo As System.Web.UI.WebControls.HyperLink
    Protected WithEvents txtTo As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboPriority As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Receives the header row, one row per row-field value and a totals row, in that order.
    ''' BindResultContent and BindResultFooter read row 0 as the header to size and align their
    ''' cells.
    ''' </summary>
    Protected WithEvents tblResult As System.Web.UI.HtmlControls.HtmlTable

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Fills the problem filter from ProblemSubCats plus a synthetic entry with value 0 meaning all
    ''' problems. GetFilter and BindResultContent treat that entry as no filter.
    ''' </summary>
    Private Sub BindProblems()
        '============================================================================================
        ' Name:             BindProblems()
        ' Inputs:           None
        ' Returns:          None
        ' Assumptions:      objHelp is valid
        ' Effects:          Binds the cboProblem dropdown list
        '============================================================================================

        Try
            ' Build SQL string
            Dim strSQL As String
            strSQL = "SELECT SubCatID, SubCatName FROM ProblemSubCats "
            ' UNION adds the 0 entry to the list. ORDER BY applies to the combined result, so
            ' where the entry lands depends on how its text sorts against the real names.
            strSQL &= "UNION SELECT 0, N'< 全部 >' "
            strSQL &= "ORDER BY SubCatName"

            ' Populate control
            cboProblem.DataSource = objHelp.GetDataSet(strSQL)
            cboProblem.DataBind()

        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the report. It rejects equal row and column fields, fetches the counts and the
    ''' headings, and always draws the header before checking whether any data row exists. That
    ''' order matters because BindResultContent sizes its totals array from the header row that
    ''' BindResultHeader adds. Any exception, including the one raised here for equal fields, ends
    ''' up in the error area together with its stack trace.
    ''' </summary>
    Private Sub BindResult()
        '============================================================================================
        ' Name:             BindResult()
        ' Inputs:           None
        ' Returns:          None
        ' Assumptions:      None
        ' Effects:          Populates result list according to data in table
        '============================================================================================

        Try

            ' Equal codes mean the same field was chosen for both axes. That case is turned into
            ' an exception so the shared Catch below reports it.
            If cboColumnField.SelectedItem.Value <> cboRowFields.SelectedItem.Value Then

                ' GetData runs first, and its GetFilter call may rewrite txtFrom and txtTo;
                ' GetHeaderDataset then reads the adjusted text. If GetData caught a failure it
                ' returns Nothing, the ds.Tables access below raises, and the Catch here reports
                ' that as a further message.
                Dim ds As DataSet = GetData()
                Dim dsHead As DataSet = GetHeaderDataset()

                BindResultHeader(dsHead)
                ' With no matching jobs, only the header row remains in tblResult and no footer is
                ' added.
                If ds.Tables(0).Rows.Count = 0 Then
                    lblErrorMsg.Text = "There is no data in the report. Please reset report filter and try again."
                    divError.Visible = True
                Else
                    BindResultContent(ds, dsHead)
                End If
            Else
                ' The message says that row and column cannot be the same, and it is displayed
                ' through the Catch below.
                Throw New Exception("列及欄不可以相同")
            End If

        Catch ex As Exception
            ' Unlike the dropdown binders, this handler also shows the stack trace, turning each
            ' CR/LF pair into <br> so every frame gets its own line in the HTML label.
            lblErrorMsg.Text &= ex.Message & "<br>" & ex.StackTrace.Replace(vbCrLf, "<br>")
            divError.Visible = True
        End Try

    End Sub

    ''' <summary>
    ''' Expects tblResult row 0 to be the header from BindResultHeader, and ds sorted by RowName and RowID
    ''' with RowID, RowName, ColID, ColName and JobCount columns.
    ''' </summary>
    Private Sub BindResultContent(ByVal ds As DataSet, ByVal dsHead As DataSet)
        '============================================================================================
        ' Name:             BindResultContent()
        ' Inputs:           Results data set
        '                   Header data set
        ' Returns:          None
        ' Assumptions:      None
        ' Effects:          Populates result list according to data in results dataset
        '============================================================================================

        '變量聲明
        Dim dr As DataRow
        Dim intColCursor As Integer
        Dim strRowID As String
        Dim intJobCount As Integer
        ' Names the data column whose text is compared with each header cell's InnerText to decide
        ' which column a count belongs in.
        Dim strColumnFieldID As String = "ColName"
        ' Sized from the header row's cell count. For N headings the header has N+2 cells, so the
        ' indexes run 0 to N+1: index 0 (the label column) stays unused, 1 to N hold column totals
        ' and the upper bound holds the grand total. With 3 headings there are 5 cells, indexes 0
        ' to 4, and the grand total sits in index 4.
        Dim intColTotal(tblResult.Rows(0).Cells.Count - 1) As Integer
        ' Holds the filter part shared by every link, each piece starting with & because it
        ' follows the ?Field= part built from the row. A filter is skipped when its field is
        ' already the row or column axis, since the link carries that axis value itself.
        Dim strFilterValues As String
        Dim tr As System.Web.UI.HtmlControls.HtmlTableRow
        Dim tr0 As System.Web.UI.HtmlControls.HtmlTableRow = tblResult.Rows(0)
        Dim td As System.Web.UI.HtmlControls.HtmlTableCell
        Dim URL As String
        Dim strRowURL As String
        ' Together with strRowID, identifies the row-field group whose table row is being built. A
        ' change in either value starts a new table row.
        Dim strPrevRowName As String = ""

        '傳到JobView中Filter的條件
        If CDbl(cboSeverity.SelectedValue) > 0 Then
            ' The literals 13, 14, 12, 1 and 15 below are the Severity, Priority, ProblemSubCat,
            ' SI and Status codes that RowField and ColumnField share.
            If CDbl(cboRowFields.SelectedValue) <> 13 And CDbl(cboColumnField.SelectedValue) <> 13 Then
                ' This first piece uses =, and later pieces use &=. That still works when
                ' strFilterValues is Nothing, because VB treats Nothing as an empty string in
                ' concatenation.
                strFilterValues = "&Severity=" & cboSeverity.SelectedValue
            End If
        End If

        If CDbl(cboPriority.SelectedValue) > 0 Then
            If CDbl(cboRowFields.SelectedValue) <> 14 And CDbl(cboColumnField.SelectedValue) <> 14 Then
                strFilterValues &= "&Priority=" & cboPriority.SelectedValue
            End If
        End If

        If CDbl(cboProblem.SelectedValue) > 0 Then
            If CDbl(cboRowFields.SelectedValue) <> 12 And CDbl(cboColumnField.SelectedValue) <> 12 Then
                strFilterValues &= "&Problem=" & cboProblem.SelectedValue
            End If
        End If

        If CDbl(cboSI.SelectedValue) > 0 Then
            If CDbl(cboRowFields.SelectedValue) <> 1 And CDbl(cboColumnField.SelectedValue) <> 1 Then
                strFilterValues &= "&SI=" & cboSI.SelectedValue
            End If
        End If

        If CDbl(cboStatus.SelectedValue) > 0 Then
            If CDbl(cboRowFields.SelectedValue) <> 15 And CDbl(cboColumnField.SelectedValue) <> 15 Then
                strFilterValues &= "&StatusID=" & cboStatus.SelectedValue
            End If
        ElseIf CDbl(cboRowFields.SelectedValue) <> 15 And CDbl(cboColumnField.SelectedValue) <> 15 Then
            ' Unless status is an axis, status is always sent. With the 0 entry selected, the link
            ' carries StatusID=0; the 999 entry is passed through as 999.
            strFilterValues &= "&StatusID=0"
        End If

        ' Dates are added only when they parse. By now GetFilter has filled an empty side from the
        ' other, so both normally appear together.
        If IsDate(txtFrom.Text) Then
            strFilterValues &= "&DateFrom=" & EncodeQueryValue(txtFrom.Text)
        End If
        If IsDate(txtTo.Text) Then
            strFilterValues &= "&DateTo=" & EncodeQueryValue(txtTo.Text)
        End If


        ' Walks the result rows in the RowName, RowID order set by GetData, so every data row for
        ' one row-field value arrives consecutively and shares one table row. For each data row it
        ' builds the cell link, decides whether a new table row starts, fills the matching column
        ' cell and finally sets the link for the row total.
        With ds.Tables(0)
            '循環Result DS中的行
            For Each dr In .Rows
                '取得該行的欄位Row
                Select Case cboRowFields.SelectedValue
                    ' Starts the cell link with the row-field value as the first query parameter.
                    ' RowID is used rather than RowName, so for nullable text fields a missing
                    ' value is sent as the literal 'null' that GetData substitutes.
                    Case RowField.BIOS : URL = "?BIOS=" & EncodeQueryValue(dr.Item("RowID"))
                    Case RowField.ComputerName : URL = "?ComputerName=" & EncodeQueryValue(dr.Item("RowID"))
                    Case RowField.Department : URL = "?Department=" & EncodeQueryValue(dr.Item("RowID"))
                    Case RowField.MachineType : URL = "?MachineType=" & EncodeQueryValue(dr.Item("RowID"))
                    Case RowField.Model : URL = "?Model=" & EncodeQueryValue(dr.Item("RowID"))
                    Case RowField.OS : URL = "?OS=" & EncodeQueryValue(dr.Item("RowID"))
                    Case RowField.Priority : URL = "?Priority=" & EncodeQueryValue(dr.Item("RowID"))
                    Case RowField.ProblemCat : URL = "?ProblemCat=" & EncodeQueryValue(dr.Item("RowID"))
                    Case RowField.ProblemSubCat : URL = "?Problem=" & EncodeQueryValue(dr.Item("RowID"))
                    Case RowField.RAM : URL = "?Memory=" & EncodeQueryValue(dr.Item("RowID"))
                    Case RowField.Severity : URL = "?Severity=" & EncodeQueryValue(dr.Item("RowID"))
                    Case RowField.SI : URL = "?SI=" & EncodeQueryValue(dr.Item("RowID"))
                    Case RowField.Site : URL = "?Site=" & EncodeQueryValue(dr.Item("RowID"))
                    Case RowField.User : URL = "?UserName=" & EncodeQueryValue(dr.Item("RowID"))
                End Select

                '取得該行的欄Col
                Select Case cboColumnField.SelectedValue
                    ' Appends the column value taken from ColID. For Period this is the yyyy-mm
                    ' text, and for solution columns it is -1 when a job has no solution.
                    Case ColumnField.Period : URL &= "&Period=" & EncodeQueryValue(dr.Item("ColID"))
                    Case ColumnField.Priority : URL &= "&Priority=" & EncodeQueryValue(dr.Item("ColID"))
                    Case ColumnField.ProblemSubCat : URL &= "&Problem=" & EncodeQueryValue(dr.Item("ColID"))
                    Case ColumnField.ProblemCat : URL &= "&ProblemCat=" & EncodeQueryValue(dr.Item("ColID"))
                    Case ColumnField.Severity : URL &= "&Severity=" & EncodeQueryValue(dr.Item("ColID"))
                    Case ColumnField.SI : URL &= "&SI=" & EncodeQueryValue(dr.Item("ColID"))
                    Case ColumnField.SolutionSubCat : URL &= "&Solution=" & EncodeQueryValue(dr.Item("ColID"))
                    Case ColumnField.SolutionCat : URL &= "&SolutionCat=" & EncodeQueryValue(dr.Item("ColID"))
                    Case ColumnField.Status : URL &= "&StatusID=" & EncodeQueryValue(dr.Item("ColID"))
                End Select

                '判斷該行是否在當前行內
                If tr Is Nothing OrElse Convert.ToString(dr.Item("RowName")) <> strPrevRowName OrElse Convert.ToString(dr.Item("RowID")) <> strRowID Then

                    ' A new table row starts for the first data row and whenever RowName or RowID
                    ' differs from the previous group. Before it is created, the previous group's
                    ' row is closed: its total cell is added, linked with the strRowURL left over
                    ' from that group's last data row, and its total is added to the grand total
                    ' at the array's upper bound.
                    If Not tr Is Nothing Then
                        '加入行總數
                        td = New System.Web.UI.HtmlControls.HtmlTableCell
                        td.InnerHtml = "<a href='" & strRowURL & "'><strong>" & intJobCount & "</strong></a>"
                        td.Align = "center"
                        td.BgColor = "whitesmoke"
                        tr.Cells.Add(td)

                        tblResult.Rows.Add(tr)
                        intColTotal(intColTotal.GetUpperBound(0)) = intColTotal(intColTotal.GetUpperBound(0)) + intJobCount
                    End If
                    ' Reset here, then set (not added to) from the first matching cell below,
                    ' because it holds the running total of the current group only.
                    intJobCount = 0

                    strRowID = Convert.ToString(dr.Item("RowID"))
                    strPrevRowName = Convert.ToString(dr.Item("RowName"))

                    ' Each new row gets a label cell and one cell per heading. Cells without a
                    ' count get &nbsp; so the grid keeps its shape, and later data rows of the
                    ' same group fill these cells in place.
                    tr = New System.Web.UI.HtmlControls.HtmlTableRow
                    tr.BgColor = "white"

                    '加入行頭
                    td = New System.Web.UI.HtmlControls.HtmlTableCell
                    ' InnerText is used, so the row value is HTML-encoded when rendered.
                    td.InnerText = Convert.ToString(dr.Item("RowName"))
                    td.NoWrap = True
                    tr.Cells.Add(td)

                    '循環每一個cell
                    For intColCursor = 1 To tr0.Cells.Count - 2
                        ' The enclosing loop runs from 1 to Count - 2, which skips the header's
                        ' label cell (0) and its total cell (the last one). With 3 headings it
                        ' visits cells 1, 2 and 3.
                        td = New System.Web.UI.HtmlControls.HtmlTableCell

                        td.Align = "center"

                        ' The comparison is on text, so ColName must equal the heading
                        ' GetHeaderDataset produced; for example, priority 3 gives '3' from
                        ' CONVERT(CHAR(1), ...). A data row whose ColName matches no heading is
                        ' neither shown nor counted in any total.
                        If tr0.Cells(intColCursor).InnerText = dr.Item(strColumnFieldID) Then

                            ' Wraps the row and column parameters plus the shared filters in a
                            ' call to openJob, producing a link of the form
                            ' javascript:openJob("?Site=X&Period=Y&StatusID=0").
                            URL = "javascript:openJob(""" & URL & strFilterValues & """)"
                            td.InnerHtml = "<a href='" & URL & "'>" & dr.Item("JobCount") & "</a>"

                            '記錄行內總數和欄總數
                            intJobCount = dr.Item("JobCount")
                            intColTotal(intColCursor) = intColTotal(intColCursor) + dr.Item("JobCount")
                        Else
                            td.InnerHtml = "&nbsp;"
                        End If

                        tr.Cells.Add(td)
                    Next
                Else
                    ' Same group as the previous data row. The existing cells are reused by index,
                    ' and only the cell under the matching heading is overwritten, with its count
                    ' added to the row total and to that column's total.
                    For intColCursor = 1 To tr0.Cells.Count - 2
                        td = tr.Cells(intColCursor)
                        td.Align = "center"

                        If tr0.Cells(intColCursor).InnerText = dr.Item(strColumnFieldID) Then

                            URL = "javascript:openJob(""" & URL & strFilterValues & """)"
                            td.InnerHtml = "<a href='" & URL & "'>" & dr.Item("JobCount") & "</a>"

                            ' Here the count is added rather than assigned, because earlier data
                            ' rows of this group have already contributed. For example, counts 4
                            ' and 6 in two columns give a row total of 10.
                            intJobCount = intJobCount + dr.Item("JobCount")
                            intColTotal(intColCursor) = intColTotal(intColCursor) + dr.Item("JobCount")
                        End If
                    Next
                End If

                ' Computed after the cells so that, when the next iteration starts a new group,
                ' strRowURL still holds the link for the previous group's total cell. It carries
                ' only the row value and the shared filters, so the total opens all of that row's
                ' jobs whatever their column.
                Select Case cboRowFields.SelectedValue
                    Case RowField.BIOS : strRowURL = "javascript:openJob(""?BIOS=" & EncodeQueryValue(dr.Item("RowID")) & strFilterValues & """)"
                    Case RowField.ComputerName : strRowURL = "javascript:openJob(""?ComputerName=" & EncodeQueryValue(dr.Item("RowID")) & strFilterValues & """)"
                    Case RowField.Department : strRowURL = "javascript:openJob(""?Department=" & EncodeQueryValue(dr.Item("RowID")) & strFilterValues & """)"
                    Case RowField.MachineType : strRowURL = "javascript:openJob(""?MachineType=" & EncodeQueryValue(dr.Item("RowID")) & strFilterValues & """)"
                    Case RowField.Model : strRowURL = "javascript:openJob(""?Model=" & EncodeQueryValue(dr.Item("RowID")) & strFilterValues & """)"
                    Case RowField.OS : strRowURL = "javascript:openJob(""?OS=" & EncodeQueryValue(dr.Item("RowID")) & strFilterValues & """)"
                    Case RowField.Priority : strRowURL = "javascript:openJob(""?Priority=" & EncodeQueryValue(dr.Item("RowID")) & strFilterValues & """)"
                    Case RowField.ProblemSubCat : strRowURL = "javascript:openJob(""?Problem=" & EncodeQueryValue(dr.Item("RowID")) & strFilterValues & """)"
                    Case RowField.ProblemCat : strRowURL = "javascript:openJob(""?ProblemCat=" & EncodeQueryValue(dr.Item("RowID")) & strFilterValues & """)"
                    Case RowField.RAM : strRowURL = "javascript:openJob(""?Memory=" & EncodeQueryValue(dr.Item("RowID")) & strFilterValues & """)"
                    Case RowField.Severity : strRowURL = "javascript:openJob(""?Severity=" & EncodeQueryValue(dr.Item("RowID")) & strFilterValues & """)"
                    Case RowField.SI : strRowURL = "javascript:openJob(""?SI=" & EncodeQueryValue(dr.Item("RowID")) & strFilterValues & """)"
                    Case RowField.Site : strRowURL = "javascript:openJob(""?Site=" & EncodeQueryValue(dr.Item("RowID")) & strFilterValues & """)"
                    Case RowField.User : strRowURL = "javascript:openJob(""?UserName=" & EncodeQueryValue(dr.Item("RowID")) & strFilterValues & """)"
                End Select

            Next
        End With

        '加入行總數
        If Not tr Is Nothing Then
            ' Closes the last group, which the loop never reaches through a group change. tr is
            ' still Nothing only when there were no data rows.
            td = New System.Web.UI.HtmlControls.HtmlTableCell
            td.InnerHtml = "<a href='" & strRowURL & "'><strong>" & intJobCount & "</strong></a>"
            td.Align = "center"
            td.BgColor = "whitesmoke"
            tr.Cells.Add(td)

            tblResult.Rows.Add(tr)
            intColTotal(intColTotal.GetUpperBound(0)) = intColTotal(intColTotal.GetUpperBound(0)) + intJobCount
        End If

        ' The footer is added after all data rows so it appears last. It receives the whole totals
        ' array, including the grand-total slot.
        BindResultFooter(intColTotal)

    End Sub

    ''' <summary>
    ''' Converts the value with Convert.ToString (DBNull gives an empty string) and URL-encodes the
    ''' result. A value like 'A B' becomes 'A+B', and an &amp; or = inside the data cannot split the
    ''' query string.
    ''' </summary>
    Private Function EncodeQueryValue(ByVal value As Object) As String
        Return Server.UrlEncode(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Adds the totals row: a label cell, then one cell per index from 1 to the upper bound, which
    ''' is each column total followed by the grand total. Index 0 is skipped so the cells line up
    ''' with the header's label cell.
    ''' </summary>
    Private Sub BindResultFooter(ByVal ColTotal() As Integer)
        '============================================================================================
        ' Name:             BindResultFooter()
        ' Inputs:           Column Total Array
        ' Returns:          None
        ' Assumptions:      None
        ' Effects:          Populates Row total section of result list
        '============================================================================================

        Dim i As Integer
        Dim td As System.Web.UI.HtmlControls.HtmlTableCell
        Dim tr0 As System.Web.UI.HtmlControls.HtmlTableRow = tblResult.Rows(0)
        Dim tr As System.Web.UI.HtmlControls.HtmlTableRow

        tr = New System.Web.UI.HtmlControls.HtmlTableRow
        tr.BgColor = "gainsboro"

        td = New System.Web.UI.HtmlControls.HtmlTableCell
        td.InnerHtml = "<strong>总数</strong>"
        tr.Cells.Add(td)

        ' With 3 headings ColTotal has an upper bound of 4, giving cells for indexes 1 to 4
        ' beneath headings 1 to 3 and the total column.
        For i = 1 To ColTotal.GetUpperBound(0)
            td = New System.Web.UI.HtmlControls.HtmlTableCell
            td.InnerHtml = "<strong>" & CStr(ColTotal(i)) & "</strong>"
            td.Align = "center"
            tr.Cells.Add(td)
        Next

        tblResult.Rows.Add(tr)

    End Sub

    ''' <summary>
    ''' Builds the header row the rest of the rendering depends on: a label cell, one cell per
    ''' header dataset row and a total cell. BindResultContent later compares data against these
    ''' texts and sizes its totals from the cell count.
    ''' </summary>
    Private Sub BindResultHeader(ByVal ds As DataSet)
        '============================================================================================
        ' Name:             BindResultHeader()
        ' Inputs:           DataSet containing header rows
        ' Returns:          None
        ' Assumptions:      None
        ' Effects:          Populates Column Header section of result list
        '============================================================================================

        Dim dr As DataRow
        Dim td As System.Web.UI.HtmlControls.HtmlTableCell
        Dim tr As System.Web.UI.HtmlControls.HtmlTableRow

        tr = New System.Web.UI.HtmlControls.HtmlTableRow

        td = New System.Web.UI.HtmlControls.HtmlTableCell
        td.InnerText = "内容"
        td.Attributes.Add("class", "header")
        tr.Cells.Add(td)

        For Each dr In ds.Tables(0).Rows
            td = New System.Web.UI.HtmlControls.HtmlTableCell
            ' dr(1) is the display column of each header query, such as CatName or the duplicate
            ' Period1, so that column must hold the same text GetData returns as ColName.
            td.InnerText = dr(1)
            td.Align = "center"
            td.Attributes.Add("class", "header")
            tr.Cells.Add(td)
        Next

        td = New System.Web.UI.HtmlControls.HtmlTableCell
        td.InnerText = "总数"
        td.Attributes.Add("class", "header")
        td.Align = "center"
        tr.Cells.Add(td)

        tr.BgColor = "indianred"
        tblResult.Rows.Add(tr)
    End Sub

    ''' <summary>
    ''' Fills the SI filter from the SI table plus a 0 entry meaning all, with the same UNION and
    ''' ORDER BY arrangement and error handling as BindProblems.
    ''' </summary>
    Private Sub BindSI()
        '==========================================================
        'Name:       BindSI()
        'Inputs:     N/A
        'Returns:    N/A
        'Outputs:    N/A
        'Calls:      N/A
        'Assumptions:N/A
        'Effect:     Populates the cboSI dropdown list
        '==========================================================

        Try
            Dim strSQL As String

            'Lookup Details
            strSQL = "SELECT SID, SIName FROM SI "
            strSQL &= "UNION SELECT 0, N'< 全部 >' "
            strSQL &= "ORDER BY SIName"

            'Populate control
            cboSI.DataSource = objHelp.GetDataSet(strSQL)
            cboSI.DataBind()

        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Fills the status filter with every JobStatuses row plus two synthetic entries. 0 means all
    ''' statuses, and 999 is turned by GetFilter into StatusID &gt; 0 instead of an exact match.
    ''' </summary>
    Private Sub BindStatus()
        '============================================================================================
        ' Name:             BindStatus()
        ' Inputs:           None
        ' Returns:          None
        ' Assumptions:      None
        ' Effects:          Binds the cboStatus control according to database
        '============================================================================================


        Try
            Dim strSQL As String

            'Look up details
            strSQL = "SELECT StatusID, Status FROM JobStatuses "
            strSQL &= "UNION SELECT 0, N'< 全部 >' "
            strSQL &= "UNION SELECT 999, N'< 未完成 >' "
            strSQL &= "ORDER BY Status"

            'Populate control
            cboStatus.DataSource = objHelp.GetDataSet(strSQL)
            cboStatus.DataBind()

        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Builds and runs one aggregate query: the row and column expressions chosen by the two
    ''' dropdowns, a COUNT(*) per pair, the fixed joins, optional solution joins, GetFilter's WHERE
    ''' clause, a GROUP BY repeating the same expressions and an ORDER BY that BindResultContent
    ''' relies on for grouping.
    ''' </summary>
    Private Function GetData() As DataSet
        '============================================================================================
        ' Name:             GetData()
        ' Inputs:           None
        ' Returns:          DataSet
        ' Assumptions:      None
        ' Effects:          Retrieves job counts grouped by the selected row and column fields
        '============================================================================================

        Dim dstReturn As DataSet
        Dim strSQL As String

        Try
            'Build selection command
            strSQL = "SELECT "

            ' Every row case emits RowID (the value sent in links) and RowName (the displayed
            ' label). Each expression must reappear in the GROUP BY below.
            Select Case cboRowFields.SelectedItem.Value
                Case RowField.BIOS
                    strSQL &= "ISNULL(Jobs.BiosVersion, 'null') AS RowID, "
                    ' For nullable text fields, RowID turns NULL into the literal 'null', while
                    ' RowName shows the not-set label for NULL and also for values that are empty
                    ' after RTRIM. A NULL and a blank value therefore share a label but keep
                    ' different RowIDs, so BindResultContent gives them separate table rows.
                    strSQL &= "ISNULL(NULLIF(RTRIM(CONVERT(NVARCHAR(255), Jobs.BiosVersion)), N''), N'< 未設定 >') AS RowName, "
                Case RowField.ComputerName
                    strSQL &= "Jobs.ComputerName AS RowID, "
                    strSQL &= "Jobs.ComputerName AS RowName, "
                Case RowField.Department
                    strSQL &= "ISNULL(Jobs.Department, 'null') AS RowID, "
                    strSQL &= "ISNULL(NULLIF(RTRIM(CONVERT(NVARCHAR(255), Jobs.Department)), N''), N'< 未設定 >') AS RowName, "
                Case RowField.MachineType
                    strSQL &= "Jobs.MachineType AS RowID,"
                    strSQL &= "Jobs.MachineType AS RowName,"
                Case RowField.Model
                    strSQL &= "ISNULL(Jobs.Model, 'null') AS RowID, "
                    strSQL &= "ISNULL(NULLIF(RTRIM(CONVERT(NVARCHAR(255), Jobs.Model)), N''), N'< 未設定 >') AS RowName, "
                Case RowField.OS
                    strSQL &= "Jobs.OS AS RowID, "
                    strSQL &= "Jobs.OS AS RowName, "
                Case RowField.Priority
                    strSQL &= "Jobs.Priority AS RowID, "
                    strSQL &= "Jobs.Priority AS RowName, "
                Case RowField.ProblemCat
                    strSQL &= "ProblemSubCats.CatID AS RowID, "
                    strSQL &= "ProblemCats.CatName AS RowName,"
                Case RowField.ProblemSubCat
                    strSQL &= "Jobs.ProblemSubCatID AS RowID, "
                    strSQL &= "ProblemSubCats.SubCatName AS RowName,"
                Case RowField.RAM
                    strSQL &= "Jobs.Memory AS RowID, "
                    strSQL &= "Jobs.Memory AS RowName,"
                Case RowField.SI
                    strSQL &= "Jobs.SID AS RowID, "
                    strSQL &= "SI.SIName AS RowName,"
                Case RowField.Site
                    strSQL &= "ISNULL(Jobs.Site, 'null') AS RowID, "
                    strSQL &= "ISNULL(NULLIF(RTRIM(CONVERT(NVARCHAR(255), Jobs.Site)), N''), N'< 未設定 >') AS RowName, "
                Case RowField.Severity
                    strSQL &= "Jobs.Severity AS RowID, "
                    strSQL &= "Jobs.Severity AS RowName, "
                Case RowField.User
                    strSQL &= "ISNULL(Jobs.UserName, 'null') AS RowID, "
                    strSQL &= "ISNULL(NULLIF(RTRIM(CONVERT(NVARCHAR(255), Jobs.UserName)), N''), N'< 未設定 >') AS RowName, "
            End Select


            ' Each column case emits ColID (sent in links) and ColName. The ColName text must
            ' equal a heading from GetHeaderDataset for its count to appear.
            Select Case cboColumnField.SelectedItem.Value
                Case ColumnField.Period
                    ' Style 120 renders yyyy-mm-dd hh:mi:ss, and VARCHAR(7) keeps the first seven
                    ' characters, so every job is bucketed by its yyyy-mm month.
                    strSQL &= "CONVERT(VARCHAR(7), Jobs.CreateOn, 120) AS ColID, "
                    strSQL &= "CONVERT(VARCHAR(7), Jobs.CreateOn, 120) AS ColName, "
                Case ColumnField.Priority
                    strSQL &= "Jobs.Priority AS ColID, "
                    ' Converted to a single character so the text equals the headings '1' to '5'
                    ' from GetHeaderDataset. Values outside that range have no heading.
                    strSQL &= "CONVERT(CHAR(1), Jobs.Priority) AS ColName, "
                Case ColumnField.ProblemCat
                    strSQL &= "ProblemSubCats.CatID AS ColID, "
                    strSQL &= "ProblemCats.CatName AS ColName, "
                Case ColumnField.ProblemSubCat
                    strSQL &= "Jobs.ProblemSubCatID AS ColID, "
                    strSQL &= "ProblemSubCats.SubCatName AS ColName, "
                Case ColumnField.Severity
                    strSQL &= "Jobs.Severity AS ColID, "
                    strSQL &= "CONVERT(CHAR(1), Jobs.Severity) AS ColName, "
                Case ColumnField.SI
                    strSQL &= "Jobs.SID AS ColID, "
                    strSQL &= "SIName AS ColName, "
                Case ColumnField.SolutionCat
                    ' With the LEFT joins below, jobs that lack a solution get ColID -1 and the
                    ' not-set label, matching the -1 entry GetHeaderDataset adds to the solution
                    ' headings.
                    strSQL &= "ISNULL(SolutionSubCats.CatID, -1) AS ColID, "
                    strSQL &= "ISNULL(NULLIF(RTRIM(CONVERT(NVARCHAR(255), SolutionCats.CatName)), N''), N'< 未設定 >') AS ColName, "
                Case ColumnField.SolutionSubCat
                    strSQL &= "ISNULL(JobSolutions.SubCatID, -1) AS ColID, "
                    strSQL &= "ISNULL(NULLIF(RTRIM(CONVERT(NVARCHAR(255), SolutionSubCats.SubCatName)), N''), N'< 未設定 >') AS ColName, "
                Case ColumnField.Status
                    strSQL &= "Jobs.StatusID AS ColID, "
                    strSQL &= "JobStatuses.Status AS ColName, "
            End Select

            ' Counts joined rows per row/column pair. With solution columns, a job with several
            ' JobSolutions rows contributes once per such row.
            strSQL &= "COUNT(*) AS JobCount "

            ' Inner joins keep only jobs whose status, problem subcategory, problem category and
            ' SI all exist in their lookup tables. These joins are always present because several
            ' row and column expressions read those tables.
            strSQL &= "FROM Jobs INNER JOIN "
            strSQL &= "JobStatuses ON Jobs.StatusID = JobStatuses.StatusID INNER JOIN "
            strSQL &= "ProblemSubCats ON Jobs.ProblemSubCatID = ProblemSubCats.SubCatID INNER JOIN "
            strSQL &= "ProblemCats ON ProblemSubCats.CatID = ProblemCats.CatID INNER JOIN "
            strSQL &= "SI ON Jobs.SID = SI.SID "

            ' Solution tables are joined only for solution columns, using LEFT joins so jobs
            ' without a solution still count.
            Select Case cboColumnField.SelectedValue
                Case ColumnField.SolutionCat, ColumnField.SolutionSubCat
                    strSQL &= "LEFT OUTER JOIN "
                    strSQL &= "JobSolutions ON Jobs.JobID = JobSolutions.JobID LEFT OUTER JOIN "
                    strSQL &= "SolutionSubCats ON JobSolutions.SubCatID = SolutionSubCats.SubCatID LEFT OUTER JOIN "
                    strSQL &= "SolutionCats ON SolutionSubCats.CatID = SolutionCats.CatID "
            End Select

            ' GetFilter also normalises the date boxes. It returns Nothing when no filter applies,
            ' which concatenates as nothing, so GROUP BY then follows the joins directly.
            strSQL &= GetFilter()

            ' The grouping must list the non-aggregate SELECT expressions as written above,
            ' including the ISNULL/NULLIF forms, or SQL Server rejects the query.
            strSQL &= "GROUP BY "


            Select Case cboRowFields.SelectedItem.Value
                Case RowField.BIOS
                    strSQL &= "ISNULL(Jobs.BiosVersion, 'null'), "
                    strSQL &= "ISNULL(NULLIF(RTRIM(CONVERT(NVARCHAR(255), Jobs.BiosVersion)), N''), N'< 未設定 >'), "
                Case RowField.ComputerName
                    strSQL &= "Jobs.ComputerName, "
                    strSQL &= "Jobs.ComputerName, "
                Case RowField.Department
                    strSQL &= "ISNULL(Jobs.Department, 'null'), "
                    strSQL &= "ISNULL(NULLIF(RTRIM(CONVERT(NVARCHAR(255), Jobs.Department)), N''), N'< 未設定 >'), "
                Case RowField.MachineType
                    strSQL &= "Jobs.MachineType, "
                Case RowField.Model
                    strSQL &= "ISNULL(Jobs.Model, 'null'), "
                    strSQL &= "ISNULL(NULLIF(RTRIM(CONVERT(NVARCHAR(255), Jobs.Model)), N''), N'< 未設定 >'), "
                Case RowField.OS
                    strSQL &= "Jobs.OS, "
                Case RowField.ProblemCat
                    strSQL &= "ProblemSubCats.CatID, "
                    strSQL &= "ProblemCats.CatName, "
                Case RowField.ProblemSubCat
                    strSQL &= "Jobs.ProblemSubCatID, "
                    strSQL &= "ProblemSubCats.SubCatName, "
                Case RowField.RAM
                    strSQL &= "Jobs.Memory, "
                Case RowField.SI
                    strSQL &= "Jobs.SID, "
                    strSQL &= "SI.SIName, "
                Case RowField.Site
                    strSQL &= "ISNULL(Jobs.Site, 'null'), "
                    strSQL &= "ISNULL(NULLIF(RTRIM(CONVERT(NVARCHAR(255), Jobs.Site)), N''), N'< 未設定 >'), "
                Case RowField.User
                    strSQL &= "ISNULL(Jobs.UserName, 'null'), "
                    strSQL &= "ISNULL(NULLIF(RTRIM(CONVERT(NVARCHAR(255), Jobs.UserName)), N''), N'< 未設定 >'), "
                Case RowField.Severity
                    strSQL &= "Jobs.Severity, "
                Case RowField.Priority
                    strSQL &= "Jobs.Priority, "
            End Select


            Select Case cboColumnField.SelectedItem.Value
                Case ColumnField.Period
                    strSQL &= "CONVERT(VARCHAR(7), Jobs.CreateOn, 120), "
                    strSQL &= "CONVERT(VARCHAR(7), Jobs.CreateOn, 120) "
                Case ColumnField.Priority
                    strSQL &= "Jobs.Priority, "
                    strSQL &= "CONVERT(CHAR(1), Jobs.Priority) "
                Case ColumnField.ProblemCat
                    strSQL &= "ProblemSubCats.CatID, "
                    strSQL &= "ProblemCats.CatName "
                Case ColumnField.ProblemSubCat
                    strSQL &= "Jobs.ProblemSubCatID, "
                    strSQL &= "ProblemSubCats.SubCatName "
                Case ColumnField.Severity
                    strSQL &= "Jobs.Severity, "
                    strSQL &= "CONVERT(CHAR(1), Jobs.Severity) "
                Case ColumnField.SI
                    strSQL &= "Jobs.SID, "
                    strSQL &= "SIName "
                Case ColumnField.SolutionCat
                    strSQL &= "SolutionSubCats.CatID, "
                    strSQL &= "SolutionCats.CatName "
                Case ColumnField.SolutionSubCat
                    strSQL &= "JobSolutions.SubCatID, "
                    strSQL &= "SolutionSubCats.SubCatName  "
                Case ColumnField.Status
                    strSQL &= "Jobs.StatusID, "
                    strSQL &= "JobStatuses.Status "
            End Select

            ' BindResultContent depends on this order: data rows with the same RowName and RowID
            ' must be consecutive so they fill one table row.
            strSQL &= "ORDER BY RowName, RowID "


            'Retrieve data
            dstReturn = objHelp.GetDataSet(strSQL)

        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message & "<br>" & ex.StackTrace.Replace(vbCrLf, "<br>")
            divError.Visible = True
        End Try

        ' Returns Nothing when an exception was caught above, in which case BindResult fails on
        ' ds.Tables and reports it.
        Return dstReturn
    End Function

    ''' <summary>
    ''' Builds the WHERE clause from the filter dropdowns and the date boxes, joining clauses with
    ''' AND. A dropdown counts as a filter only when an item after the first is selected, and
    ''' numeric values pass through CInt before concatenation. Returns Nothing when no clause
    ''' applies, otherwise 'WHERE ' followed by the clauses.
    ''' </summary>
    Private Function GetFilter() As String
        '============================================================================================
        ' Name:             GetFilter()
        ' Inputs:           None
        ' Returns:          String
        ' Assumptions:      None
        ' Effects:          Composes and returns a where clause based on user selection
        '============================================================================================
        Const cstrAnd As String = "AND "
        Dim strWhere As String
        Dim strFilter As String

        If cboProblem.SelectedIndex > 0 Then
            strFilter = "(Jobs.ProblemSubCatID = " & CInt(cboProblem.SelectedValue) & ") "
        End If
        If cboSI.SelectedIndex > 0 Then
            ' strFilter starts as Nothing, which VB compares as equal to an empty string, so the
            ' first clause gets no leading AND.
            If strFilter <> "" Then strFilter &= cstrAnd
            strFilter &= "(Jobs.SID = " & CInt(cboSI.SelectedValue) & ") "
        End If
        If cboStatus.SelectedIndex > 0 Then
            If strFilter <> "" Then strFilter &= cstrAnd
            ' 999 is the synthetic entry from BindStatus and becomes StatusID > 0 rather than an
            ' equality test.
            If CDbl(cboStatus.SelectedValue) = 999 Then
                strFilter &= "(Jobs.StatusID > 0) "
            Else
                strFilter &= "(Jobs.StatusID = " & CInt(cboStatus.SelectedValue) & ") "
            End If
        End If
        If cboSeverity.SelectedIndex > 0 Then
            If strFilter <> "" Then strFilter &= cstrAnd
            strFilter &= "(Jobs.Severity = " & CInt(cboSeverity.SelectedItem.Value) & ") "
        End If
        If cboPriority.SelectedIndex > 0 Then
            If strFilter <> "" Then strFilter &= cstrAnd
            strFilter &= "(Jobs.Priority = " & CInt(cboPriority.SelectedItem.Value) & ") "
        End If

        ' When either box parses as a date, the other box is overwritten with its text, so a
        ' single date filters that one day. The textboxes keep the change, and GetHeaderDataset
        ' and BindResultContent read it later.
        If IsDate(txtFrom.Text) Or IsDate(txtTo.Text) Then
            Dim dtmTo As DateTime
            Dim dtmFrom As DateTime

            If IsDate(txtFrom.Text) And Not IsDate(txtTo.Text) Then
                txtTo.Text = txtFrom.Text
            ElseIf Not IsDate(txtFrom.Text) And IsDate(txtTo.Text) Then
                txtFrom.Text = txtTo.Text
            End If

            dtmFrom = Convert.ToDateTime(txtFrom.Text)
            dtmTo = Convert.ToDateTime(txtTo.Text)

            ' A reversed range is swapped rather than rejected, so 'from' always comes first in
            ' the BETWEEN.
            If dtmFrom > dtmTo Then
                Dim dtmTemp As Date
                dtmTemp = dtmFrom
                dtmFrom = dtmTo
                dtmTo = dtmTemp
            End If

            If strFilter <> "" Then strFilter &= cstrAnd
            ' Compares the job's yyyy-mm-dd text as a string. The upper bound has ' 23:59:59'
            ' appended, and a ten-character date sorts before the same date followed by more
            ' characters, so jobs on the last day are included: for a range X-05 to X-07, a job on
            ' X-07 gives 'X-07', which is less than 'X-07 23:59:59'.
            strFilter &= "(CONVERT(VARCHAR(10), Jobs.CreateOn, 120) BETWEEN "
            strFilter &= "'" & dtmFrom.ToString("yyyy-MM-dd") & "' AND "
            strFilter &= "'" & dtmTo.ToString("yyyy-MM-dd 23:59:59") & "'"
            strFilter &= ") "
        End If

        ' Without any clause strWhere stays Nothing, and the caller's concatenation adds nothing.
        If strFilter <> "" Then
            strWhere = "WHERE " & strFilter
        End If

        Return strWhere
    End Function

    ''' <summary>
    ''' Returns the headings for the chosen column field, one row each, with the display text in the
    ''' second column. These texts must equal the ColName values from GetData. Failures are appended
    ''' to the message area, and the result then stays Nothing.
    ''' </summary>
    Private Function GetHeaderDataset() As DataSet
        '============================================================================================
        ' Name:             GetHeaderDataset()
        ' Inputs:           None
        ' Returns:          DataSet
        ' Assumptions:      None
        ' Effects:          Returns column values as a dataset
        '============================================================================================

        Dim strSQL As String
        Dim dstHeaderValues As DataSet

        Try
            Select Case cboColumnField.SelectedValue

                ' Period headings are the distinct months of all jobs, restricted only by the date
                ' range. The other filters are not applied here, so a month can appear as a
                ' heading with no counts in the grid.
                Case ColumnField.Period
                    strSQL = "SELECT DISTINCT "
                    strSQL &= "CONVERT(VARCHAR(7), CreateOn, 120) AS Period, "
                    strSQL &= "CONVERT(VARCHAR(7), CreateOn, 120) AS Period1 "
                    strSQL &= "FROM Jobs "
                    ' Repeats GetFilter's date normalisation. Because BindResult calls GetData
                    ' first, the textboxes usually hold both dates already. This range compares
                    ' CreateOn itself, not its text, against an end time of 23:59:59.
                    If IsDate(txtFrom.Text) Or IsDate(txtTo.Text) Then
                        Dim dtmTo As DateTime
                        Dim dtmFrom As DateTime

                        If IsDate(txtFrom.Text) And Not IsDate(txtTo.Text) Then
                            txtTo.Text = txtFrom.Text
                        ElseIf Not IsDate(txtFrom.Text) And IsDate(txtTo.Text) Then
                            txtFrom.Text = txtTo.Text
                        End If

                        dtmFrom = Convert.ToDateTime(txtFrom.Text)
                        dtmTo = Convert.ToDateTime(txtTo.Text)

                        If dtmFrom > dtmTo Then
                            Dim dtmTemp As Date
                            dtmTemp = dtmFrom
                            dtmFrom = dtmTo
                            dtmTo = dtmTemp
                        End If

                        strSQL &= "WHERE (Jobs.CreateOn BETWEEN "
                        strSQL &= "'" & dtmFrom.ToString("yyyy-MM-dd") & "' AND "
                        strSQL &= "'" & dtmTo.ToString("yyyy-MM-dd 23:59:59") & "'"
                        strSQL &= ") "
                    End If

                Case ColumnField.Priority
                    ' Fixed headings 1 to 5, whose text pairs with the ColName that
                    ' CONVERT(CHAR(1), ...) produces in GetData. BindResultHeader does not read
                    ' ColID.
                    strSQL = "SELECT 1 AS ColID, '1' AS ColName UNION "
                    strSQL &= "SELECT 2, '2' UNION "
                    strSQL &= "SELECT 3, '3' UNION "
                    strSQL &= "SELECT 4, '4' UNION "
                    strSQL &= "SELECT 5, '5'"

                Case ColumnField.ProblemCat
                    strSQL = "SELECT CatID, CatName FROM ProblemCats ORDER BY CatName"

                Case ColumnField.ProblemSubCat
                    strSQL = "SELECT SubCatID, SubCatName FROM ProblemSubCats ORDER BY SubCatName"

                Case ColumnField.Severity
                    strSQL = "SELECT 1 AS ColID, '1' AS ColName UNION "
                    strSQL &= "SELECT 2, '2' UNION "
                    strSQL &= "SELECT 3, '3' UNION "
                    strSQL &= "SELECT 4, '4' UNION "
                    strSQL &= "SELECT 5, '5'"

                Case ColumnField.SI
                    strSQL = "SELECT SID, SIName FROM SI ORDER BY SIName"

                Case ColumnField.SolutionCat
                    strSQL = "SELECT CatID, CatName FROM SolutionCats "
                    ' Adds the entry of jobs without a solution (ColID -1 in GetData) to the solution headers.
                    strSQL &= "UNION SELECT -1, N'< 未設定 >' "
                    strSQL &= "ORDER BY CatName"

                Case ColumnField.SolutionSubCat
                    strSQL = "SELECT SubCatID, SubCatName FROM SolutionSubCats "
                    ' The same -1 entry covers subcategories, matching the
                    ' ISNULL(JobSolutions.SubCatID, -1) in GetData.
                    strSQL &= "UNION SELECT -1, N'< 未設定 >' "
                    strSQL &= "ORDER BY SubCatName"

                Case ColumnField.Status
                    ' Status headings list every status. The synthetic 0 and 999 entries of the
                    ' filter dropdown are not among them.
                    strSQL = "SELECT StatusID, Status FROM JobStatuses ORDER BY Status"
            End Select

            dstHeaderValues = objHelp.GetDataSet(strSQL)

        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try

        Return dstHeaderValues
    End Function

    ''' <summary>
    ''' Stretches the filter inputs to the width of their containers. Page_Load calls it only on the
    ''' first request.
    ''' </summary>
    Private Sub InitAttributes()
        '============================================================================================
        ' Name:             InitAttributes()
        ' Inputs:           None
        ' Returns:          None
        ' Assumptions:      None
        ' Effects:          Sets froms controls attributes
        '============================================================================================

        'Setup initial attributes
        txtFrom.Style.Add("width", "100%")
        txtTo.Style.Add("width", "100%")
        cboProblem.Style.Add("width", "100%")
        cboSI.Style.Add("width", "100%")
        cboStatus.Style.Add("width", "100%")
        cboSeverity.Style.Add("width", "100%")
        cboPriority.Style.Add("width", "100%")
    End Sub

    ''' <summary>
    ''' Each axis and filter dropdown clears earlier errors and rebuilds the whole report when its
    ''' selection changes. Clearing must come first because BindResult's helpers append to the
    ''' message.
    ''' </summary>
    Private Sub cboColumnField_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboColumnField.SelectedIndexChanged
        '============================================================================================
        ' Name:         cboColumnField_SelectedIndexChanged
        ' Inputs:       Standard Event Args
        ' Returns:      None
        ' Descrip:      On selection in the ddl, create report
        '============================================================================================
        lblErrorMsg.Text = ""
        divError.Visible = False
        BindResult()
    End Sub

    Private Sub cboPriority_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboPriority.SelectedIndexChanged
        '============================================================================================
        ' Name:         cboPriority_SelectedIndexChanged
        ' Inputs:       Standard Event Args
        ' Returns:      None
        ' Descrip:      On selection in the ddl, create report
        '============================================================================================
        lblErrorMsg.Text = ""
        divError.Visible = False
        BindResult()
    End Sub

    Private Sub cboProblem_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboProblem.SelectedIndexChanged
        '============================================================================================
        ' Name:         cboProblem_SelectedIndexChanged
        ' Inputs:       Standard Event Args
        ' Returns:      None
        ' Descrip:      On selection in the ddl, create report
        '============================================================================================
        lblErrorMsg.Text = ""
        divError.Visible = False
        BindResult()
    End Sub

    Private Sub cboRowFields_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboRowFields.SelectedIndexChanged
        '============================================================================================
        ' Name:         cboRowFields_SelectedIndexChanged
        ' Inputs:       Standard Event Args
        ' Returns:      None
        ' Descrip:      On selection in the ddl, create report
        '============================================================================================
        lblErrorMsg.Text = ""
        divError.Visible = False
        BindResult()
    End Sub

    Private Sub cboSeverity_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSeverity.SelectedIndexChanged
        '============================================================================================
        ' Name:         cboSeverity_SelectedIndexChanged
        ' Inputs:       Standard Event Args
        ' Returns:      None
        ' Descrip:      On selection in the ddl, create report
        '============================================================================================
        lblErrorMsg.Text = ""
        divError.Visible = False
        BindResult()
    End Sub

    Private Sub cboSI_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSI.SelectedIndexChanged
        '============================================================================================
        ' Name:         cboSI_SelectedIndexChanged
        ' Inputs:       Standard Event Args
        ' Returns:      None
        ' Descrip:      On selection in the ddl, create report
        '============================================================================================
        lblErrorMsg.Text = ""
        divError.Visible = False
        BindResult()
    End Sub

    Private Sub cboStatus_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboStatus.SelectedIndexChanged
        '============================================================================================
        ' Name:         cboStatus_SelectedIndexChanged
        ' Inputs:       Standard Event Args
        ' Returns:      None
        ' Descrip:      On selection in the ddl, create report
        '============================================================================================
        lblErrorMsg.Text = ""
        divError.Visible = False
        BindResult()
    End Sub

    ''' <summary>
    ''' Rebuilds the report with the current selections; the date boxes have no change handler here,
    ''' so edits to them take effect through this button.
    ''' </summary>
    Private Sub cmdSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSubmit.Click
        '============================================================================================
        ' Name:         cmdSubmit_Click
        ' Inputs:       Standard Event Args
        ' Returns:      None
        ' Descrip:      On click, recreate report
        '============================================================================================
        lblErrorMsg.Text = ""
        divError.Visible = False
        BindResult()
    End Sub

    ''' <summary>
    ''' Load runs before a postback's control events, so objHelp is ready for the handlers. On the
    ''' first request this styles the inputs, fills the filter lists, sets the range to the current
    ''' month up to today and draws the report; on later requests the event handlers do the
    ''' rebuilding.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '==========================================================
        '   Event: Page_Load (Handles MyBase.Load)
        '   Inputs:     sender - Object that initiated the event
        '               e - Events arguments
        '==========================================================

        objHelp = New Helper

        If Not Page.IsPostBack Then
            InitAttributes()
            BindProblems()
            BindSI()
            BindStatus()

            ' 'M/1/yyyy' uses a literal 1 as the day, giving the first of the current month in
            ' month/day/year form.
            txtFrom.Text = Date.Today.ToString("M/1/yyyy")
            txtTo.Text = Date.Today.ToString("M/d/yyyy")

            ' The dropdowns are bound before this call because BindResult, GetFilter and
            ' BindResultContent read their selected values.
            BindResult()

        End If

    End Sub

End Class
End Namespace
