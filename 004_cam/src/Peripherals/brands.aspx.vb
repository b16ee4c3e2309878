' Lists brands with a count of their peripherals in a sortable grid and deletes the brands the
' user ticks. Page_Load checks access and binds the grid on first load. Later postbacks rebind
' only when the reload box is set, or when a sort or delete event calls BindGrid. The sort column
' and direction live in lblSort and chkDesc, so they carry over between postbacks. Each delete
' re-checks permission, then runs ValidateDelete on every ticked row, issues one DELETE for all
' ids, and writes the outcome to the system log.
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text.RegularExpressions

Namespace Peripherals
    Public Class Brands
        Inherits System.Web.UI.Page

        Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
        ''' <summary>
        ''' Holds the current sort expression between postbacks; BindGrid reads it and
        ''' dgItems_SortCommand writes it.
        ''' </summary>
        Protected WithEvents lblSort As System.Web.UI.WebControls.Label
        Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
        ''' <summary>
        ''' When a postback arrives with this box ticked, Page_Load rebinds the grid and clears the
        ''' box.
        ''' </summary>
        Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
        Protected WithEvents cmdDelete As System.Web.UI.WebControls.LinkButton
        Protected WithEvents tblAction As System.Web.UI.HtmlControls.HtmlTable
        Protected WithEvents trNew As System.Web.UI.HtmlControls.HtmlTableRow
        Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
        Protected WithEvents trDel As System.Web.UI.HtmlControls.HtmlTableRow
        ''' <summary>
        ''' Ticked means the current sort column is ordered descending; it is toggled by clicking
        ''' the same column header twice.
        ''' </summary>
        Protected WithEvents chkDesc As System.Web.UI.WebControls.CheckBox

        'Member declarations
        Private objHelp As Helper
        ''' <summary>
        ''' Set on every Page_Load from the REMOTE_USER server variable and passed to each system
        ''' log entry; objHelp is also created there, before any event handler uses it.
        ''' </summary>
        Private UserName As String

#Region " Web Form Designer Generated Code "

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()

        End Sub

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

#End Region

