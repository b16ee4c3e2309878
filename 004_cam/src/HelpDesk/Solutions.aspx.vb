' Manages a two-level list of solution categories and their subcategories on one web page.
' Page_Load builds the category grid on the first request, and Secure uses the user's permissions
' to decide which add, delete, edit and subcategory controls appear. Later postbacks keep what was
' bound earlier and rebind only when the reload box arrives checked. Selecting a category row
' stores its key in lblCatID, which BindSubCats reads to fill the subcategory grid, so lblCatID
' must be set before that call. Deletions gather the checked rows into one comma-separated key
' list, run a single DELETE, and record the outcome through objHelp.AddSysLog under the requesting
' user's name.
Imports System.Web.UI.WebControls

Namespace HelpDesk
    Public Class Solutions
        Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub
        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

        Protected WithEvents cmdDelete As System.Web.UI.WebControls.LinkButton
        Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
        Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
        Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
        Protected WithEvents cmdRevoke As System.Web.UI.WebControls.LinkButton
        Protected WithEvents trNew As System.Web.UI.HtmlControls.HtmlTableRow
        Protected WithEvents trDel As System.Web.UI.HtmlControls.HtmlTableRow
        Protected WithEvents tblSubCat As System.Web.UI.HtmlControls.HtmlGenericControl
        Protected WithEvents tblCat As System.Web.UI.HtmlControls.HtmlTable
        Protected WithEvents dgSubCats As System.Web.UI.WebControls.DataGrid
        Protected WithEvents lblCatID As System.Web.UI.WebControls.Label
        Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

