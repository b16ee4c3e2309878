' Lists job statuses in a sortable DataGrid, each with the number of jobs that use it, and deletes
' the statuses the user checks. The first request checks permissions in Secure, adds client
' attributes and binds the grid. A postback rebinds only for a sort, a successful delete or a
' checked chkReload. The sort column and direction are kept between requests in lblSort and
' chkDesc, which BindGrid reads. DeleteClick checks every checked row through ValidateDelete, then
' removes them all in one statement through Delete and writes one log entry.
Imports System.Web.UI.WebControls

Namespace HelpDesk

    Public Class Status
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Created anew in every Page_Load, so each handler can use it for queries, commands and
        ''' log entries.
        ''' </summary>
        Private objHelp As Helper
        ''' <summary>
        ''' Taken from REMOTE_USER on each request and attached to every log entry this page writes.
        ''' </summary>
        Private UserName As String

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

        Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
        Protected WithEvents lblSort As System.Web.UI.WebControls.Label
        Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
        Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
        Protected WithEvents cmdDelete As System.Web.UI.WebControls.LinkButton
        Protected WithEvents tblAction As System.Web.UI.HtmlControls.HtmlTable
        Protected WithEvents trNew As System.Web.UI.HtmlControls.HtmlTableRow
        Protected WithEvents trDel As System.Web.UI.HtmlControls.HtmlTableRow
        Protected WithEvents chkDesc As System.Web.UI.WebControls.CheckBox
        Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

        ''' <summary>
        ''' Called only on the first request; the delete link posts back only when the client-side
        ''' checkDelete() returns true, and the link fills its cell.
        ''' </summary>
        Private Sub AddAttributes()
            cmdDelete.Attributes.Add("onclick", "return checkDelete();")
            cmdDelete.Attributes.Add("style", "width:100%")
        End Sub

        ''' <summary>
        ''' NULLIF turns a job count of 0 into NULL, so a status with no jobs gets an empty JobCount
        ''' and one with 3 jobs gets 3. On failure the message and stack trace are logged as an
        ''' error, and the message is appended to the error panel.
        ''' </summary>
        Private Sub BindGrid()
            Try
                Dim SQL As String
                Dim ds As DataSet

                SQL = "SELECT JobStatuses.*, "
                SQL += "NULLIF((SELECT COUNT(*) FROM Jobs WHERE StatusID = JobStatuses.StatusID), 0) AS JobCount "
                SQL += "FROM JobStatuses "
                ' lblSort.Text goes into ORDER BY unchanged, so it must always hold a column
                ' expression; dgItems_SortCommand sets it from the grid's sort expression.
                SQL += "ORDER BY " & lblSort.Text
                If chkDesc.Checked Then
                    SQL += " DESC"
                End If

                ds = objHelp.GetDataSet(SQL)
                dgItems.DataSource = ds
                dgItems.DataBind()

            Catch ex As Exception
                Dim strLog As String = "读取服务记录状态失败。"

                strLog += vbCrLf & vbCrLf
                strLog += ex.Message & vbCrLf & vbCrLf
                strLog += ex.StackTrace

                objHelp.AddSysLog(strLog, SysLogCategory.Error, UserName)

                lblErrorMsg.Text += ex.Message
                divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Permission is checked again on the click itself. On denial the delete row and the
        ''' checkbox column are hidden, the action table is rechecked and the attempt is logged
        ''' under Security.
        ''' </summary>
        Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
            Dim objSec As New Security
            If objSec.GetPermission(Task.CallStatusDelete) Then
                DeleteClick()
            Else
                lblErrorMsg.Text = "删除服务记录状态被拒绝"
                divError.Visible = True
                trDel.Visible = False
                dgItems.Columns(0).Visible = trDel.Visible
                ToggleActionTable()
                Dim strLog As String = "删除服务记录状态被拒绝。"
                objHelp.AddSysLog(strLog, SysLogCategory.Security, UserName)
            End If
        End Sub

        ''' <summary>
        ''' nID is a comma-separated key list such as "3,5". On an exception the Boolean result
        ''' keeps its default False, and the message and stack trace are added to ErrMsg for the
        ''' caller's log.
        ''' </summary>
        Private Function Delete(ByVal nID As String, ByRef ErrMsg As String) As Boolean
            Dim SQL As String

            Try
                SQL = "DELETE FROM JobStatuses WHERE StatusID IN (" & nID & ")"
                Delete = objHelp.Execute(SQL)
            Catch exp As Exception
                ErrMsg &= exp.Message & vbCrLf & vbCrLf & exp.StackTrace
                lblErrorMsg.Text += exp.Message
                divError.Visible = True
            End Try
        End Function

        ''' <summary>
        ''' Checks every row before deleting anything, so one bad row stops the whole batch. If rows
        ''' with keys 3 and 5 are checked and both pass, Desc becomes "3,5," and Purged holds both
        ''' names, one per line.
        ''' </summary>
        Private Sub DeleteClick()
            Dim chkBox As CheckBox
            Dim Key As Integer
            Dim Desc, Purged As String
            Dim ItemName As HyperLink
            Dim ErrMsg, strSubject As String
            Dim strLog As SysLogCategory
            Dim Item As DataGridItem

            ErrMsg = ""
            lblErrorMsg.Text = ""
            divError.Visible = False

            For Each Item In dgItems.Items
                ' The checkbox is the second control in cell 0, and the status link is the first
                ' control in cell 1.
                chkBox = Item.Cells(0).Controls(1)
                ItemName = Item.Cells(1).Controls(0)
                Key = dgItems.DataKeys(Item.ItemIndex)

                If chkBox.Checked = True Then
                    ' Keys 0 and 1 are reserved. Exit Sub leaves rows that passed earlier
                    ' undeleted and writes no log.
                    If Key < 2 Then
                        lblErrorMsg.Text = "服务记录状态 """ & ItemName.Text & """ is reserved for job scan function. "
                        lblErrorMsg.Text &= "This job status cannot be deleted."
                        divError.Visible = True
                        Exit Sub
                    Else
                        ' ValidateDelete also returns False when its query fails, and the same
                        ' denial message is then shown.
                        If ValidateDelete(Key) Then
                            Desc = Desc & Key & ","
                            Purged = Purged & ItemName.Text & vbCrLf
                        Else
                            lblErrorMsg.Text &= "删除服务记录状态 '" & ItemName.Text & "' 被拒绝。 "
                            lblErrorMsg.Text &= "有服务纪录属於这状态。"
                            divError.Visible = True
                            Exit Sub
                        End If
                    End If
                End If
            Next

            ' Desc stays Nothing when no row is checked, and VB treats Nothing as equal to "", so
            ' nothing is deleted or logged.
            If Desc <> "" Then
                ' Drops the trailing comma: "3,5," becomes "3,5".
                Desc = Desc.Substring(0, Desc.Length - 1)
                strSubject = "删除以下服务记录状态 "

                If Delete(Desc, ErrMsg) Then
                    strSubject += "成功。"
                    strLog = SysLogCategory.Modification
                    ' The grid is rebound only after a successful delete, so the removed rows
                    ' disappear.
                    BindGrid()
                Else
                    strSubject += "失败。"
                    strLog = SysLogCategory.Error
                End If
                strSubject += vbCrLf & vbCrLf
                strSubject += Purged & vbCrLf & vbCrLf

                If ErrMsg <> "" Then
                    strSubject += ErrMsg
                End If

                objHelp.AddSysLog(strSubject, strLog, UserName)
            End If
        End Sub

        ''' <summary>
        ''' ItemIndex is -1 for header and footer items, which have no data key. Reserved keys get
        ''' no checkbox, matching the check in DeleteClick; other checkboxes get the setTDColor
        ''' click handler.
        ''' </summary>
        Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
            Dim chkBox As CheckBox
            If e.Item.ItemIndex >= 0 Then
                Dim key As Integer = dgItems.DataKeys(e.Item.ItemIndex)

                chkBox = e.Item.Cells(0).Controls(1)

                If key < 2 Then
                    chkBox.Visible = False
                Else
                    chkBox.Attributes.Add("onclick", "setTDColor(this)")
                End If
            End If
        End Sub

        Private Sub dgItems_SortCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgItems.SortCommand
            lblErrorMsg.Text = ""
            divError.Visible = False

            ' Clicking the current sort column flips the direction. Clicking another column sorts
            ' it ascending.
            If lblSort.Text.Equals(e.SortExpression) Then
                chkDesc.Checked = Not chkDesc.Checked
            Else
                chkDesc.Checked = False
                lblSort.Text = e.SortExpression
            End If
            BindGrid()
        End Sub

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            objHelp = New Helper
            UserName = Request.ServerVariables("REMOTE_USER")

            If Page.IsPostBack Then
                lblErrorMsg.Text = ""
                divError.Visible = False

                ' chkReload works as a one-shot flag: it is cleared before the rebind, so the next
                ' postback does not reload unless it is checked again.
                If chkReload.Checked = True Then
                    chkReload.Checked = False
                    BindGrid()
                End If
            Else
                ' Secure runs before binding because it sets column visibility and may redirect
                ' the request.
                Secure()
                AddAttributes()
                BindGrid()
            End If
        End Sub

        Private Overloads Sub Secure()
            Try
                Dim objSec As New Security

                If objSec.IsExpired Then
                    ' Response.Redirect ends the request by throwing ThreadAbortException. The
                    ' first Catch rethrows it so the general Catch does not treat the redirect as
                    ' an error.
                    Response.Redirect("../../expired.aspx")
                Else
                    trNew.Visible = objSec.GetPermission(Task.CallStatusAdd)
                    trDel.Visible = objSec.GetPermission(Task.CallStatusDelete)
                    ' The checkbox column is shown only when delete is allowed.
                    dgItems.Columns(0).Visible = trDel.Visible

                    ToggleActionTable()

                    ' Without CallStatusEdit, clearing the URL fields leaves status names as plain text.
                    If Not objSec.GetPermission(Task.CallStatusEdit) Then
                        Dim hcName As HyperLinkColumn = dgItems.Columns(1)
                        hcName.DataNavigateUrlField = ""
                        hcName.DataNavigateUrlFormatString = ""
                    End If
                End If
            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                lblErrorMsg.Text += ex.Message
                divError.Visible = True
                ' Any other failure while checking permissions sends the user to the default page.
                Response.Redirect("../../default.aspx")
            End Try
        End Sub

        Private Sub ToggleActionTable()
            ' The action table is hidden when neither the add row nor the delete row is visible.
            tblAction.Visible = (trDel.Visible Or trNew.Visible)
        End Sub

        ''' <summary>
        ''' True only when no Jobs row refers to the key. On an exception the result keeps its
        ''' default False and the error panel is shown.
        ''' </summary>
        Private Function ValidateDelete(ByVal Key As Integer) As Boolean
            Dim SQL As String
            Dim ds As DataSet

            Try
                SQL = "SELECT JobID FROM Jobs WHERE StatusID = " & Key
                ds = objHelp.GetDataSet(SQL)

                ValidateDelete = (ds.Tables(0).Rows.Count = 0)
            Catch ex As Exception
                lblErrorMsg.Text &= ex.Message
                divError.Visible = True
            End Try
        End Function

    End Class

End Namespace
