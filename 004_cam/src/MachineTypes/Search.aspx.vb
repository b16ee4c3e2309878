' Lists machine types along with how many computers use each one, sorts when a column header is
' clicked, and deletes the checked rows. Page_Init saves the markup sort as DefaultSort, and
' BindGrid only accepts that value or a column's sort expression. On the first load the page
' applies permissions, adds client attributes and binds the grid; later requests rebind only after
' a sort, a successful delete or a reload request. DeleteClick checks every checked row before it
' removes anything, sends a single DELETE for all of them and writes one log entry.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Namespace MachineTypes
    Public Class Search
        Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub
        Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
        Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
        Protected WithEvents lblSort As System.Web.UI.WebControls.Label
        Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
        Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
        Protected WithEvents cmdDelete As System.Web.UI.WebControls.LinkButton
        Protected WithEvents lnkSites As System.Web.UI.WebControls.HyperLink
        Protected WithEvents lnkDepartments As System.Web.UI.WebControls.HyperLink
        Protected WithEvents trNew As System.Web.UI.HtmlControls.HtmlTableRow
        Protected WithEvents trDel As System.Web.UI.HtmlControls.HtmlTableRow
        Protected WithEvents tblAction As System.Web.UI.HtmlControls.HtmlTable
        Protected WithEvents chkDesc As System.Web.UI.WebControls.CheckBox
        Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

        'NOTE: The following procedure is required by the Web Form Designer
        'Do not modify it using the code editor.
        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
            ' Init runs before view state is restored, so this captures the sort text from the
            ' markup and not the sort the user last chose.
            DefaultSort = lblSort.Text
        End Sub

