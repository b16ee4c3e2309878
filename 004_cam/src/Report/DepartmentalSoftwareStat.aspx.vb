' Builds an HTML cross-tab of software license use by department: one row per software title or
' software group, and for each department three columns for allocated licenses, installed copies
' and the remaining balance, followed by department-wide and software-wide summary columns. On the
' first page load, BindResult runs the header, content and footer builders in that order, and all
' of them add rows to the shared tblResult table. The header row built from the Depts table fixes
' the column layout. The content builder later reads that first row back to map each data row's
' department name to its column triple. Database access goes through objHelp, and every failure is
' appended as message plus stack trace to lblErrorMsg and shown by making divError visible.
Namespace Report
Public Class DepartmentalSoftwareStat
    Inherits System.Web.UI.Page

    Protected WithEvents lnkExport As System.Web.UI.WebControls.HyperLink
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents tblResult As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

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
    ''' Created anew in Page_Load before any binding; GetData and GetDeptDS both run their queries
    ''' through it, so neither can run before Page_Load.
    ''' </summary>
    Private objHelp As cam.Helper

    ''' <summary>
    ''' The header must be added before the content because BindResultContent reads the department
    ''' names and column count from tblResult.Rows(0). The header is built even when the query
    ''' returns no rows, so the empty grid appears above the message.
    ''' </summary>
    Private Sub BindResult()
        Try
            ' If the query fails, GetData has already written its error and returns Nothing, so
            ' the Tables access below raises and the Catch appends that second error as well.
            Dim ds As DataSet = GetData()
            BindResultHeader()
            If ds.Tables(0).Rows.Count = 0 Then
                lblErrorMsg.Text = "There is no data in the report. Please reset report filter and try again."
                divError.Visible = True
            Else
                BindResultContent(ds)
            End If
        Catch exp As Exception
            ' Appended rather than assigned so messages written earlier by GetData or GetDeptDS
            ' stay visible; line breaks in the stack trace become <br> for display.
            lblErrorMsg.Text &= exp.Message & "<br>" & exp.StackTrace.Replace(vbCrLf, "<br>")
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Rows arrive ordered by Description then DeptName, so all rows of one software or group are
    ''' consecutive and share one table row. A change of Description first closes the pending row
    ''' with its six summary cells, then opens a new row with the name and three cells per
    ''' department; later rows of the same software only fill the matching department's existing
    ''' cells. Per-department sums go into the Col arrays for the footer.
    ''' </summary>
    Private Sub BindResultContent(ByVal ds As DataSet)
        Dim strURL, strHref As String
        Dim _rowCount As Integer
        Dim ddl As System.Web.UI.WebControls.DropDownList
        Dim strLink, _SoftwareID, _DeptName As String

        Dim _DeptInstalled, _DeptCAL, _SoftwareCAL, _available As Integer
        Dim tc As System.Web.UI.HtmlControls.HtmlTableCell
        Dim tr, tr_header_dept As System.Web.UI.HtmlControls.HtmlTableRow
        Dim strSoftwareName As String = ""
        ' The first header row holds a blank cell, one cell per department and two summary cells,
        ' so with N departments Cells.Count is N + 3.
        tr_header_dept = Me.tblResult.Rows(0)
        _DeptName = "ColName"
        ' Each array has N + 2 slots: index 0 is unused, indices 1 to N follow the department
        ' columns, and the upper bound N + 1 collects the per-software row totals. With 4
        ' departments Count is 7, the upper bound is 5 and the department loops run 1 To 4.
        Dim ColTotal(tr_header_dept.Cells.Count - 2), _
            ColInstalledTotal(tr_header_dept.Cells.Count - 2), _
            ColFree(tr_header_dept.Cells.Count - 2) As Integer

        For Each dr As DataRow In ds.Tables(0).Rows
            ' On the first data row tr is still Nothing, so nothing is closed and only a new row
            ' is opened.
            If dr("Description") <> strSoftwareName Then
                If Not tr Is Nothing Then
                    ' Closes the previous software row; its first three summary cells show the
                    ' sums over its departments of allocated, installed and remaining, with zero
                    ' shown as a blank.
                    tc = New System.Web.UI.HtmlControls.HtmlTableCell
                    tc.Align = "center"
                    tc.InnerHtml = "<strong>" & IIf(_DeptCAL = 0, "&nbsp;", _DeptCAL) & "</strong>"
                    tr.Cells.Add(tc)

                    tc = New System.Web.UI.HtmlControls.HtmlTableCell
                    tc.Align = "center"
                    tc.BgColor = "lemonchiffon"
                    ' Links the installed total to strURL, the read or readByGroup call built with
                    ' the software ID only, unlike the per-department links that also pass the
                    ' department ID.
                    tc.InnerHtml = "<a href='" & strURL & "'><strong>" & IIf(_DeptInstalled = 0, "&nbsp;", _DeptInstalled) & "</strong></a>"
                    tr.Cells.Add(tc)

                    tc = New System.Web.UI.HtmlControls.HtmlTableCell
                    tc.Align = "center"
                    tc.BgColor = "aliceblue"
                    ' The format puts negatives in parentheses, so -3 renders as (3), and the cell
                    ' turns red when more copies are installed than allocated.
                    tc.InnerHtml = "<strong>" & IIf(_available = 0, "&nbsp;", _available.ToString("#,##0;(#,##0)")) & "</strong>"
                    tc.Style.Add("border-right", "solid 2px dimgray")
                    If _available < 0 Then
                        tc.Style.Add("color", "red")
                    End If
                    tr.Cells.Add(tc)

                    tc = New System.Web.UI.HtmlControls.HtmlTableCell
                    tc.Align = "center"
                    ' The software-wide license count, taken from the CAL column when the row was
                    ' opened.
                    tc.InnerHtml = "<strong>" & _SoftwareCAL & "</strong>"
                    tr.Cells.Add(tc)

                    ' Licenses left after all installations: a software CAL of 10 with 6 installed
                    ' across departments shows 4; a negative value is shown red in parentheses.
                    Dim curr_installed As Integer = _SoftwareCAL - _DeptInstalled
                    tc = New System.Web.UI.HtmlControls.HtmlTableCell
                    tc.Align = "center"
                    tc.BgColor = "lemonchiffon"
                    tc.InnerHtml = "<strong>" & IIf(curr_installed = 0, "&nbsp;", curr_installed.ToString("#,##0;(#,##0)")) & "</strong>"
                    If curr_installed < 0 Then
                        tc.Style.Add("color", "red")
                    End If
                    tr.Cells.Add(tc)

                    ' Licenses not yet allocated to any department: CAL 10 with 7 allocated shows
                    ' 3.
                    Dim curr_free As Integer = _SoftwareCAL - _DeptCAL
                    tc = New System.Web.UI.HtmlControls.HtmlTableCell
                    tc.Align = "center"
                    tc.BgColor = "aliceblue"
                    tc.InnerHtml = "<strong>" & IIf(curr_free = 0, "&nbsp;", curr_free.ToString("#,##0;(#,##0)")) & "</strong>"
                    tr.Cells.Add(tc)

                    Me.tblResult.Rows.Add(tr)
                    ' The row totals also go into the last slot of each array, so the footer's
                    ' final triple sums the department summary columns over all software.
                    ColTotal(ColTotal.GetUpperBound(0)) += _DeptCAL
                    ColInstalledTotal(ColInstalledTotal.GetUpperBound(0)) += _DeptInstalled
                    ColFree(ColFree.GetUpperBound(0)) += _available
                End If

                ' New software found.
                ' Clean those variables
                _DeptCAL = 0
                _DeptInstalled = 0
                _available = 0

                _SoftwareID = dr("SoftwareID")
                ' Read once per software from its first row; the query gives every row of the same
                ' ID the same CAL value.
                _SoftwareCAL = dr("CAL")

                tr = New System.Web.UI.HtmlControls.HtmlTableRow
                tr.BgColor = "white"
                ' Description
                tc = New System.Web.UI.HtmlControls.HtmlTableCell
                tc.InnerText = dr("Description")
                tc.Style.Add("border-right", "solid 2px dimgray")
                tc.NoWrap = True
                tr.Cells.Add(tc)
                ' GetData marks group rows by appending ' **' to the group name, so the presence
                ' of ** selects readByGroup links instead of read.
                If tc.InnerText.IndexOf("**") < 0 Then
                    ' strHref is a template whose <id> and <deptid> placeholders are filled per
                    ' department cell; strURL is the finished link for the row's installed total.
                    strHref = "javascript:read(<id>, <deptid>)"
                    strURL = "javascript:read(" & dr("SoftwareID") & ")"
                Else
                    strHref = "javascript:readByGroup(<id>, <deptid>)"
                    strURL = "javascript:readByGroup(" & dr("SoftwareID") & ")"
                End If
                strSoftwareName = dr("Description")
                ' Header cell i holds department i's name; this row's cells for it are appended in
                ' order and end up at indices 3i-2, 3i-1 and 3i after the name cell at 0.
                For _rowCount = 1 To tr_header_dept.Cells.Count - 3
                    ' CAL
                    tc = New System.Web.UI.HtmlControls.HtmlTableCell
                    tc.Align = "center"
                    ' Only the column whose header text equals this row's DeptName gets values; a
                    ' query row with an empty DeptName normally matches no column and leaves every
                    ' department cell blank.
                    If tr_header_dept.Cells(_rowCount).InnerText = dr("DeptName") Then
                        ' Dept CAL
                        If dr("DeptCAL") = 0 Then
                            tc.InnerHtml = "&nbsp;"
                        Else
                            tc.InnerHtml = dr("DeptCAL")
                        End If
                        ' Assigned, not added, because this is the software's first department row
                        ' and the counters were just reset.
                        _DeptCAL = dr("DeptCAL")
                        ColTotal(_rowCount) += dr("DeptCAL")
                    Else
                        tc.InnerHtml = "&nbsp;"
                    End If
                    tr.Cells.Add(tc)
                    ' Dept Installed
                    tc = New System.Web.UI.HtmlControls.HtmlTableCell
                    tc.BgColor = "lemonchiffon"
                    tc.Align = "center"
                    If tr_header_dept.Cells(_rowCount).InnerText = dr("DeptName") Then
                        ' Dept Installed
                        strLink = strHref.Replace("<id>", dr("SoftwareID"))
                        strLink = strLink.Replace("<deptid>", dr("DeptID"))
                        ' A NULL Installed shows as a blank link and counts as 0 in the row and
                        ' column totals.
                        tc.InnerHtml = "<a href='" & strLink & "'>" & IIf(dr.IsNull("Installed"), "&nbsp;", dr("Installed")) & "</a>"
                        _DeptInstalled = IIf(dr.IsNull("Installed"), 0, dr("Installed"))
                        ColInstalledTotal(_rowCount) += IIf(dr.IsNull("Installed"), 0, dr("Installed"))
                    Else
                        tc.InnerHtml = "&nbsp;"
                    End If
                    tr.Cells.Add(tc)
                    ' Free
                    tc = New System.Web.UI.HtmlControls.HtmlTableCell
                    tc.BgColor = "aliceblue"
                    tc.Align = "center"
                    tc.Style.Add("border-right", "solid 2px dimgray")
                    If tr_header_dept.Cells(_rowCount).InnerText = dr("DeptName") Then
                        ' Remaining licenses for this department: 4 allocated and 5 installed give
                        ' -1, shown as (1) in red.
                        Dim diff As Integer = dr("DeptCAL") - IIf(dr.IsNull("Installed"), 0, dr("Installed"))
                        tc.InnerHtml = diff.ToString("#,##0;(#,##0)")
                        If diff < 0 Then
                            tc.Style.Add("color", "red")
                        End If
                        _available = diff
                        ColFree(_rowCount) += diff
                    Else
                        tc.InnerHtml = "&nbsp;"
                    End If
                    tr.Cells.Add(tc)
                Next
            Else
                ' If software is same as last one, put the data to same <TR>
                For _rowCount = 1 To tr_header_dept.Cells.Count - 3
                    ' Reuses the cells created when the row was opened; for department column 2
                    ' these are cells 4, 5 and 6. Only the matching column is overwritten, and its
                    ' values are added to the running row totals.
                    tc = tr.Cells(_rowCount * 3 - 2)
                    tc.Align = "center"
                    If tr_header_dept.Cells(_rowCount).InnerText = dr("DeptName") Then
                        ' Dept CAL
                        If dr("DeptCAL") = 0 Then
                            tc.InnerHtml = "&nbsp;"
                        Else
                            tc.InnerHtml = dr("DeptCAL")
                        End If
                        ' Added, unlike in the opening branch, because a software has one row per
                        ' department. With department A at 4 allocated and 5 installed and B at 3
                        ' and 1, the totals end at 7 allocated, 6 installed and 1 remaining.
                        _DeptCAL += dr("DeptCAL")
                        ColTotal(_rowCount) += dr("DeptCAL")
                    End If

                    tc = tr.Cells(_rowCount * 3 - 1)
                    tc.Align = "center"
                    If tr_header_dept.Cells(_rowCount).InnerText = dr("DeptName") Then
                        ' Dept Installed
                        strLink = strHref.Replace("<id>", dr("SoftwareID"))
                        strLink = strLink.Replace("<deptid>", dr("DeptID"))
                        tc.InnerHtml = "<a href='" & strLink & "'>" & IIf(dr.IsNull("Installed"), "&nbsp;", dr("Installed")) & "</a>"
                        _DeptInstalled += IIf(dr.IsNull("Installed"), 0, dr("Installed"))
                        ColInstalledTotal(_rowCount) += IIf(dr.IsNull("Installed"), 0, dr("Installed"))
                    End If

                    tc = tr.Cells(_rowCount * 3)
                    tc.Align = "center"
                    If tr_header_dept.Cells(_rowCount).InnerText = dr("DeptName") Then
                        Dim diff As Integer = dr("DeptCAL") - IIf(dr.IsNull("Installed"), 0, dr("Installed"))
                        tc.InnerHtml = diff.ToString("#,##0;(#,##0)")
                        If diff < 0 Then
                            tc.Style.Add("color", "red")
                        End If
                        _available += diff
                        ColFree(_rowCount) += diff
                    End If
                Next
            End If
        Next
        ' The last software row is never followed by a changed description, so it is closed here
        ' with the same six summary cells; with no data rows tr stays Nothing and nothing is
        ' added.
        If Not tr Is Nothing Then
            tc = New System.Web.UI.HtmlControls.HtmlTableCell
            tc.Align = "center"
            tc.InnerHtml = "<strong>" & IIf(_DeptCAL = 0, "&nbsp;", _DeptCAL) & "</strong>"
            tr.Cells.Add(tc)

            tc = New System.Web.UI.HtmlControls.HtmlTableCell
            tc.Align = "center"
            tc.BgColor = "lemonchiffon"
            tc.InnerHtml = "<a href='" & strURL & "'><strong>" & IIf(_DeptInstalled = 0, "&nbsp;", _DeptInstalled) & "</strong></a>"
            tr.Cells.Add(tc)

            tc = New System.Web.UI.HtmlControls.HtmlTableCell
            tc.Align = "center"
            tc.BgColor = "aliceblue"
            tc.InnerHtml = "<strong>" & IIf(_available = 0, "&nbsp;", _available.ToString("#,##0;(#,##0)")) & "</strong>"
            If _available < 0 Then
                tc.Style.Add("color", "red")
            End If
            tc.Style.Add("border-right", "solid 2px dimgray")
            tr.Cells.Add(tc)

            tc = New System.Web.UI.HtmlControls.HtmlTableCell
            tc.Align = "center"
            tc.InnerHtml = "<strong>" & _SoftwareCAL & "</strong>"
            tr.Cells.Add(tc)

            Dim curr_installed As Integer = _SoftwareCAL - _DeptInstalled
            tc = New System.Web.UI.HtmlControls.HtmlTableCell
            tc.Align = "center"
            tc.BgColor = "lemonchiffon"
            tc.InnerHtml = "<strong>" & IIf(curr_installed = 0, "&nbsp;", curr_installed.ToString("#,##0;(#,##0)")) & "</strong>"
            If curr_installed < 0 Then
                tc.Style.Add("color", "red")
            End If
            tr.Cells.Add(tc)

            Dim curr_free As Integer = _SoftwareCAL - _DeptCAL
            tc = New System.Web.UI.HtmlControls.HtmlTableCell
            tc.Align = "center"
            tc.InnerHtml = "<strong>" & IIf(curr_free = 0, "&nbsp;", curr_free.ToString("#,##0;(#,##0)")) & "</strong>"
            tc.BgColor = "aliceblue"
            tr.Cells.Add(tc)

            Me.tblResult.Rows.Add(tr)
            ColTotal(ColTotal.GetUpperBound(0)) += _DeptCAL
            ColInstalledTotal(ColInstalledTotal.GetUpperBound(0)) += _DeptInstalled
            ColFree(ColFree.GetUpperBound(0)) += _available
        End If
        ' The footer receives only the allocated and installed sums and derives the remaining
        ' figure from them.
        BindResultFooter(ColTotal, ColInstalledTotal)
    End Sub

    ''' <summary>
    ''' Adds the gray total row: a label cell, then for each index from 1 to the arrays' upper bound
    ''' a triple of allocated, installed and allocated minus installed. Because the last index holds
    ''' the row totals, there is one triple per department plus one under the department summary
    ''' columns. For example, 12 allocated and 15 installed give (3) in red.
    ''' </summary>
    Private Sub BindResultFooter(ByVal ColTotal() As Integer, ByVal ColInstalledTotal() As Integer)
        Dim i As Integer
        Dim tr_header_dept As System.Web.UI.HtmlControls.HtmlTableRow = Me.tblResult.Rows(0)
        Dim tr As New System.Web.UI.HtmlControls.HtmlTableRow
        tr.BgColor = "gainsboro"
        Dim tc As System.Web.UI.HtmlControls.HtmlTableCell

        tc = New System.Web.UI.HtmlControls.HtmlTableCell
        tc.InnerHtml = "<strong>Department Total</strong>"
        tc.Style.Add("border-right", "solid 2px dimgray")
        tr.Cells.Add(tc)

        Dim _available As Integer
        For i = 1 To ColTotal.GetUpperBound(0)
            tc = New System.Web.UI.HtmlControls.HtmlTableCell
            tc.InnerHtml = "<strong>" & IIf(ColTotal(i) = 0, "&nbsp;", ColTotal(i)) & "</strong>"
            tc.Align = "center"
            tr.Cells.Add(tc)
            tc = New System.Web.UI.HtmlControls.HtmlTableCell
            tc.InnerHtml = "<strong>" & IIf(ColInstalledTotal(i) = 0, "&nbsp;", ColInstalledTotal(i)) & "</strong>"
            tc.Align = "center"
            tc.BgColor = "lemonchiffon"
            tr.Cells.Add(tc)
            _available = ColTotal(i) - ColInstalledTotal(i)
            tc = New System.Web.UI.HtmlControls.HtmlTableCell
            tc.InnerHtml = "<strong>" & IIf(_available = 0, "&nbsp;", _available.ToString("#,##0;(#,##0)")) & "</strong>"
            tc.Align = "center"
            tc.BgColor = "aliceblue"
            tc.Style.Add("border-right", "solid 2px dimgray")
            If _available < 0 Then
                tc.Style.Add("color", "red")
            End If
            tr.Cells.Add(tc)
        Next
        Me.tblResult.Rows.Add(tr)
    End Sub

    ''' <summary>
    ''' Adds the header rows from the department list ordered by name. The first row's layout is a
    ''' blank cell, one three-column cell per department and two three-column summary cells.
    ''' BindResultContent uses that layout to size its arrays and to find each department's column
    ''' by its text. The second row labels each triple and the summary columns.
    ''' </summary>
    Private Sub BindResultHeader()
        Dim ds As DataSet = GetDeptDS()
        Dim tc As System.Web.UI.HtmlControls.HtmlTableCell
        Dim tr As New System.Web.UI.HtmlControls.HtmlTableRow
        tc = New System.Web.UI.HtmlControls.HtmlTableCell()
        tc.InnerHtml = "&nbsp;"
        tc.Attributes.Add("class", "header")
        tr.Cells.Add(tc)
        ' Each department's header text is the exact DeptName that data rows are matched against,
        ' so two departments with the same name would both receive the same values.
        For Each dr As DataRow In ds.Tables(0).Rows
            tc = New System.Web.UI.HtmlControls.HtmlTableCell
            tc.InnerText = dr("DeptName")
            tc.Align = "center"
            tc.NoWrap = True
            tc.ColSpan = 3
            tc.Attributes.Add("class", "header")
            tr.Cells.Add(tc)
        Next
        tc = New System.Web.UI.HtmlControls.HtmlTableCell
        ' The two trailing cells head the department summary triple and the software-wide triple;
        ' the Count - 2 and Count - 3 arithmetic in BindResultContent depends on exactly these
        ' two.
        tc.InnerText = "部门总数"
        tc.Attributes.Add("class", "header")
        tc.Align = "center"
        tc.ColSpan = 3
        tr.Cells.Add(tc)

        tc = New System.Web.UI.HtmlControls.HtmlTableCell
        tc.InnerText = "全部总数"
        tc.Attributes.Add("class", "header")
        tc.Align = "center"
        tc.ColSpan = 3
        tr.Cells.Add(tc)
        tr.BgColor = "indianred"
        Me.tblResult.Rows.Add(tr)

        ' Second Header, Dept Name
        tr = New System.Web.UI.HtmlControls.HtmlTableRow

        ' Software Name
        tc = New System.Web.UI.HtmlControls.HtmlTableCell
        tc.InnerHtml = "<strong>软件名称</strong>"
        tc.Style.Add("border-right", "solid 2px dimgray")
        tr.Cells.Add(tc)
        For Each dr As DataRow In ds.Tables(0).Rows
            ' CAL
            tc = New System.Web.UI.HtmlControls.HtmlTableCell
            tc.InnerText = "已分配"
            tc.Align = "center"
            tc.NoWrap = True
            tr.Cells.Add(tc)
            ' Installed
            tc = New System.Web.UI.HtmlControls.HtmlTableCell
            tc.InnerText = "已安装"
            tc.BgColor = "lemonchiffon"
            tc.Align = "center"
            tc.NoWrap = True
            tr.Cells.Add(tc)
            ' Free
            tc = New System.Web.UI.HtmlControls.HtmlTableCell
            tc.InnerText = "可用"
            tc.BgColor = "aliceblue"
            tc.Align = "center"
            tc.NoWrap = True
            tc.Style.Add("border-right", "solid 2px dimgray")
            tr.Cells.Add(tc)
        Next
        ' CAL
        tc = New System.Web.UI.HtmlControls.HtmlTableCell
        tc.InnerText = "已分配"
        tc.Align = "center"
        tc.NoWrap = True
        tr.Cells.Add(tc)
        ' Installed
        tc = New System.Web.UI.HtmlControls.HtmlTableCell
        tc.InnerText = "已安装"
        tc.BgColor = "lemonchiffon"
        tc.Align = "center"
        tc.NoWrap = True
        tr.Cells.Add(tc)
        ' Free
        tc = New System.Web.UI.HtmlControls.HtmlTableCell
        tc.InnerText = "可用"
        tc.BgColor = "aliceblue"
        tc.Align = "center"
        tc.NoWrap = True
        tc.Style.Add("border-right", "solid 2px dimgray")
        tr.Cells.Add(tc)
        Me.tblResult.Rows.Add(tr)

        ' Software CAL
        tc = New System.Web.UI.HtmlControls.HtmlTableCell
        ' These cells head the last three summary cells of each content row: software CAL, CAL
        ' minus installed, and CAL minus allocated.
        tc.InnerText = "许可证数量"
        tc.Align = "center"
        tc.NoWrap = True
        tr.Cells.Add(tc)

        ' Installed
        tc = New System.Web.UI.HtmlControls.HtmlTableCell
        tc.InnerText = "可用"
        tc.BgColor = "lemonchiffon"
        tc.Align = "center"
        tc.NoWrap = True
        tr.Cells.Add(tc)

        ' Free
        tc = New System.Web.UI.HtmlControls.HtmlTableCell
        tc.InnerText = "没分配"
        tc.BgColor = "aliceblue"
        tc.Align = "center"
        tc.NoWrap = True
        tr.Cells.Add(tc)
        Me.tblResult.Rows.Add(tr)
    End Sub

    ''' <summary>
    ''' Returns one row per software title or group and department by combining four queries with
    ''' UNION ALL, ordered by Description then DeptName, the order BindResultContent needs to group
    ''' rows. On error it records the message and returns Nothing.
    ''' </summary>
    Private Function GetData() As DataSet
        Dim ds As DataSet

        Try
            Dim strSQL As String
            ' First part: each ungrouped software with CAL above zero, once per allocation in
            ' DeptCAL, or once with empty DeptName and DeptCAL 0 when it has none. Installed
            ' counts its installations on that department's computers.
            strSQL = "SELECT Software.SoftwareID, Software.Description, Software.CAL, DeptCAL.DeptID, "
            strSQL &= "ISNULL(Depts.DeptName, '') AS DeptName, ISNULL(DeptCAL.CAL, 0) AS DeptCAL, "
            strSQL &= "(Select COUNT(ComputerSoftware.SoftwareID) "
            strSQL &= "FROM ComputerSoftware INNER JOIN "
            strSQL &= "Computers ON ComputerSoftware.ComputerID = Computers.ComputerID "
            strSQL &= "WHERE (ComputerSoftware.SoftwareID = Software.SoftwareID) AND "
            strSQL &= "(Computers.DeptID = DeptCAL.DeptID)"
            strSQL &= ") AS Installed "
            strSQL &= "FROM Software LEFT OUTER JOIN "
            strSQL &= "DeptCAL ON Software.SoftwareID = DeptCAL.SoftwareID LEFT OUTER JOIN "
            strSQL &= "Depts ON DeptCAL.DeptID = Depts.DeptID "
            strSQL &= "WHERE (Software.CAL > 0) AND (Software.GroupID IS NULL) "
            strSQL &= "UNION ALL "
            ' Second part: software groups with CAL above zero that have member software, once per
            ' group allocation. The inner join to Software repeats rows per member, so GROUP BY
            ' collapses them, and Installed counts installations of any member in the department.
            strSQL &= "SELECT SoftwareGroups.GroupID AS SoftwareID, GroupName + ' **' AS Description, "
            strSQL &= "SoftwareGroups.CAL, DeptCAL.DeptID, ISNULL(Depts.DeptName, '') AS DeptName, "
            strSQL &= "ISNULL(DeptCAL.CAL, 0) AS DeptCAL, "
            strSQL &= "(Select COUNT(ComputerSoftware.SoftwareID) "
            strSQL &= "FROM ComputerSoftware INNER JOIN "
            strSQL &= "Computers ON ComputerSoftware.ComputerID = Computers.ComputerID INNER JOIN "
            strSQL &= "Software ON ComputerSoftware.SoftwareID = Software.SoftwareID "
            strSQL &= "WHERE (Software.GroupID = SoftwareGroups.GroupID) AND "
            strSQL &= "(Computers.DeptID = DeptCAL.DeptID)"
            strSQL &= ") AS Installed "
            strSQL &= "FROM Software INNER JOIN "
            strSQL &= "SoftwareGroups ON Software.GroupID = SoftwareGroups.GroupID LEFT OUTER JOIN "
            strSQL &= "DeptSoftwareGroupCal DeptCAL ON SoftwareGroups.GroupID = DeptCAL.GroupID LEFT OUTER JOIN "
            strSQL &= "Depts ON DeptCAL.DeptID = Depts.DeptID "
            strSQL &= "WHERE (SoftwareGroups.CAL > 0) "
            strSQL &= "GROUP BY SoftwareGroups.GroupID, "
            strSQL &= "GroupName + ' **', "
            strSQL &= "SoftwareGroups.CAL, "
            strSQL &= "DeptCAL.DeptID, "
            strSQL &= "Depts.DeptName, "
            strSQL &= "DeptCAL.CAL "
            strSQL &= "UNION ALL "
            ' Third part: departments with installations of a group's members but no allocation
            ' row for that group, reported with DeptCAL 0.
            strSQL &= "SELECT SoftwareGroups.GroupID, SoftwareGroups.GroupName + N' **' AS Description, "
            strSQL &= "SoftwareGroups.CAL, Computers.DeptID, Depts.DeptName, "
            strSQL &= "0 AS DeptCAL, COUNT(ComputerSoftware.ComputerID) AS Installed "
            strSQL &= "FROM SoftwareGroups INNER JOIN "
            strSQL &= "Software ON SoftwareGroups.GroupID = Software.GroupID INNER JOIN "
            strSQL &= "ComputerSoftware ON Software.SoftwareID = ComputerSoftware.SoftwareID INNER JOIN "
            strSQL &= "Computers ON ComputerSoftware.ComputerID = Computers.ComputerID INNER JOIN "
            strSQL &= "Depts ON Computers.DeptID = Depts.DeptID "
            strSQL &= "WHERE (Computers.DeptID NOT IN"
            strSQL &= "(SELECT DISTINCT DeptID FROM DeptSoftwareGroupCal WHERE GroupID = SoftwareGroups.GroupID)"
            strSQL &= ") AND (SoftwareGroups.CAL > 0) "
            strSQL &= "GROUP BY SoftwareGroups.GroupID, SoftwareGroups.GroupName + N' **', "
            strSQL &= "SoftwareGroups.CAL, Computers.DeptID, Depts.DeptName "
            strSQL &= "UNION ALL "
            ' Fourth part: departments with installations of a software but no DeptCAL row for it,
            ' also with DeptCAL 0, so unallocated use shows as negative remaining.
            strSQL &= "SELECT Software.SoftwareID, Software.Description, Software.CAL, Computers.DeptID, "
            strSQL &= "Depts.DeptName, 0 AS DeptCAL, COUNT(ComputerSoftware.ComputerID) AS Installed "
            strSQL &= "FROM Software INNER JOIN "
            strSQL &= "ComputerSoftware ON Software.SoftwareID = ComputerSoftware.SoftwareID INNER JOIN "
            strSQL &= "Computers ON ComputerSoftware.ComputerID = Computers.ComputerID INNER JOIN "
            strSQL &= "Depts ON Computers.DeptID = Depts.DeptID "
            strSQL &= "WHERE (Computers.DeptID NOT IN("
            strSQL &= "SELECT DISTINCT DeptID "
            strSQL &= "FROM DeptCAL INNER JOIN "
            strSQL &= "Software s ON DeptCAL.SoftwareID = s.SoftwareID "
            strSQL &= "WHERE (s.SoftwareID = Software.SoftwareID)"
            strSQL &= ")) AND (Software.CAL > 0) "
            strSQL &= "GROUP BY "
            strSQL &= "Software.SoftwareID, "
            strSQL &= "Software.Description,"
            strSQL &= "Software.CAL, Computers.DeptID, Depts.DeptName "
            ' The ORDER BY applies to the whole union, which keeps all rows of one description
            ' together.
            strSQL &= "ORDER BY Description, DeptName"
            ds = objHelp.GetDataSet(strSQL)

        Catch exp As Exception
            lblErrorMsg.Text &= exp.Message & "<br>" & exp.StackTrace.Replace(vbCrLf, "<br>")
            divError.Visible = True
            Exit Function
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Loads every department ordered by name for the header. On failure it records the error and
    ''' returns Nothing, which makes BindResultHeader raise into BindResult's Catch.
    ''' </summary>
    Private Function GetDeptDS() As DataSet
        Dim ds As DataSet

        Try
            Dim strSQL As String
            strSQL = "SELECT * FROM Depts ORDER BY DeptName"
            ds = objHelp.GetDataSet(strSQL)
        Catch exp As Exception
            lblErrorMsg.Text &= exp.Message & "<br>" & exp.StackTrace.Replace(vbCrLf, "<br>")
            divError.Visible = True
            Exit Function
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Builds the report only on the first request; on postback nothing here rebuilds the table.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New cam.Helper
        If Not Me.Page.IsPostBack Then
            BindResult()
        End If
    End Sub

End Class
End Namespace