#Region " Members "


        ''' <summary>
        ''' Called only on the first load; attributes added here are kept in view state for later
        ''' postbacks.
        ''' </summary>
        Private Sub AddAttributes()
            ''Add onclick event for delete button
            cmdDelete.Attributes.Add("style", "width:100%")
            ' When the client script returns false, the link's postback does not run, so
            ' cmdDelete_Click is not raised.
            cmdDelete.Attributes.Add("onclick", "return checkDelete();")
        End Sub
        ''' <summary>
        ''' Rebuilds the grid from the database, ordering by lblSort only when IsSortExpression
        ''' accepts it; any failure is logged and shown instead of being thrown.
        ''' </summary>
        Private Sub BindGrid()
            Dim objData As DataSet
            Dim objHelper As Helper
            Dim strSQL As String

            Try
                strSQL = "SELECT Brands.BrandID, Brands.Brand, "
                ' NULLIF turns a zero count into NULL, so brands without peripherals show an empty
                ' cell rather than 0.
                strSQL &= "NULLIF((SELECT COUNT(*) FROM Peripherals WHERE BrandID = Brands.BrandID), 0) AS ItemCount "
                strSQL &= "FROM Brands "
                ' An empty or rejected sort value leaves the query with no ORDER BY, so the rows
                ' come back in the database's default order.
                If IsSortExpression(lblSort.Text) Then
                    strSQL &= "ORDER BY " & lblSort.Text
                    If chkDesc.Checked Then strSQL &= " DESC"
                End If

                objHelper = New Helper
                objData = objHelper.GetDataSet(strSQL)

                dgItems.DataSource = objData
                dgItems.DataBind()
                'bind datagrid

            Catch ex As Exception
                ' The log entry holds the fixed text plus the message and stack trace; the label
                ' gets only the message.
                Dim strErr As String = "读取品牌失败。"
                strErr &= ControlChars.CrLf + ControlChars.CrLf
                strErr &= ex.Message & ControlChars.CrLf & ControlChars.CrLf & ex.StackTrace
                objHelp.AddSysLog(strErr, SysLogCategory.Error, UserName)

                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Permission is checked again on the server, so a stale page that still shows the delete
        ''' link cannot delete without BrandDelete rights.
        ''' </summary>
        Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
            Dim objSecure As Security

            objSecure = New Security
            If objSecure.GetPermission(Task.BrandDelete) Then
                DeleteClick()
            Else
                lblErrorMsg.Text = "删除品牌被拒绝"
                divError.Visible = True
                ' On denial, the delete row and the checkbox column are hidden, and the action
                ' table is hidden too if the New row is also hidden.
                trDel.Visible = False
                'Turn off delete checkboxes
                dgItems.Columns(0).Visible = trDel.Visible
                ToggleActionTable()

                Dim strErr As String
                strErr = "删除品牌被拒绝。"
                ' Denials are logged under the Security category with the remote user name.
                objHelp.AddSysLog(strErr, SysLogCategory.Security, UserName)
            End If
        End Sub

        ''' <summary>
        ''' Takes a comma-separated id list such as "3,7" and removes all of those brands in one
        ''' statement. If an exception occurs, it returns the default False and appends the details
        ''' to ErrMsg, which the caller logs.
        ''' </summary>
        Private Function Delete(ByVal nID As String, _
        ByRef ErrMsg As String) As Boolean

            Dim strSQL As String
            Try
                strSQL = "DELETE FROM Brands WHERE BrandID IN (" & nID & ")"
                'Execute the SQL statement
                Return objHelp.Execute(strSQL)
                'Execute
            Catch ex As Exception
                ' ErrMsg is ByRef, so DeleteClick receives this text and adds it to its log entry.
                ErrMsg = ErrMsg & ex.Message & ControlChars.CrLf & ControlChars.CrLf & ex.StackTrace
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function
        ''' <summary>
        ''' Collects the ticked rows, deletes them together, and logs the result. A single ticked
        ''' row that fails validation stops the whole operation, so nothing is deleted, even rows
        ''' already collected.
        ''' </summary>
        Private Sub DeleteClick()
            'run through each row of the grid to see which ones have
            'been checked for deletion
            Dim ck As CheckBox
            Dim ErrMsg As String = ""
            Dim strErr As String
            Dim DeleteID As String
            Dim DeleteItem As String

            lblErrorMsg.Text = ""
            divError.Visible = False
            For Each myRow As DataGridItem In dgItems.Items
                'get the cell with the checkbox
                ck = CType(myRow.Cells(0).Controls(1), CheckBox)
                ' Assumes the first cell holds the checkbox as its second control and the second
                ' cell holds the brand name as a HyperLink.
                Dim hyp As HyperLink = _
                CType(myRow.Cells(1).Controls(0), HyperLink)

                'get the assoc. id and product name
                Dim ID As Integer = _
                CType(dgItems.DataKeys(myRow.ItemIndex), Integer)

                If ck.Checked Then
                    ' ValidateDelete also returns False when its query throws, so a lookup error
                    ' blocks the delete just as a linked record does.
                    If ValidateDelete(ID) Then
                        DeleteID &= CStr(ID) & ","
                        DeleteItem &= hyp.Text & ControlChars.CrLf
                    Else
                        lblErrorMsg.Text &= "删除品牌 '" & hyp.Text & "' 被拒绝。 "
                        lblErrorMsg.Text &= "有外设纪录属於这品牌。"
                        divError.Visible = True
                        ' Returning here skips the DELETE for every row, including those already
                        ' added to DeleteID.
                        Return
                    End If
                End If
            Next


            'Check if there is anything to delete
            If DeleteID <> "" Then
                'Strip last comma from ID
                DeleteID = DeleteID.Substring(0, DeleteID.Length - 1)

                ' DeleteID starts as Nothing, which VB treats as equal to an empty string, so this
                ' block runs only when at least one row was accepted. For example, ticking ids 3
                ' and 7 builds "3,7," and trimming gives "3,7".
                strErr = "删除以下品牌"
                Dim blnAns As Boolean = Delete(DeleteID, ErrMsg)
                Dim Sev As SysLogCategory
                ' Only a successful delete rebinds the grid; on failure the rows stay as they
                ' were.
                If blnAns Then
                    strErr += "成功。"
                    Sev = SysLogCategory.Modification
                    'datagrid has been modified
                    'rebind
                    Me.BindGrid()
                Else
                    strErr += "失败。"
                    Sev = SysLogCategory.Error
                End If
                strErr &= ControlChars.CrLf + ControlChars.CrLf
                strErr &= DeleteItem
                strErr &= ControlChars.CrLf + ControlChars.CrLf
                ' The log entry has the success or failure text, the deleted brand names one per
                ' line, and then any exception details.
                If ErrMsg <> "" Then strErr &= ErrMsg
                'Add enries to the SysLog
                objHelp.AddSysLog(strErr, Sev, UserName)
            End If
        End Sub

        Private Sub dgItems_ItemDataBound(ByVal sender As Object, _
        ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) _
        Handles dgItems.ItemDataBound

            'Ensure that it is not the Header or Footer
            If e.Item.ItemIndex >= 0 Then
                ' Rows with ItemIndex -1 (header and footer) have no checkbox, so only data rows
                ' get the onclick handler.
                Dim ck As CheckBox

                'get the cell with the checkbox
                ck = CType(e.Item.Cells(0).Controls(1), CheckBox)
                'set the onclick event of the CB to call the js function passing itself in
                ck.Attributes.Add("onclick", "setTDColor(this)")
            End If
        End Sub
        'Checks to see if the user has chosen to sort by the same column again
        Private Sub dgItems_SortCommand(ByVal source As Object, _
        ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) _
        Handles dgItems.SortCommand
            ' Any earlier error is cleared so that only problems from this rebind are shown.
            lblErrorMsg.Text = ""
            divError.Visible = False
            ' Example: with lblSort "Brand", clicking Brand again flips chkDesc and gives ORDER BY
            ' Brand DESC; clicking another column resets the order to ascending.
            If lblSort.Text.Equals(e.SortExpression) Then
                'If sorted by the same column again then reverse.
                chkDesc.Checked = Not chkDesc.Checked
            Else
                'New sort order, clear descending checkbox 
                'and set to sort by the new column
                chkDesc.Checked = False
                lblSort.Text = e.SortExpression
            End If
            Me.BindGrid()
        End Sub

        ''' <summary>
        ''' On first load, Secure must run before binding so that column 0 and the action rows are
        ''' set up by the time the grid renders.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            objHelp = New Helper
            UserName = Request.ServerVariables("REMOTE_USER")

            If Me.Page.IsPostBack Then
                ' Without this box, a postback keeps the grid rows restored from view state and
                ' does not query again.
                If chkReload.Checked Then
                    'datagrid has been modified
                    'rebind
                    lblErrorMsg.Text = ""
                    divError.Visible = False
                    chkReload.Checked = False
                    Me.BindGrid()
                End If
            Else
                Me.Secure()
                Me.AddAttributes()
                Me.BindGrid()
            End If


        End Sub
        'Checks that the User has permission to view this page, etc.
        Private Sub Secure()
            Dim objSec As Security

            Try
                objSec = New Security
                ' Response.Redirect ends the request by raising ThreadAbortException, which the
                ' first Catch rethrows.
                If objSec.IsExpired Then
                    Response.Redirect("../expired.aspx")
                Else
                    'Show/hide New and Delete Rows
                    trNew.Visible = objSec.GetPermission(Task.BrandAdd)
                    ' Column 0 holds the delete checkboxes, so it is shown only when the delete
                    ' row is shown.
                    trDel.Visible = objSec.GetPermission(Task.BrandDelete)
                    'Turn on/off delete checkboxes
                    dgItems.Columns(0).Visible = trDel.Visible
                    ToggleActionTable()
                End If
            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
                ' Any other error during the check sends the user to the default page.
                Response.Redirect("../default.aspx")
            End Try
        End Sub

        ''' <summary>
        ''' The table is hidden only when both rows are hidden; for example, New visible with Delete
        ''' hidden keeps it shown.
        ''' </summary>
        Private Sub ToggleActionTable()
            tblAction.Visible = trDel.Visible Or trNew.Visible
        End Sub

        ''' <summary>
        ''' Accepts a value only if it exactly matches a grid column's SortExpression or is a bare
        ''' name such as "Brand" or "Brands.Brand". A value like "Brand DESC" has a space, fails
        ''' both tests, and leaves the query unsorted.
        ''' </summary>
        Private Function IsSortExpression(ByVal expr As String) As Boolean
            If expr Is Nothing OrElse expr.Length = 0 Then Return False
            For Each col As DataGridColumn In dgItems.Columns
                If expr.Equals(col.SortExpression) Then Return True
            Next
            Return Regex.IsMatch(expr, "^\w+(\.\w+)?$")
        End Function

        ''' <summary>
        ''' Returns True only when the query finds no computer linked, through ComputerPeripherals,
        ''' to a peripheral of this brand.
        ''' </summary>
        Private Function ValidateDelete(ByVal Key As Integer) _
        As Boolean
            Dim strSQL As String
            Dim objDS As DataSet

            Try
                strSQL = "SELECT c.ComputerID "
                strSQL &= "FROM Computers c INNER JOIN "
                strSQL &= "ComputerPeripherals cp ON c.ComputerID = cp.ComputerID INNER JOIN "
                strSQL &= "Peripherals p ON cp.PeripheralID = p.PeripheralID "
                ' Key is an Integer, so the text appended here is always a plain number.
                strSQL &= "WHERE BrandID = " & CStr(Key)

                objDS = objHelp.GetDataSet(strSQL)
                Return objDS.Tables(0).Rows.Count = 0
            Catch ex As Exception
                ' No value is returned on this path, so the function gives False and the caller
                ' refuses the delete.
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function

#End Region


    End Class
End Namespace
