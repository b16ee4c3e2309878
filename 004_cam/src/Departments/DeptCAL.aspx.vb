Imports System.Security.Principal
Imports System.Web.UI.WebControls

Namespace Departments
Public Class DeptCAL
    Inherits System.Web.UI.Page
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblID As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblDeptName As System.Web.UI.WebControls.Label
    Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
    Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdReload As System.Web.UI.WebControls.LinkButton

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private objHelp As Helper
    Private UserName As String

    Private CanEdit As Boolean


    Private Sub BindDept()
        Dim strSQL As String
        Try
            ' Loads only the department name; if no department has this ID, the label keeps its
            ' previous text and no error is shown.
            strSQL = "SELECT DeptName FROM Depts WHERE DeptID = " & lblID.Text
            With objHelp.GetDataSet(strSQL).Tables(0)
                If .Rows.Count > 0 Then
                    lblDeptName.Text = .Rows(0).Item(0)
                End If
            End With
        Catch Ex As Exception
            ' The log entry holds a fixed message, the exception message and the stack trace, but
            ' the page shows only the message. Using &= lets several failures in one request add
            ' up, since Page_Load clears the label first.
            Dim strError As String
            strError = "读取部门记录失败。"
            strError &= vbNewLine + vbNewLine
            strError &= Ex.Message + vbNewLine + vbNewLine + Ex.StackTrace
            objHelp.AddSysLog(strError, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= Ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Fills the grid with a single query. It returns one row per licensed software product and one
    ''' row per software group with a positive total. Both kinds share the same column order so the
    ''' grid and the handlers can treat them alike.
    ''' </summary>
    Private Sub BindGrid()
        Dim strSQL As String
        Try
            strSQL = "SELECT "
            ' The IsGroup column is the string 'True' or 'False', not a bit. The grid shows it as
            ' text, and the handlers turn it back into a Boolean with Convert.ToBoolean.
            strSQL &= "Software.SoftwareID, Description, Version, Software.CAL AS Licensed, DeptCAL.CAL, 'False' AS IsGroup, "
            strSQL &= "("
            ' NULLIF turns a zero count into NULL, so a product with no installs in this
            ' department shows an empty cell instead of 0.
            strSQL &= "SELECT NULLIF(COUNT(cs.ComputerID), 0) "
            strSQL &= "FROM ComputerSoftware cs INNER JOIN "
            strSQL &= "Computers c ON cs.ComputerID = c.ComputerID "
            strSQL &= "WHERE cs.SoftwareID = Software.SoftwareID AND c.DeptID = " & lblID.Text
            strSQL &= ") AS Installed, "
            strSQL &= "("
            ' Allocated adds up what every other department holds for this product. This
            ' department's own figure comes from the joined DeptCAL.CAL column instead.
            strSQL &= "SELECT SUM(CAL) FROM DeptCAL "
            strSQL &= "WHERE SoftwareID = Software.SoftwareID AND DeptID <> " & lblID.Text
            strSQL &= ") AS Allocated "
            strSQL &= "FROM "
            strSQL &= "Software LEFT OUTER JOIN "
            ' The department filter sits in the join condition, not in WHERE. That way the LEFT
            ' OUTER JOIN still returns products this department has no allocation for, with
            ' DeptCAL.CAL as NULL.
            strSQL &= "DeptCAL ON Software.SoftwareID = DeptCAL.SoftwareID AND "
            strSQL &= "DeptCAL.DeptID = " & lblID.Text
            strSQL &= " WHERE Software.CAL > 0 "

            strSQL &= "UNION ALL "

            strSQL &= "SELECT "
            ' Group rows add " **" to the name so they stand out, and use NULL for Version.
            strSQL &= "Groups.GroupID, GroupName + N' **', NULL, Groups.CAL, DeptCAL.CAL, 'True' AS IsGroup, "
            strSQL &= "("
            ' DISTINCT counts each computer once, even when it has several products of the same
            ' group installed.
            strSQL &= "SELECT NULLIF(COUNT(DISTINCT cs.ComputerID), 0) "
            strSQL &= "FROM Software s INNER JOIN "
            strSQL &= "ComputerSoftware cs ON s.SoftwareID = cs.SoftwareID INNER JOIN "
            strSQL &= "Computers c ON cs.ComputerID = c.ComputerID "
            strSQL &= "WHERE s.GroupID = Groups.GroupID AND c.DeptID = " & lblID.Text
            strSQL &= ") AS Installed, "
            strSQL &= "("
            strSQL &= "SELECT SUM(CAL) FROM DeptSoftwareGroupCAL "
            strSQL &= "WHERE GroupID = Groups.GroupID AND DeptID <> " & lblID.Text
            strSQL &= ") AS Allocated "
            strSQL &= "FROM "
            strSQL &= "SoftwareGroups Groups LEFT OUTER JOIN "
            strSQL &= "DeptSoftwareGroupCAL DeptCAL ON Groups.GroupID = DeptCAL.GroupID AND "
            strSQL &= "DeptCAL.DeptID = " & lblID.Text
            strSQL &= " WHERE Groups.CAL > 0 "

            ' ORDER BY applies to the whole union. It uses the column name from the first SELECT,
            ' so software and groups are sorted together by name.
            strSQL &= "ORDER BY Description"

            dgItems.DataSource = objHelp.GetDataSet(strSQL)
            dgItems.DataBind()
        Catch Ex As Exception
            Dim strError As String
            strError = "读取部门软件许可证分配记录失败。"
            strError &= vbNewLine + vbNewLine
            strError &= Ex.Message + vbNewLine + vbNewLine + Ex.StackTrace
            objHelp.AddSysLog(strError, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= Ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Removes this department's allocation for one software or group ID. IsGroup picks which of
    ''' the two tables is used.
    ''' </summary>
    Private Sub DeleteDeptCal(ByVal nID As Integer, ByVal IsGroup As Boolean)
        Dim strSQL As String
        If IsGroup Then
            strSQL = "DELETE FROM DeptSoftwareGroupCAL WHERE "
            strSQL &= "DeptID = " & lblID.Text & " AND "
            strSQL &= "GroupID = " & nID
        Else
            strSQL = "DELETE FROM DeptCAL WHERE "
            strSQL &= "DeptID = " & lblID.Text & " AND "
            strSQL &= "SoftwareID = " & nID
        End If
        objHelp.Execute(strSQL)
    End Sub

    ''' <summary>
    ''' Returns True when this department already has an allocation row for the ID in the matching
    ''' table. SaveDeptCal uses it to choose between UPDATE and INSERT.
    ''' </summary>
    Private Function DeptCalExist(ByVal nID As Integer, ByVal IsGroup As Boolean) As Boolean
        Dim strSQL As String
        If IsGroup Then
            strSQL = "SELECT * FROM DeptSoftwareGroupCal WHERE "
            strSQL &= "GroupID = " & nID & " AND "
            strSQL &= "DeptID = " & lblID.Text
        Else
            strSQL = "SELECT * FROM DeptCAL WHERE "
            strSQL &= "SoftwareID = " & nID & " AND "
            strSQL &= "DeptID = " & lblID.Text
        End If
        DeptCalExist = objHelp.GetDataSet(strSQL).Tables(0).Rows.Count > 0
    End Function

    ''' <summary>
    ''' Writes an allocation as an upsert. If a row exists for this department and ID its CAL is
    ''' changed; otherwise a new row is added. Either way, only one statement runs.
    ''' </summary>
    Private Sub SaveDeptCal(ByVal nID As Integer, ByVal CAL As Integer, ByVal IsGroup As Boolean)
        Dim strSQL As String
        If DeptCalExist(nID, IsGroup) Then
            'UPDATE
            If IsGroup Then
                strSQL = "UPDATE DeptSoftwareGroupCAL SET "
                strSQL &= "CAL = " & CAL
                strSQL &= " WHERE GroupID = " & nID & " AND "
                strSQL &= "DeptID = " & lblID.Text
            Else
                strSQL = "UPDATE DeptCAL SET "
                strSQL &= "CAL = " & CAL
                strSQL &= " WHERE SoftwareID = " & nID & " AND "
                strSQL &= "DeptID = " & lblID.Text
            End If
        Else
            'INSERT
            If IsGroup Then
                strSQL = "INSERT INTO DeptSoftwareGroupCAL ("
                strSQL &= "DeptID, GroupID, CAL"
                strSQL &= ") VALUES ("
                strSQL &= lblID.Text & ", "
                strSQL &= nID & ", "
                strSQL &= CAL
                strSQL &= ")"
            Else
                strSQL = "INSERT INTO DeptCAL ("
                strSQL &= "DeptID, SoftwareID, CAL"
                strSQL &= ") VALUES ("
                strSQL &= lblID.Text & ", "
                strSQL &= nID & ", "
                strSQL &= CAL
                strSQL &= ")"
            End If
        End If
        objHelp.Execute(strSQL)


    End Sub

    ''' <summary>
    ''' Reloads the grid from the database but keeps the quantities the user has typed. It saves the
    ''' typed values first, rebinds, then writes them back onto the matching rows.
    ''' </summary>
    Private Sub cmdReload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReload.Click
        Dim nID As Integer
        Dim CellQty As TableCell
        Dim CellIsGroup As TableCell
        Dim dt As New DataTable("License")
        ' Rows are keyed by both ID and IsGroup. Software IDs and group IDs come from different
        ' tables, so software 7 and group 7 can both be on the grid.
        dt.Columns.Add("ID", Type.GetType("System.Int32"))
        dt.Columns.Add("Qty", Type.GetType("System.Int32"))
        dt.Columns.Add("IsGroup", Type.GetType("System.Boolean"))
        Dim dr As DataRow
        For Each ItemX As DataGridItem In dgItems.Items
            nID = dgItems.DataKeys(ItemX.ItemIndex)
            CellQty = ItemX.Cells(5)
            CellIsGroup = ItemX.Cells(8)
            Dim txtCal As TextBox = CType(CellQty.FindControl("txtCAL"), TextBox)
            dr = dt.NewRow
            dr(0) = nID    'SoftwareID or GroupID
            ' Val turns an empty or non-numeric box into 0.
            dr(1) = Val(txtCal.Text)   'Qty
            dr(2) = Convert.ToBoolean(CellIsGroup.Text)   'IsGroup
            dt.Rows.Add(dr)
        Next
        ' Rebinding replaces every row and text box. That is why the typed values had to be saved
        ' into dt beforehand.
        BindGrid()

        'Reload Qty
        Dim dv As DataView
        For Each ItemX As DataGridItem In dgItems.Items
            nID = dgItems.DataKeys(ItemX.ItemIndex)
            CellQty = ItemX.Cells(5)
            CellIsGroup = ItemX.Cells(8)
            Dim txtCal As TextBox = CType(CellQty.FindControl("txtCAL"), TextBox)
            dv = New DataView
            dv.Table = dt
            dv.RowFilter = "ID=" & nID & " AND IsGroup = " & Convert.ToBoolean(CellIsGroup.Text)
            ' Rows that are new after the reload find no match in dt and keep their database
            ' value.
            If dv.Count > 0 AndAlso Not dv.Item(0).Row Is Nothing Then
                txtCal.Text = dv.Item(0).Item(1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Saves only the rows whose typed quantity differs from the value in cell 7. For example, 5
    ''' typed against 3 calls SaveDeptCal with 5, 0 typed against 3 deletes the row, and 3 typed
    ''' against 3 does nothing.
    ''' </summary>
    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Dim CellQuantity As TableCell       'Licensed by department
        Dim CellEstimate As TableCell
        Dim CellIsGroup As TableCell
        Dim nID As Integer
        Dim IsGroup As Boolean
        ' Edit permission is checked again on the server, even though the button is hidden for
        ' users without it.
        If Not CanEdit Then
            Return
        End If
        Try
            ' This value is replaced by each row's data key inside the loop.
            nID = lblID.Text
            For Each ItemX As DataGridItem In dgItems.Items
                nID = dgItems.DataKeys(ItemX.ItemIndex)
                CellQuantity = ItemX.Cells(5)
                CellEstimate = ItemX.Cells(7)
                CellIsGroup = ItemX.Cells(8)

                Dim txtCal As TextBox = CType(CellQuantity.FindControl("txtCAL"), TextBox)

                IsGroup = Convert.ToBoolean(CellIsGroup.Text)

                If Val(txtCal.Text) <> Val(CellEstimate.Text) Then
                    If Val(txtCal.Text) = 0 Then
                        'DO DELETE
                        DeleteDeptCal(nID, IsGroup)
                    Else
                        SaveDeptCal(nID, Val(txtCal.Text), IsGroup)
                    End If
                End If
            Next
            ' Each row is written by its own statement. If one row fails, the rows before it stay
            ' saved and the catch block reports the error.
            lblErrorMsg.Text &= "Departmental license was updated succesfully."
            divError.Visible = True
        Catch Ex As Exception
            Dim strError As String
            strError = "贮存部门软件许可证分配记录失败。"
            strError &= vbNewLine + vbNewLine
            strError &= Ex.Message + vbNewLine + vbNewLine + Ex.StackTrace
            objHelp.AddSysLog(strError, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= Ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Runs for every bound row during BindGrid. ItemIndex is -1 for the header and footer, so only
    ''' data rows are processed.
    ''' </summary>
    Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
        If e.Item.ItemIndex >= 0 Then
            Dim nQty As Integer
            Dim CellSoftware, CellInstalled, CellLicensed, CellAllocated, CellQuantity, CellIsGroup As TableCell
            CellSoftware = e.Item.Cells(0)
            CellInstalled = e.Item.Cells(2)
            CellLicensed = e.Item.Cells(3)
            CellAllocated = e.Item.Cells(4)
            CellQuantity = e.Item.Cells(5)
            CellIsGroup = e.Item.Cells(8)
            ' Cells are read by position, so these indexes and the Controls(0) casts depend on the
            ' grid's column order.
            Dim lblName As HyperLink = CellSoftware.Controls(0)
            Dim lblAllocated As HyperLink = CellLicensed.Controls(0)
            Dim txtCal As TextBox = CellQuantity.FindControl("txtCAL")
            Dim nInstalled, nLicensed As Integer
            Dim nAvailable As Integer
            Dim nID As Integer
            nLicensed = Val(CellInstalled.Text)
            nInstalled = Val(lblAllocated.Text)
            ' Available is the number in cell 2 minus the number shown in the cell 3 hyperlink.
            ' For example, 10 and 4 give 6. The result is written into cell 4 only when it is
            ' positive; otherwise cell 4 keeps its bound text.
            nAvailable = nLicensed - nInstalled
            nID = dgItems.DataKeys(e.Item.ItemIndex)
            If nAvailable > 0 Then
                CellAllocated.Text = nAvailable
            End If

            If Not txtCal Is Nothing Then
                ' The client-side checkValue handler receives the available count and the bound
                ' quantity, so the browser can check or undo a change.
                txtCal.Attributes.Add("onchange", "checkValue(this, " & nAvailable & ", '" & txtCal.Text & "')")
            End If

            ' Without edit permission, the links get no NavigateUrl and the quantity box is
            ' read-only.
            If CanEdit Then
                If Convert.ToBoolean(CellIsGroup.Text) Then
                    lblName.NavigateUrl = "javascript:editGroup(" & nID & ")"
                    lblAllocated.NavigateUrl = "javascript:deptGroupCal(" & nID & ")"
                Else
                    lblName.NavigateUrl = "javascript:edit(" & nID & ")"
                    lblAllocated.NavigateUrl = "javascript:deptCal(" & nID & ")"
                End If
            Else
                txtCal.ReadOnly = True
            End If
        End If
    End Sub


    ''' <summary>
    ''' Load runs before postback event handlers, so CanEdit and objHelp are set before
    ''' cmdSave_Click, cmdReload_Click or ItemDataBound use them.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objSecurity As New Security
        CanEdit = objSecurity.GetPermission(Task.SoftwareLicense)
        cmdSave.Visible = CanEdit

        objHelp = New Helper
        ' REMOTE_USER is the authenticated login name, recorded with each log entry.
        UserName = Request.ServerVariables("REMOTE_USER")

        lblErrorMsg.Text = ""
        divError.Visible = False

        ' The department ID is only read from the query string on the first request. On postbacks,
        ' lblID keeps it through view state, so every query here reads it from lblID.Text.
        If Not Page.IsPostBack Then
            If Not Request.QueryString("id") Is Nothing Then
                ' A missing or non-numeric id leaves the page empty, without a name or grid.
                If IsNumeric(Request.QueryString("id")) Then
                    lblID.Text = Request.QueryString("id")
                    '*** MAIN ***
                    BindDept()    'get department name
                    BindGrid()
                End If
            End If


        End If
    End Sub

End Class
End Namespace
