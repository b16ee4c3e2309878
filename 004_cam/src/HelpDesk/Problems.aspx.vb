' Shows problem categories in one grid and, for the selected category, its subcategories in a
' second grid. Users with the right permissions can delete the checked rows of either grid. On the
' first request, Page_Load runs Secure to set visibility by permission and then binds the category
' grid. Selecting a category stores its key in lblCatID, which BindSubCats reads to filter the
' second grid, so lblCatID must be set before BindSubCats runs. Both delete paths join the checked
' keys into one DELETE, log the outcome through AddSysLog and rebind.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports cam.Common

Namespace HelpDesk
Public Class Problems
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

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

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ' 类级别变量
    Private objHelp As Helper
    ''' <summary>
    ''' UserName and objHelp are set again in Page_Load on every request, and UserName, taken from
    ''' REMOTE_USER, goes with every system log entry.
    ''' </summary>
    Private UserName As String

    ' 功能：读取问题种类记录并把它们绑到Grid上
    ' 输入：无
    ' 返回：无
    ' 日期：.01.12.16
    Private Sub BindGrid()
        ' Loads every ProblemCats row sorted by name; on failure the log gets the message and
        ' stack trace, while the page only appends the message to lblErrorMsg.
        Dim strSQL As String
        Dim strErrMsg As String

        Try
            strSQL = "SELECT * FROM ProblemCats ORDER BY CatName"
            dgItems.DataSource = objHelp.GetDataSet(strSQL)
            dgItems.DataBind()
        Catch ex As Exception
            strErrMsg = "读取问题种类记录失败。"
            strErrMsg += vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ' 功能：读取问题记录并把它们绑到第二个Grid上
    ' 输入：无
    ' 返回：无
    ' 日期：.01.12.16
    Private Sub BindSubCats()
        Dim strSQL As String
        Dim strErrMsg As String

        Try
            strSQL = "SELECT SubCatID, SubCatName "
            strSQL &= "FROM ProblemSubCats "
            ' lblCatID carries the selected category key across post backs; non-numeric text makes
            ' CInt throw, which ends in the Catch below.
            strSQL &= "WHERE CatID = " & CInt(lblCatID.Text)
            strSQL &= " ORDER BY SubCatName"
            dgSubCats.DataSource = objHelp.GetDataSet(strSQL)
            dgSubCats.DataBind()
        Catch ex As Exception
            strErrMsg = "读取问题记录失败。"
            strErrMsg += vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(strErrMsg, SysLogCategory.Error, UserName)

            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ' 功能：删除任务
    ' 输入：
    '     ErrMsg：返回的错误信息
    ' 返回：是否删除成功
    ' 日期：.01.12.16
    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Dim objSecurity As New Security

        ' Permission is checked again on the server, so a post back from a user without delete
        ' rights is refused even if the link was posted. On refusal the delete row and checkbox
        ' column are hidden, and ToggleActionTable hides the action table when the add row is
        ' hidden too.
        If objSecurity.GetPermission(Task.ProblemCatDelete) Then
            DeleteClick()
        Else
            lblErrorMsg.Text = "删除问题种类被拒绝"
            divError.Visible = True

            trDel.Visible = False
            Me.dgItems.Columns(0).Visible = trDel.Visible
            ToggleActionTable()

            Dim strErrMsg As String = "删除问题种类被拒绝。"
            objHelp.AddSysLog(strErrMsg, SysLogCategory.Security, UserName)
        End If
    End Sub

    ' 功能：删除子类别
    ' 输入：
    ' 返回：
    ' 日期：.01.12.16
    Private Sub cmdRevoke_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRevoke.Click
        Dim objSecurity As New Security

        ' Subcategory deletion is gated by the same ProblemCatDelete task as category deletion; a
        ' refusal hides the whole subcategory panel with its checkbox column.
        If objSecurity.GetPermission(Task.ProblemCatDelete) Then
            RevokeClick()
        Else
            lblErrorMsg.Text = "删除问题被拒绝。"
            divError.Visible = True

            tblSubCat.Visible = False
            Me.dgSubCats.Columns(0).Visible = tblSubCat.Visible

            Dim strErrMsg As String = "删除问题被拒绝。"
            objHelp.AddSysLog(strErrMsg, SysLogCategory.Security, UserName)
        End If
    End Sub


    ''' <summary>
    ''' ID is a comma list such as "3,7" placed inside IN (...). The result is whatever
    ''' objHelp.Execute returns; on an exception it stays False and the message and stack trace are
    ''' appended to ErrMsg for the caller's log.
    ''' </summary>
    Private Function Delete(ByVal ID As String, ByRef ErrMsg As String) As Boolean
        Dim strSQL As String

        Try
            strSQL = "DELETE FROM ProblemCats WHERE CatID IN (" & ID & ")"
            Delete = objHelp.Execute(strSQL)
        Catch ex As Exception
            ErrMsg = ErrMsg & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    Private Sub DeleteClick()
        Dim objChk As CheckBox
        Dim dgi As DataGridItem
        Dim lnkButton As LinkButton
        Dim intID As Integer, strID As String = ""
        Dim strLog As String, strCats As String = ""
        Dim ErrMsg As String = ""
        Dim SysLogCat As SysLogCategory

        lblErrorMsg.Text = ""
        divError.Visible = False

        ' 搜集勾中的记录ID
        For Each dgi In dgItems.Items
            ' The code expects the checkbox at index 1 of the first cell and a LinkButton holding
            ' the category name at index 0 of the second cell; a different column layout makes
            ' these casts fail.
            objChk = dgi.Cells(0).Controls(1)
            lnkButton = dgi.Cells(1).Controls(0)
            intID = CInt(dgItems.DataKeys(dgi.ItemIndex))
            If objChk.Checked Then
                ' 拼凑写入日志的信息和主键
                strID &= intID & ","

                strCats &= lnkButton.Text & vbCrLf
            End If
        Next

        If strID <> "" Then
            ' Drops the trailing comma: checked keys 3 and 7 build "3,7," and leave "3,7".
            strID = strID.Substring(0, strID.Length - 1)
            strLog = "删除以下问题种类"
            ' 写入日志的信息分别为Success或者Fail
            If Delete(strID, ErrMsg) Then
                strLog &= "成功。"
                SysLogCat = SysLogCategory.Modification
            Else
                strLog &= "失败。"
                SysLogCat = SysLogCategory.Error
            End If

            strLog &= vbCrLf & vbCrLf & strCats & vbCrLf & vbCrLf
            If ErrMsg <> "" Then strLog &= ErrMsg
            objHelp.AddSysLog(strLog, SysLogCat, UserName)

            ' After rebinding, the old selected index can point past the shorter grid. For
            ' example, with five rows and row 4 selected, deleting two leaves three rows, so the
            ' index clamps to 2 and lblCatID takes that row's key. With no rows left the index
            ' becomes -1 and lblCatID falls back to 0.
            BindGrid()
            If dgItems.SelectedIndex < 0 Then
                lblCatID.Text = 0
            Else
                If dgItems.SelectedIndex > dgItems.Items.Count - 1 Then
                    dgItems.SelectedIndex = dgItems.Items.Count - 1
                End If
                If dgItems.SelectedIndex < 0 Then
                    lblCatID.Text = 0
                Else
                    lblCatID.Text = dgItems.DataKeys(dgItems.SelectedIndex)
                End If
            End If
            BindSubCats()
        End If
    End Sub

    Private Sub dgItems_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgItems.ItemCommand
        lblErrorMsg.Text = ""
        divError.Visible = False

        ' Selecting a row records its key before BindSubCats runs, and it re-applies the edit
        ' permission to the subcategory panel because Page_Load hides that panel on the first
        ' request.
        dgItems.SelectedIndex = e.Item.ItemIndex
        lblCatID.Text = dgItems.DataKeys(e.Item.ItemIndex)
        BindSubCats()

        Dim objSecurity As New Security
        tblSubCat.Visible = objSecurity.GetPermission(Task.ProblemCatEdit)
        Me.dgSubCats.Columns(0).Visible = tblSubCat.Visible
    End Sub


    Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
        ' Header and footer items have ItemIndex -1, so only data rows get the client onclick
        ' handler.
        If e.Item.ItemIndex >= 0 Then
            Dim objCheckbox As CheckBox = e.Item.Cells(0).Controls(1)
            objCheckbox.Attributes.Add("onclick", "setTDColor(this)")
        End If
    End Sub
    ''' <summary>
    ''' Same as the category grid, but the client handler also gets 'selectAll1' as an extra
    ''' argument.
    ''' </summary>
    Private Sub dgSubCats_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgSubCats.ItemDataBound
        If e.Item.ItemIndex >= 0 Then
            Dim objCheckbox As CheckBox = e.Item.Cells(0).Controls(1)
            objCheckbox.Attributes.Add("onclick", "setTDColor(this, 'selectAll1')")
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        If Page.IsPostBack Then
            ' When chkReload is checked on a post back, it is cleared and the grids are rebound.
            ' Otherwise they keep their view state. Subcategories are rebound only while a
            ' category is selected.
            If chkReload.Checked Then
                chkReload.Checked = False

                BindGrid()
                If dgItems.SelectedIndex >= 0 Then BindSubCats()
            End If
        Else
            ' Secure runs only on the first request; the visibility it sets is carried by view
            ' state on later post backs.
            Secure()

            BindGrid()

            ' Hides the subcategory panel until a category is picked, overriding what Secure set
            ' just before.
            tblSubCat.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Works like Delete, but on ProblemSubCats: a comma list of SubCatID values, False on an
    ''' exception, and error text appended to ErrMsg.
    ''' </summary>
    Private Function Revoke(ByVal SubCatID As String, ByRef ErrMsg As String) As Boolean
        Dim strSQL As String

        Try
            ' 删除子类别
            strSQL = "DELETE FROM ProblemSubCats WHERE SubCatID IN (" & SubCatID & ")"
            Revoke = objHelp.Execute(strSQL)
        Catch ex As Exception
            ErrMsg = ErrMsg & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    Private Sub RevokeClick()
        Dim objChk As CheckBox
        ' Indexing Items with SelectedIndex needs a selected category row; with -1 this line
        ' throws before anything is collected.
        Dim lnkButton As LinkButton = dgItems.Items(dgItems.SelectedIndex).Cells(1).Controls(0)
        Dim dgi As DataGridItem
        Dim intID As Integer, strID As String = ""
        Dim strLog As String, strCats As String = ""
        Dim ErrMsg As String = ""
        Dim SysLogCat As SysLogCategory

        lblErrorMsg.Text = ""
        divError.Visible = False

        ' 搜集勾中的记录ID
        For Each dgi In dgSubCats.Items
            objChk = dgi.Cells(0).Controls(1)
            intID = CInt(dgSubCats.DataKeys(dgi.ItemIndex))
            If objChk.Checked Then
                ' 拼凑写入日志的信息和主键
                strID &= intID & ","
                ' The subcategory name for the log is read from the text of the second cell.
                strCats &= dgi.Cells(1).Text & vbCrLf
            End If
        Next

        If strID <> "" Then
            strID = strID.Substring(0, strID.Length - 1)
            strLog = "删除以下问题"
            ' 写入日志的信息分别为Success或者Fail
            If Revoke(strID, ErrMsg) Then
                strLog &= "成功。"
                SysLogCat = SysLogCategory.Modification
                BindSubCats()
            Else
                strLog &= "失败。"
                SysLogCat = SysLogCategory.Error
            End If

            strLog &= vbCrLf & vbCrLf & strCats & vbCrLf & vbCrLf
            If ErrMsg <> "" Then strLog &= ErrMsg
            objHelp.AddSysLog(strLog, SysLogCat, UserName)
        End If
    End Sub

    ' 功能：判断是否过期，根据任务设置控件属性
    Private Sub Secure()
        Try
            Dim objSecurity As New Security

            If objSecurity.IsExpired() Then
                Response.Redirect("../../expired.aspx")
            Else
                ' 增加一个问题种类的权限
                Me.trNew.Visible = objSecurity.GetPermission(Task.ProblemCatAdd)
                ' 删除权限
                trDel.Visible = objSecurity.GetPermission(Task.ProblemCatDelete)
                ' The checkbox column follows the delete row, so rows can only be checked by users
                ' who may delete them.
                dgItems.Columns(0).Visible = trDel.Visible

                ' 编辑权限
                dgItems.Columns(2).Visible = objSecurity.GetPermission(Task.ProblemCatEdit)

                ' 修改子类别的权限
                tblSubCat.Visible = objSecurity.GetPermission(Task.ProblemCatEdit)
                ' Sets the subcategory checkboxes from the edit permission, as in
                ' dgItems_ItemCommand.
                dgSubCats.Columns(0).Visible = tblSubCat.Visible

                ToggleActionTable()

                ' 没有编辑权限
                If Not dgItems.Columns(2).Visible Then
                    ' 链接有编辑页面，去掉该链接
                    Dim hlyColumn As HyperLinkColumn = dgSubCats.Columns(1)

                    ' Without edit permission, clearing both URL settings leaves the subcategory
                    ' names without links to the edit page.
                    hlyColumn.DataNavigateUrlField = ""
                    hlyColumn.DataNavigateUrlFormatString = ""
                End If
            End If
        Catch ex As System.Threading.ThreadAbortException
            ' Response.Redirect ends the request by raising ThreadAbortException; rethrowing it
            ' keeps the redirect from being handled as an ordinary error below.
            Throw
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
            Response.Redirect("../../default.aspx")
        End Try
    End Sub

    Private Sub ToggleActionTable()
        ' The action table stays visible when either the add row or the delete row is visible.
        tblCat.Visible = trDel.Visible Or trNew.Visible
    End Sub
End Class
End Namespace