#End Region

        ''' <summary>
        ''' Created anew in Page_Load on every request; postback event handlers run after Load, so
        ''' they can use it for queries, deletes and log entries.
        ''' </summary>
        Private objHelp As Helper
        ''' <summary>
        ''' Read from the REMOTE_USER server variable and passed as the user on each log entry this
        ''' page writes.
        ''' </summary>
        Private UserName As String

        ''' <summary>
        ''' Fills the category grid with all rows of SolutionCats sorted by name. A failure is
        ''' logged with its message and stack trace, and only the message is appended to the on-page
        ''' error text, so the page still renders.
        ''' </summary>
        Private Sub BindGrid()
            Dim strSQL As String

            Try
                strSQL = "SELECT * FROM SolutionCats ORDER BY CatName"
                dgItems.DataSource = objHelp.GetDataSet(strSQL)
                dgItems.DataBind()
            Catch exp As Exception
                Dim strMsg As String

                strMsg = "读取解决方案种类记录失败。"
                strMsg &= vbNewLine & vbNewLine
                strMsg &= exp.Message & vbNewLine & vbNewLine & exp.StackTrace
                objHelp.AddSysLog(strMsg, SysLogCategory.Error, UserName)

                lblErrorMsg.Text &= exp.Message
                divError.Visible = True
            End Try
        End Sub

        ''' <summary>
        ''' Lists the subcategories of the category whose ID is held in lblCatID. CInt throws if
        ''' that label holds no number; like a query failure, this lands in the Catch and is logged
        ''' and shown.
        ''' </summary>
        Private Sub BindSubCats()
            Dim strSQL As String

            Try
                strSQL = "SELECT SubCatID, SubCatName "
                strSQL &= "FROM SolutionSubCats "
                strSQL &= "WHERE CatID = " & CInt(lblCatID.Text)
                strSQL &= " ORDER BY SubCatName"
                dgSubCats.DataSource = objHelp.GetDataSet(strSQL)
                dgSubCats.DataBind()
            Catch exp As Exception
                Dim strMsg As String

                strMsg = "读取解决方案记录失败。"
                strMsg &= vbNewLine & vbNewLine
                strMsg &= exp.Message & vbNewLine & vbNewLine & exp.StackTrace
                objHelp.AddSysLog(strMsg, SysLogCategory.Error, UserName)

                lblErrorMsg.Text &= exp.Message
                divError.Visible = True
            End Try
        End Sub

        Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
            Dim objSecure As Security

            objSecure = New Security
            ' Permission is checked again when the button is clicked, not only when Secure hid the
            ' controls.
            If objSecure.GetPermission(Task.SolutionCatDelete) Then
                DeleteClick()
            Else
                lblErrorMsg.Text = "删除解决方案种类被拒绝"
                divError.Visible = True

                ' On denial the delete row and checkbox column are hidden, and ToggleActionTable
                ' then hides the whole action table if the add row is hidden too.
                trDel.Visible = False
                dgItems.Columns(0).Visible = trDel.Visible
                ToggleActionTable()

                Dim strMsg As String

                strMsg = "删除解决方案种类被拒绝。"
                objHelp.AddSysLog(strMsg, SysLogCategory.Security, UserName)
            End If
        End Sub

        Private Sub cmdRevoke_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRevoke.Click
            Dim objSecure As Security

            objSecure = New Security
            ' Subcategory deletion is gated by the same SolutionCatDelete task as category
            ' deletion; denial hides the subcategory table together with its checkbox column.
            If objSecure.GetPermission(Task.SolutionCatDelete) Then
                RevokeClick()
            Else
                lblErrorMsg.Text = "删除解决方案被拒绝"
                divError.Visible = True

                tblSubCat.Visible = False
                dgSubCats.Columns(0).Visible = tblSubCat.Visible

                Dim strMsg As String

                strMsg = "删除解决方案被拒绝。"
                objHelp.AddSysLog(strMsg, SysLogCategory.Security, UserName)
            End If
        End Sub

        ''' <summary>
        ''' Runs one DELETE for a comma-separated list of CatIDs, so "3,7" gives WHERE CatID IN
        ''' (3,7). Returns Execute's result; on an exception the result stays at its default False,
        ''' and the error text is appended to ErrMsg for the caller's log entry as well as shown on
        ''' the page.
        ''' </summary>
        Private Function Delete(ByVal ID As String, ByRef ErrMsg As String) As Boolean
            Dim strSQL As String

            Try
                strSQL = "DELETE FROM SolutionCats WHERE CatID IN (" & ID & ")"
                Delete = objHelp.Execute(strSQL)
            Catch exp As Exception
                ErrMsg = ErrMsg & exp.Message & vbNewLine & vbNewLine & exp.StackTrace
                lblErrorMsg.Text &= exp.Message
                divError.Visible = True
            End Try
        End Function

        Private Sub DeleteClick()
            Dim chkDel As CheckBox
            Dim lnkBtn As LinkButton
            Dim itmTemp As DataGridItem
            Dim ID, KeyField, IDList, ErrMsg, Msg As String
            Dim SysLogCat As SysLogCategory

            ' Clears earlier error output so only this delete's errors appear.
            ErrMsg = ""
            lblErrorMsg.Text = ""
            divError.Visible = False

            For Each itmTemp In dgItems.Items
                ' The checkbox must be the control at index 1 of the first cell, the same index
                ' dgItems_ItemDataBound uses, and the category name is taken from the link button
                ' in the second cell.
                chkDel = CType(itmTemp.Cells(0).Controls(1), CheckBox)
                lnkBtn = CType(itmTemp.Cells(1).Controls(0), LinkButton)

                ' CInt turns the key into an integer before it is joined back into text. With rows
                ' keyed 3 and 7 checked, KeyField becomes "3,7," and the trailing comma is cut
                ' below.
                ID = CInt(dgItems.DataKeys(itmTemp.ItemIndex))
                If chkDel.Checked Then
                    KeyField = KeyField & ID & ","
                    IDList = IDList & lnkBtn.Text & vbNewLine
                End If
            Next

            ' When nothing is checked, nothing is deleted, logged or rebound.
            If Not KeyField = "" Then
                KeyField = KeyField.Substring(0, KeyField.Length - 1)

                Msg = "删除以下解决方案种类"
                ' The outcome picks the log category; in both cases the entry carries the list of
                ' names and any error text.
                If Delete(KeyField, ErrMsg) Then
                    Msg = Msg & "成功。"
                    SysLogCat = SysLogCategory.Modification
                Else
                    Msg = Msg & "失败。"
                    SysLogCat = SysLogCategory.Error
                End If

                Msg = Msg & vbNewLine & vbNewLine & IDList & vbNewLine & vbNewLine
                If Not ErrMsg = "" Then
                    Msg = Msg & ErrMsg
                End If

                objHelp.AddSysLog(Msg, SysLogCat, UserName)

                ' The grid is rebound whether or not the delete succeeded, and the subcategory
                ' grid is then refreshed for whichever category is now selected.
                BindGrid()
                ' Rebinding after a delete can leave SelectedIndex past the end of the shorter
                ' list, so it is clamped to the last row. With no selection, or no row left, CatID
                ' 0 is used for the subcategory query.
                If dgItems.SelectedIndex > dgItems.Items.Count - 1 Then dgItems.SelectedIndex = dgItems.Items.Count - 1
                If dgItems.SelectedIndex < 0 Then
                    lblCatID.Text = CInt(0)
                Else
                    lblCatID.Text = CType(dgItems.DataKeys(dgItems.SelectedIndex), String)
                End If
                BindSubCats()
            End If
        End Sub

        ''' <summary>
        ''' Any command raised from a category row selects that row, stores its key in lblCatID and
        ''' lists its subcategories. The subcategory table appears only for users with the
        ''' SolutionCatEdit task.
        ''' </summary>
        Private Sub dgItems_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgItems.ItemCommand
            Dim objSecure As Security

            lblErrorMsg.Text = ""
            divError.Visible = False

            dgItems.SelectedIndex = e.Item.ItemIndex
            lblCatID.Text = CType(dgItems.DataKeys(e.Item.ItemIndex), String)
            BindSubCats()

            objSecure = New Security
            tblSubCat.Visible = objSecure.GetPermission(Task.SolutionCatEdit)
            dgSubCats.Columns(0).Visible = tblSubCat.Visible
        End Sub

        Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
            ' Header and footer items have ItemIndex -1, so only data rows get the onclick script
            ' call.
            If e.Item.ItemIndex >= 0 Then
                Dim chkDel As CheckBox

                chkDel = CType(e.Item.Cells(0).Controls(1), CheckBox)
                chkDel.Attributes.Add("onclick", "setTDColor(this)")
            End If
        End Sub

        Private Sub dgSubCats_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgSubCats.ItemDataBound
            If e.Item.ItemIndex >= 0 Then
                Dim chkDel As CheckBox

                chkDel = CType(e.Item.Cells(0).Controls(1), CheckBox)
                ' Same as for the category grid, but the script call passes 'selectAll1' as a
                ' second argument.
                chkDel.Attributes.Add("onclick", "setTDColor(this, 'selectAll1')")
            End If
        End Sub

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            'Put user code to initialize the page here
            objHelp = New Helper
            UserName = Request.ServerVariables("REMOTE_USER")

            ' On postback nothing is reloaded unless chkReload arrives checked. It is cleared
            ' first so later postbacks do not reload again unless it is checked anew.
            ' Subcategories are reloaded only while a category is selected, because BindSubCats
            ' depends on lblCatID.
            If Page.IsPostBack Then
                If chkReload.Checked Then
                    chkReload.Checked = False
                    BindGrid()
                    If dgItems.SelectedIndex >= 0 Then BindSubCats()
                End If
            Else
                ' Secure may redirect away before anything is bound. The subcategory table is
                ' hidden afterwards because no category is selected yet, even if Secure showed it.
                Secure()
                BindGrid()
                tblSubCat.Visible = False
            End If
        End Sub

        ''' <summary>
        ''' Counterpart of Delete for SolutionSubCats, taking a comma-separated SubCatID list, with
        ''' the same return value and error handling.
        ''' </summary>
        Private Function Revoke(ByVal SubCatID As String, ByRef ErrMsg As String) As Boolean
            Dim strSQL As String

            Try
                strSQL = "DELETE FROM SolutionSubCats WHERE SubCatID IN (" & SubCatID & ")"
                Revoke = objHelp.Execute(strSQL)
            Catch exp As Exception
                ErrMsg = ErrMsg & exp.Message & vbNewLine & vbNewLine & exp.StackTrace
                lblErrorMsg.Text &= exp.Message
                divError.Visible = True
            End Try
        End Function

        Private Sub RevokeClick()
            Dim chkDel As CheckBox
            Dim lnkBtn As LinkButton
            Dim itmTemp As DataGridItem
            Dim ID, KeyField, IDList, ErrMsg, Msg As String
            Dim SysLogCat As SysLogCategory

            lnkBtn = CType(dgItems.Items(dgItems.SelectedIndex).Cells(1).Controls(0), LinkButton)
            ErrMsg = ""
            lblErrorMsg.Text = ""
            divError.Visible = False

            ' Builds the key list and the logged names the same way DeleteClick does, here from
            ' the subcategory grid.
            For Each itmTemp In dgSubCats.Items
                chkDel = CType(itmTemp.Cells(0).Controls(1), CheckBox)
                ID = CInt(dgSubCats.DataKeys(itmTemp.ItemIndex))
                If chkDel.Checked Then
                    KeyField = KeyField & ID & ","
                    IDList = IDList & itmTemp.Cells(1).Text & vbNewLine
                End If
            Next

            If Not KeyField = "" Then
                KeyField = KeyField.Substring(0, KeyField.Length - 1)

                Msg = "删除以下解决方案"
                If Revoke(KeyField, ErrMsg) Then
                    Msg = Msg & "成功。"
                    SysLogCat = SysLogCategory.Modification
                    ' Only a successful delete rebinds the subcategory grid; on failure the grid
                    ' keeps its rows and checks.
                    BindSubCats()
                Else
                    Msg = Msg & "失败。"
                    SysLogCat = SysLogCategory.Error
                End If

                Msg = Msg & vbNewLine & vbNewLine & IDList & vbNewLine & vbNewLine
                If Not ErrMsg = "" Then
                    Msg = Msg & ErrMsg
                End If

                objHelp.AddSysLog(Msg, SysLogCat, UserName)
            End If
        End Sub

        ''' <summary>
        ''' Sets control visibility from the user's task permissions: the add row, the delete row
        ''' with its checkbox column, the edit column, and the subcategory table with its checkbox
        ''' column.
        ''' </summary>
        Private Sub Secure()
            Dim objSecure As Security
            Dim colTemp As HyperLinkColumn

            Try
                objSecure = New Security
                If objSecure.IsExpired Then
                    ' Redirect ends the request by raising ThreadAbortException, which the first
                    ' Catch below passes on, so the page is not rendered.
                    Response.Redirect("../../expired.aspx")
                Else
                    trNew.Visible = objSecure.GetPermission(Task.SolutionCatAdd)
                    trDel.Visible = objSecure.GetPermission(Task.SolutionCatDelete)
                    dgItems.Columns(0).Visible = trDel.Visible
                    dgItems.Columns(2).Visible = objSecure.GetPermission(Task.SolutionCatEdit)

                    tblSubCat.Visible = objSecure.GetPermission(Task.SolutionCatEdit)
                    dgSubCats.Columns(0).Visible = tblSubCat.Visible
                    ToggleActionTable()

                    ' Without edit permission, the subcategory name column loses its URL field and
                    ' format, so its names are not bound to a navigation target.
                    If Not dgItems.Columns(2).Visible Then
                        colTemp = CType(dgSubCats.Columns(1), HyperLinkColumn)
                        colTemp.DataNavigateUrlField = ""
                        colTemp.DataNavigateUrlFormatString = ""
                    End If
                End If
            Catch exp As System.Threading.ThreadAbortException
                Throw
            Catch exp As Exception
                ' Any other failure shows the message and sends the user to the site's default
                ' page.
                lblErrorMsg.Text &= exp.Message
                divError.Visible = True
                Response.Redirect("../../default.aspx")
            End Try
        End Sub

        Private Sub ToggleActionTable()
            ' The action table stays visible while at least one of the add and delete rows is
            ' visible, so callers must change those rows before calling this.
            tblCat.Visible = trDel.Visible Or trNew.Visible
        End Sub

    End Class
End Namespace
