' Lists the rows of the SI table in a data grid, along with a per-row job count, and lets users
' sort the grid and delete checked rows. On the first request Page_Load runs Secure, AddAttributes
' and BindGrid in that order. On a postback it rebinds only when chkReload is ticked. The sort
' column and direction carry across postbacks in lblSort and chkDesc, which BindGrid reads to
' build its ORDER BY. A delete goes from DeleteClick through ValidateDelete for each checked row,
' then Delete, then a system log entry; any error text is appended to lblErrorMsg and shown by
' making divError visible.
Imports System.Web.UI.WebControls

Namespace HelpDesk
  Public Class SI : Inherits System.Web.UI.Page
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
    ''' Created anew in Page_Load on every request, before any event handler runs; all data access
    ''' and logging go through it.
    ''' </summary>
    Private objHelp As Helper
    ''' <summary>
    ''' Taken from the REMOTE_USER server variable and recorded with every log entry.
    ''' </summary>
    Private UserName As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
      'CODEGEN: This method call is required by the Web Form Designer
      'Do not modify it using the code editor.
      InitializeComponent()
    End Sub

#End Region

    Private Sub AddAttributes()
      ' The click posts back only if the client-side checkDelete returns true; returning false
      ' cancels it.
      cmdDelete.Attributes.Add("onclick", "return checkDelete();")
      cmdDelete.Attributes.Add("style", "width:100%")
    End Sub

    Private Sub BindGrid()
      Dim sStatement As String
      Dim dsData As DataSet

      Try
        sStatement = "SELECT SI.*, "
        ' NULLIF turns a zero count into NULL, so a row with 3 jobs shows 3 and a row with none
        ' shows an empty cell instead of 0.
        sStatement &= "NULLIF((SELECT COUNT(*) FROM Jobs WHERE SID = SI.SID), 0) AS JobCount "
        sStatement &= "FROM SI "
        ' lblSort.Text holds the expression last chosen in dgItems_SortCommand; " DESC" is
        ' appended below when chkDesc is checked.
        sStatement &= "ORDER BY " & lblSort.Text

        If chkDesc.Checked Then
          sStatement &= " DESC"
        End If

        dsData = objHelp.GetDataSet(sStatement)

        dgItems.DataSource = dsData

        dgItems.DataBind()
      Catch ex As Exception
        Dim sMsg As String

        sMsg = "读取服务供货商记录失败。"
        sMsg &= vbCrLf & vbCrLf
        sMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace

        ' The log gets the full message and stack trace, while the user sees only ex.Message,
        ' appended to any earlier text.
        Call objHelp.AddSysLog(sMsg, SysLogCategory.Error, _
                               UserName)

        lblErrorMsg.Text &= ex.Message

        divError.Visible = True
      End Try
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
      Dim objSecurity As Security

      objSecurity = New Security
      ' Permission is checked again at click time, not just when the page first loads; on denial
      ' the delete row and checkbox column are hidden.
      If objSecurity.GetPermission(Task.SIDelete) Then
        Call DeleteClick()
      Else
        lblErrorMsg.Text = "删除服务供货商被拒绝"
        divError.Visible = True
        trDel.Visible = False
        dgItems.Columns(0).Visible = trDel.Visible
        Call ToggleActionTable()
        Call objHelp.AddSysLog("删除服务供货商被拒绝。", SysLogCategory.Security, _
                               UserName)
      End If
    End Sub

    ''' <summary>
    ''' nID is a comma-separated key list, e.g. "4,7" gives DELETE FROM SI WHERE SID IN (4,7). On an
    ''' exception the function returns False and ErrMsg carries the details.
    ''' </summary>
    Private Function Delete(ByVal nID As String, ByRef ErrMsg As String) As Boolean
      Dim sStatement As String

      Try
        sStatement = "DELETE FROM SI WHERE SID IN (" & nID & ")"

        Return objHelp.Execute(sStatement)
      Catch ex As Exception
        ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace

        lblErrorMsg.Text &= ex.Message
        divError.Visible = True
      End Try
    End Function

    Private Sub DeleteClick()
      Dim chkDel As CheckBox
      Dim ErrMsg As String = ""
      Dim _objIDDel As String
      Dim _objNameDel As String

      lblErrorMsg.Text = ""
      divError.Visible = False

      For Each dgItem As DataGridItem In dgItems.Items
        ' The checkbox is control index 1 in the first cell, the same index dgItems_ItemDataBound
        ' uses.
        chkDel = dgItem.Cells(0).Controls(1)
        Dim lnkNav As HyperLink = dgItem.Cells(1).Controls(0)
        Dim key As Integer = CInt(dgItems.DataKeys(dgItem.ItemIndex))

        If chkDel.Checked Then
          ' The first checked row that still has jobs aborts the whole operation, so rows already
          ' collected are not deleted either.
          If ValidateDelete(key) Then
            _objIDDel &= key & ","
            _objNameDel &= lnkNav.Text & vbCrLf
          Else
            lblErrorMsg.Text &= "删除服务供货商 '" & lnkNav.Text & "' 被拒绝。 "
            lblErrorMsg.Text &= "有服务纪录属於这服务供货商。"

            divError.Visible = True

            Exit Sub
          End If
        End If
      Next

      If _objIDDel <> "" Then
        Dim eType As SysLogCategory
        Dim msg As String

        ' Drops the trailing comma, e.g. "4,7," becomes "4,7".
        _objIDDel = _objIDDel.Substring(0, _objIDDel.Length - 1)

        msg = "删除以下服务供货商"

        If Delete(_objIDDel, ErrMsg) Then
          msg &= "成功。"
          eType = SysLogCategory.Modification

          ' Rebinds only on success, so the grid drops the removed rows.
          BindGrid()
        Else
          msg &= "失败。"
          eType = SysLogCategory.Error
        End If

        msg &= vbCrLf & vbCrLf
        msg &= _objNameDel
        msg &= vbCrLf & vbCrLf

        If ErrMsg <> "" Then
          msg &= ErrMsg
        End If

        ' The entry lists the names of every row in the attempted delete, whether it succeeded or
        ' failed.
        Call objHelp.AddSysLog(msg, eType, UserName)
      End If
    End Sub
    Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
      ' Header and footer items have ItemIndex -1 and hold no checkbox.
      If e.Item.ItemIndex >= 0 Then
        Dim chkDel As CheckBox = CType(e.Item.Cells(0).Controls(1), CheckBox)

        chkDel.Attributes.Add("onclick", "setTDColor(this)")
      End If
    End Sub

    Private Sub dgItems_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgItems.SortCommand
      lblErrorMsg.Text = ""
      divError.Visible = False

      ' Clicking the current sort column flips the direction; a new column starts ascending.
      If lblSort.Text.Equals(e.SortExpression) Then
        chkDesc.Checked = Not chkDesc.Checked
      Else
        chkDesc.Checked = False
        lblSort.Text = e.SortExpression
      End If

      Call BindGrid()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      objHelp = New Helper
      UserName = Request.ServerVariables("REMOTE_USER")

      If Page.IsPostBack Then
        lblErrorMsg.Text = ""
        divError.Visible = False

        If chkReload.Checked Then
          ' Cleared so that later postbacks skip the rebind unless the box is ticked again.
          chkReload.Checked = False

          Call BindGrid()
        End If
      Else
        ' Secure must run before BindGrid, because it may redirect an expired session and it sets
        ' which columns are visible.
        Call Secure()
        Call AddAttributes()
        Call BindGrid()
      End If
    End Sub

    Private Sub Secure()
      Try
        Dim objSecurity As New Security

        If objSecurity.IsExpired() Then
          Response.Redirect("../../expired.aspx")
        Else
          trNew.Visible = objSecurity.GetPermission(Task.SIAdd)
          trDel.Visible = objSecurity.GetPermission(Task.SIDelete)
          dgItems.Columns(0).Visible = trDel.Visible

          Call ToggleActionTable()

          If Not objSecurity.GetPermission(Task.SIEdit) Then
            ' Without edit permission, blank navigate-URL settings render names as plain text
            ' instead of links.
            Dim DataGridColumn As HyperLinkColumn = CType(dgItems.Columns(1), HyperLinkColumn)
            DataGridColumn.DataNavigateUrlField = ""
            DataGridColumn.DataNavigateUrlFormatString = ""
          End If
        End If
      Catch exp As System.Threading.ThreadAbortException
        ' Response.Redirect ends the request by raising ThreadAbortException; rethrowing it keeps
        ' the general handler below from turning the expired redirect into a redirect to
        ' default.aspx.
        Throw
      Catch exp As Exception
        lblErrorMsg.Text &= exp.Message
        divError.Visible = True
        Response.Redirect("../../default.aspx")
      End Try
    End Sub

    Private Sub ToggleActionTable()
      ' The action table is hidden when neither the add row nor the delete row is shown.
      tblAction.Visible = (trDel.Visible Or trNew.Visible)
    End Sub

    Private Function ValidateDelete(ByVal Key As Integer) As Boolean
      Dim dsData As DataSet
      Dim sStatement As String

      Try
        sStatement = "SELECT JobID FROM Jobs WHERE SID = " & _
                     Key

        dsData = objHelp.GetDataSet(sStatement)

        ' True only when no Jobs row references Key; if the query throws, the function returns
        ' False and the delete is refused.
        Return dsData.Tables(0).Rows.Count = 0
      Catch exp As Exception
        lblErrorMsg.Text &= exp.Message
        divError.Visible = True
      End Try
    End Function
  End Class
End Namespace