#End Region
        Dim objHelp As Helper
        Dim UserName As String
        Dim DefaultSort As String

        ''' <summary>
        ''' Acts as a whitelist for the text that BindGrid adds after ORDER BY: it accepts only
        ''' DefaultSort or a column's SortExpression, and an empty value means the query has no
        ''' ORDER BY.
        ''' </summary>
        Private Function IsSortExpression(ByVal Expr As String) As Boolean
            Dim col As DataGridColumn

            If Expr Is Nothing OrElse Expr = "" Then Return False
            If Expr = DefaultSort Then Return True
            For Each col In dgItems.Columns
                If col.SortExpression = Expr Then Return True
            Next
            Return False
        End Function

        Private Sub AddAttributes()
            ' Returning false from the onclick handler cancels the postback, so checkDelete can
            ' stop the delete on the client.
            cmdDelete.Attributes.Add("onclick", "return checkDelete();")
            cmdDelete.Attributes.Add("style", "width:100%")
        End Sub

        Private Sub BindGrid()
            Dim ds As DataSet
            Dim sSQL As String

            Try
                sSQL = "SELECT MachineTypes.*, "
                ' NULLIF turns a count of 0 into NULL, so a type that no computer uses shows a
                ' blank cell instead of 0.
                sSQL &= "NULLIF((SELECT COUNT(*) FROM Computers WHERE TypeID = MachineTypes.TypeID), 0) AS ComputerCount "
                sSQL &= "FROM MachineTypes "
                If IsSortExpression(lblSort.Text) Then
                    sSQL &= "ORDER BY " & lblSort.Text
                    If chkDesc.Checked Then sSQL &= " DESC"
                End If

                ds = objHelp.GetDataSet(sSQL)

                'bind to datagrid
                dgItems.DataSource = ds
                dgItems.DataBind()
            Catch Ex As Exception
                Dim message As String
                message = "读取计算机类型失败。"
                message &= vbNewLine & vbNewLine
                message &= Ex.Message & vbNewLine & vbNewLine & Ex.StackTrace
                objHelp.AddSysLog(message, SysLogCategory.Error, UserName)

                lblErrorMsg.Text &= Ex.Message
                divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Permission is checked again when the button is clicked; on refusal the delete row and
        ''' the checkbox column are hidden and a Security entry is logged.
        ''' </summary>
        Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
            Dim security As New Security

            If security.GetPermission(Task.MachineTypeDelete) Then
                'user has the security to delete
                DeleteClick()
            Else
                'security prohibits deleting, hide these options
                lblErrorMsg.Text = "删除计算机类型被拒绝"
                divError.Visible = True

                trDel.Visible = False
                ' Column 0 holds the selection checkboxes, so it is shown only when deleting is
                ' allowed.
                dgItems.Columns(0).Visible = trDel.Visible

                ToggleActionTable()

                Dim sLogMsg As String
                sLogMsg = "删除计算机类型被拒绝。"
                objHelp.AddSysLog(sLogMsg, SysLogCategory.Security, UserName)
            End If
        End Sub

        ''' <summary>
        ''' nID is a comma list such as "5,7", which gives WHERE TypeID IN (5,7); if Execute throws,
        ''' the result stays False and ErrMsg gets the message and stack trace.
        ''' </summary>
        Private Function Delete(ByVal nID As String, ByRef ErrMsg As String) As Boolean
            Dim sSQL As String

            Try
                'build and execute SQL
                sSQL = "DELETE FROM MachineTypes WHERE TypeID IN (" & nID & ")"
                Delete = objHelp.Execute(sSQL)
            Catch ex As Exception
                ErrMsg &= ex.Message & vbNewLine & vbNewLine & ex.StackTrace
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function

        ''' <summary>
        ''' Walks the grid rows in order. The first checked row that is reserved or still used by
        ''' computers stops the whole request, so nothing is deleted and nothing is logged;
        ''' otherwise the checked IDs and names are collected.
        ''' </summary>
        Private Sub DeleteClick()
            Dim chk As CheckBox
            Dim dgi As DataGridItem
            Dim lnk As HyperLink
            Dim ErrMsg As String = ""
            Dim sLogMsg As String
            Dim nID As Integer
            Dim sList As String
            Dim sNames As String
            Dim nCat As SysLogCategory

            lblErrorMsg.Text = ""
            divError.Visible = False

            For Each dgi In dgItems.Items
                ' In each row, the second control of cell 0 is the checkbox, the first control of
                ' cell 1 is the link showing the name, and DataKeys gives the TypeID.
                chk = dgi.Cells(0).Controls(1)
                lnk = dgi.Cells(1).Controls(0)
                nID = dgItems.DataKeys(dgi.ItemIndex)

                If chk.Checked Then
                    ' IDs below 4 are reserved; their checkboxes are hidden in ItemDataBound, and
                    ' this check also blocks them on the server.
                    If nID < 4 Then
                        'these are reserved; can't delete
                        lblErrorMsg.Text = "计算机类型 """ & lnk.Text & """  是留作计算机扫瞄之用，不能删除。"
                        divError.Visible = True

                        Exit Sub
                    End If

                    If ValidateDelete(nID) Then
                        ' Builds the list with a trailing comma, for example "5,7,", and the names
                        ' one per line for the log.
                        sList &= nID & ","
                        sNames &= lnk.Text & vbNewLine
                    Else
                        'user is trying to delete a machine type with computers
                        lblErrorMsg.Text &= "删除计算机类型 '" & lnk.Text & "' 被拒绝。 "
                        lblErrorMsg.Text &= "有计算机纪录属於这计算机类型。"
                        divError.Visible = True

                        Exit Sub
                    End If
                End If
            Next

            'be safe
            If sList <> "" Then
                ' Removes the trailing comma: "5,7," becomes "5,7".
                sList = sList.Substring(0, sList.Length - 1)

                sLogMsg = "删除以下计算机类型 "
                If Delete(sList, ErrMsg) Then
                    sLogMsg &= "成功。"
                    nCat = SysLogCategory.Modification
                    ' The grid is rebound only after success, so the deleted rows disappear while
                    ' a failed request keeps the current rows.
                    BindGrid()
                Else
                    sLogMsg &= "失败。"
                    nCat = SysLogCategory.Error
                End If
                sLogMsg &= vbNewLine & vbNewLine
                sLogMsg &= sNames
                sLogMsg &= vbNewLine & vbNewLine

                If ErrMsg <> "" Then
                    sLogMsg &= ErrMsg
                End If

                objHelp.AddSysLog(sLogMsg, nCat, UserName)
            End If
        End Sub

        Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
            Dim chk As CheckBox
            Dim nID As Integer

            ' Header and footer items have an ItemIndex of -1 and no data key, so they are
            ' skipped.
            If e.Item.ItemIndex >= 0 Then
                nID = dgItems.DataKeys(e.Item.ItemIndex)
                chk = e.Item.Cells(0).Controls(1)

                If nID < 4 Then
                    chk.Visible = False
                Else
                    chk.Attributes.Add("onclick", "setTDColor(this)")
                End If
            End If
        End Sub

        Private Sub dgItems_SortCommand(ByVal source As System.Object, _
                ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) _
                Handles dgItems.SortCommand

            'clear any errors
            lblErrorMsg.Text = ""
            divError.Visible = False

            'determine the sort direction, then grab the sort order
            If lblSort.Text.Equals(e.SortExpression) Then
                chkDesc.Checked = Not chkDesc.Checked
            Else
                chkDesc.Checked = False
                lblSort.Text = e.SortExpression
            End If

            BindGrid()
        End Sub

        Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            objHelp = New Helper
            UserName = Request.ServerVariables("REMOTE_USER")

            If Page.IsPostBack Then
                'reload anyway
                lblErrorMsg.Text = ""
                divError.Visible = False

                ' chkReload asks for a single rebind on postback and is cleared so the next
                ' postback does not rebind again.
                If chkReload.Checked Then
                    chkReload.Checked = False
                    BindGrid()
                End If
            Else
                Secure()
                AddAttributes()
                BindGrid()
            End If
        End Sub

        ''' <summary>
        ''' Redirects expired sessions; otherwise it shows the add and delete rows according to
        ''' permission and hides the action table when both are hidden.
        ''' </summary>
        Private Sub Secure()
            Try
                Dim security As New Security
                If security.IsExpired Then
                    Response.Redirect("../expired.aspx")
                Else
                    trNew.Visible = security.GetPermission(Task.MachineTypeAdd)
                    trDel.Visible = security.GetPermission(Task.MachineTypeDelete)

                    dgItems.Columns(0).Visible = trDel.Visible

                    ToggleActionTable()
                End If
            Catch Ex As System.Threading.ThreadAbortException
                ' Response.Redirect ends the request by throwing ThreadAbortException; rethrowing
                ' it keeps the redirect from being handled as an error below.
                Throw
            Catch Ex As Exception
                lblErrorMsg.Text &= Ex.Message
                divError.Visible = True
                ' Any other failure while checking permissions sends the user to the default page.
                Response.Redirect("../default.aspx")
            End Try
        End Sub

        Private Sub ToggleActionTable()
            tblAction.Visible = trDel.Visible Or trNew.Visible
        End Sub

        ''' <summary>
        ''' Returns True only when no Computers row uses this TypeID. A query failure leaves it
        ''' False, so DeleteClick stops and adds its refusal text after the exception message.
        ''' </summary>
        Private Function ValidateDelete(ByVal Key As Integer) As Boolean
            Try
                'make sure there are no computers who make use of this type
                Dim sSQL As String
                Dim ds As DataSet

                sSQL = "SELECT ComputerID FROM Computers WHERE TypeID = " & Key
                ds = objHelp.GetDataSet(sSQL)

                ValidateDelete = ds.Tables(0).Rows.Count = 0
            Catch Ex As Exception
                lblErrorMsg.Text &= Ex.Message
                divError.Visible = True
            End Try
        End Function

    End Class
End Namespace
