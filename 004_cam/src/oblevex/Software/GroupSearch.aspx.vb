' Lists software groups in a paged, sortable grid with member-software and computer counts,
' license totals and remaining licenses, and lets a permitted user authorize, deauthorize or
' delete the checked groups. Page_Load creates the Helper and reads the user name before any
' postback handler runs, and all data access and logging go through that Helper. Each action
' handler checks a Security permission, collects the checked group keys with GetIDs and their
' names with GetNames, then runs an UPDATE or DELETE. It logs the outcome and rebinds the grid on
' success. The sort column and its direction are kept in lblSort and chkDesc between postbacks.
Imports cam
Imports System.Web.UI.WebControls

Namespace Global.oblevex.Software
Public Class GroupSearch
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Created afresh in Page_Load on every request; every query, update and log entry in this page
    ''' uses it.
    ''' </summary>
    Private objHelp As Helper

    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Its text is appended directly after ORDER BY in BindGrid, so it must hold a valid column
    ''' expression; chkDesc adds the direction.
    ''' </summary>
    Protected WithEvents lblSort As System.Web.UI.WebControls.Label
    Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
    ''' <summary>
    ''' When it arrives checked on a postback, Page_Load unchecks it and rebinds the grid; otherwise
    ''' a postback does not rebind.
    ''' </summary>
    Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdDeauthorize As System.Web.UI.WebControls.LinkButton
    Protected WithEvents cmdAuthorized As System.Web.UI.WebControls.LinkButton
    Protected WithEvents cmdDelete As System.Web.UI.WebControls.LinkButton
    Protected WithEvents trAddNew As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trDelete As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trAuthorize As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents tblAction As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents trDeauthorize As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents chkDesc As System.Web.UI.WebControls.CheckBox
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Taken from REMOTE_USER and attached to every log entry and alert mail.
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

    ''' <summary>
    ''' The onclick scripts return their result, so a false result from checkDelete or
    ''' checkAuthorize stops the postback; both authorization buttons share the same check.
    ''' </summary>
    Private Sub AddAttributes()
        cmdDelete.Attributes.Add("style", "width:100%")
        cmdDelete.Attributes.Add("onclick", "return checkDelete()")

        cmdAuthorized.Attributes.Add("onclick", "return checkAuthorize()")
        cmdAuthorized.Attributes.Add("style", "width:100%")

        cmdDeauthorize.Attributes.Add("onclick", "return checkAuthorize()")
        cmdDeauthorize.Attributes.Add("style", "width:100%")
    End Sub

    ''' <summary>
    ''' Builds one log entry for the whole batch: the action word, success or failure, the checked
    ''' names, and any exception text.
    ''' </summary>
    Private Sub Authorize(ByVal IsAuthorized As Boolean)
        'get ID list
        Dim nID As String = GetIDs()
        Dim sName As String = GetNames()
        Dim ErrMsg As String
        Dim LogMsg As String

        lblErrorMsg.Text = ""
        divError.Visible = False

        ' An empty list means nothing was checked, so nothing is updated, logged or mailed.
        If nID <> "" Then
            ' LogMsg starts as Nothing, which VB concatenation treats as an empty string.
            If IsAuthorized Then LogMsg &= "允许"
            If Not IsAuthorized Then LogMsg &= "不允许"
            LogMsg &= "以下软件群组"

            Dim LogType As SysLogCategory
            ' ErrMsg is filled only when SaveAuthorization catches an exception.
            If SaveAuthorization(nID, IsAuthorized, ErrMsg) Then
                LogMsg &= "成功"
                LogType = SysLogCategory.Modification
                ' Rebinding only on success refreshes the approved state and license columns; on
                ' failure the grid keeps the user's checks.
                Call BindGrid()
            Else
                LogType = SysLogCategory.Error
                LogMsg &= "失败"
            End If

            LogMsg &= vbCrLf & vbCrLf
            LogMsg &= sName & vbCrLf

            If ErrMsg <> "" Then LogMsg &= ErrMsg
            objHelp.AddSysLog(LogMsg, LogType, UserName)

            ' The alert goes out only when the update succeeded.
            If LogType = SysLogCategory.Modification Then
                If IsAuthorized Then Call SendMail(sName, "允许") Else Call SendMail(sName, "不允许")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Available is worked out per approval state: unapproved with CAL 10 and 12 computers gives
    ''' -2; approved with CAL 0 gives NULL (unlimited); approved with CAL 5 and 3 computers gives 5
    ''' in CALValue and 2 in Available.
    ''' </summary>
    Private Sub BindGrid()
        Dim objErr As New [Error]("Bind Grid")
        Dim dsData As DataSet
        Dim sSQL As String
        Dim ex As Exception
        Dim sMsg As String

        Try
            sSQL = "SELECT "
            sSQL += "Groups.*, "
            ' NULLIF turns a zero count into NULL so the grid shows a blank cell instead of 0.
            sSQL += "NULLIF(MemberCount, 0) AS MemberCount,"
            sSQL += "ComputerCount, "
            sSQL += "CASE Approved WHEN 1 THEN NULLIF(CAL, 0) END AS CALValue, "
            sSQL += "CASE Approved WHEN 1 THEN 'yes' END AS IsApproved, "
            sSQL += "CASE Approved "
            sSQL += "WHEN 0 THEN CAL - ComputerCount "
            sSQL += "WHEN 1 THEN CASE CAL WHEN 0 THEN NULL ELSE CAL - ComputerCount END "
            sSQL += "END AS Available "
            ' The LEFT JOIN keeps groups with no software; for them both counts are NULL, so
            ' Available is NULL too.
            sSQL += "FROM SoftwareGroups Groups LEFT OUTER JOIN ("
            sSQL += "SELECT GroupID, "
            sSQL += "COUNT(DISTINCT Apps.SoftwareID) AS MemberCount, "
            sSQL += "COUNT(DISTINCT Coms.ComputerID) AS ComputerCount "
            ' Counting from Software with a left join means software with no installations still
            ' counts as a member, adding nothing to ComputerCount.
            sSQL += "FROM Software Apps LEFT OUTER JOIN "
            sSQL += "ComputerSoftware Coms ON Apps.SoftwareID = Coms.SoftwareID "
            sSQL += "GROUP BY GroupID "
            sSQL += ") AS Installed ON Groups.GroupID = Installed.GroupID "

            sSQL &= "ORDER BY " & lblSort.Text
            If chkDesc.Checked Then sSQL &= " DESC"

            dsData = objHelp.GetDataSet(sSQL)
            With dgItems
                ' Paging is switched on only when the rows exceed one page, so small result sets
                ' show no pager.
                .AllowPaging = dsData.Tables(0).Rows.Count > .PageSize
                .DataSource = dsData
                .DataBind()
            End With
        Catch ex
            sMsg = "读取软件群组纪录失败。"
            sMsg &= vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' On denial both authorization rows are hidden, and the action table and checkbox column are
    ''' recomputed from the rows still visible, before the attempt is logged as a security event.
    ''' </summary>
    Private Sub cmdAuthorized_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAuthorized.Click
        Dim objSec As New Security
        If objSec.GetPermission(Task.SoftwareAuthorization) Then
            Call Authorize(True)
        Else
            lblErrorMsg.Text = "允许软件被拒绝"
            divError.Visible = True

            trAuthorize.Visible = False
            trDeauthorize.Visible = False
            Call ToggleActionTable()
            Call ToggleColumn0()

            Dim Msg As String

            Msg = "允许软件被拒绝。"
            objHelp.AddSysLog(Msg, SysLogCategory.Security, UserName)
        End If
    End Sub

    Private Sub cmdDeauthorize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeauthorize.Click
        Dim objSec As New Security
        If objSec.GetPermission(Task.SoftwareAuthorization) Then
            Call Authorize(False)
        Else
            lblErrorMsg.Text = "不允许软件被拒绝"
            divError.Visible = True

            trAuthorize.Visible = False
            trDeauthorize.Visible = False
            Call ToggleActionTable()
            Call ToggleColumn0()

            Dim Msg As String

            Msg = "不允许软件被拒绝。"
            objHelp.AddSysLog(Msg, SysLogCategory.Security, UserName)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the authorization handlers, a denied delete is shown but not written to the system
    ''' log.
    ''' </summary>
    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Dim objSec As New Security
        If objSec.GetPermission(Task.SoftwareGroupDelete) Then
            Call DeleteClick()
        Else
            lblErrorMsg.Text = "删除软件群组被拒绝"
            divError.Visible = True

            trDelete.Visible = False
            Call ToggleActionTable()
            Call ToggleColumn0()
        End If
    End Sub

    ''' <summary>
    ''' Returns the Helper's result; after a caught exception the function falls through and returns
    ''' False, with the exception text added to ErrMsg.
    ''' </summary>
    Private Function Delete(ByVal nID As String, ByRef ErrMsg As String) As Boolean
        Dim objErr As New [Error]("Delete")

        Try
            Dim sSQL As String
            sSQL = "DELETE FROM SoftwareGroups WHERE GroupID IN (" & nID & ")"
            Return objHelp.Execute(sSQL)
        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' GetIDs(True) checks each checked group and returns an empty list if any of them still owns
    ''' software, so the whole batch is abandoned.
    ''' </summary>
    Private Sub DeleteClick()
        Dim nID As String
        Dim ErrMsg As String
        Dim LogMsg As String

        lblErrorMsg.Text = ""
        divError.Visible = False

        nID = GetIDs(True)
        If nID <> "" Then
            LogMsg = "删除以下软件群组"
            ' Names are read from the same checked rows, so they match the keys passed to Delete.
            Dim sName As String = GetNames()
            Dim LogType As SysLogCategory
            If Delete(nID, ErrMsg) Then
                LogMsg &= "成功"
                LogType = SysLogCategory.Modification
                Call BindGrid()
            Else
                LogType = SysLogCategory.Error
                LogMsg &= "失败"
            End If

            LogMsg &= vbCrLf & vbCrLf
            LogMsg &= sName
            LogMsg &= vbCrLf & vbCrLf

            If ErrMsg <> "" Then LogMsg &= ErrMsg
            objHelp.AddSysLog(LogMsg, LogType, UserName)
        End If
    End Sub

    ''' <summary>
    ''' ItemIndex is -1 for header and footer rows, so only data rows are styled. The cell indexes
    ''' used here must match the grid's column layout.
    ''' </summary>
    Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
        If e.Item.ItemIndex >= 0 Then
            Dim cell, cellState, cellAvail, cellNewAction As TableCell
            cell = e.Item.Cells(0)
            Dim cellSoftware As TableCell = e.Item.Cells(1)
            cellState = e.Item.Cells(3)
            Dim cellCAL As TableCell = e.Item.Cells(4)
            cellAvail = e.Item.Cells(6)
            cellNewAction = e.Item.Cells(8)

            Dim chkDelete As CheckBox = cell.Controls(1)
            Dim imgUser As Image = cellState.Controls(1)
            Dim hlCALValue As HyperLink = cellCAL.Controls(0)
            Dim hlSoftware As HyperLink = cellSoftware.Controls(0)

            chkDelete.Attributes.Add("onclick", "setTDColor(this)")

            ' Cell 8 holds IsApproved, which is "yes" only for approved groups. A numeric CAL
            ' value then gets the license icon on the software link. A NULL CAL (zero licenses) is
            ' shown as unlimited and its link is removed.
            If cellNewAction.Text.ToLower.Equals("yes") Then
                If IsNumeric(hlCALValue.Text) Then
                    hlSoftware.ImageUrl = "../../images/users.gif"
                    hlSoftware.ToolTip = "软件许可证分配数量编辑"
                Else
                    hlCALValue.Text = "没限制"
                    hlCALValue.NavigateUrl = ""
                End If
            Else
                ' Unapproved groups have no license allocation, so their state image is hidden.
                imgUser.Visible = False
            End If

            ' A DataGrid renders a NULL bound value as "&nbsp;", so both forms mean no figure is
            ' available.
            If Not (cellAvail.Text = "") And Not (cellAvail.Text = "&nbsp;") Then
                ' The text is parsed as Double and then rounded into an Integer; a value such as
                ' -2 is drawn in red to flag over-use.
                Dim nAvail As Integer = CType(cellAvail.Text, Double)
                If nAvail < 0 Then cellAvail.ForeColor = Drawing.Color.Red
            End If
        End If
    End Sub

    Private Sub dgItems_PageIndexChanged(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgItems.PageIndexChanged
        lblErrorMsg.Text = ""
        divError.Visible = False
        dgItems.CurrentPageIndex = e.NewPageIndex

        Call BindGrid()
    End Sub

    ''' <summary>
    ''' Clicking the current sort column flips the direction; clicking a new column switches to it,
    ''' ascending. Sorting Name twice therefore gives Name DESC.
    ''' </summary>
    Private Sub dgItems_SortCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgItems.SortCommand
        Dim sNew As String

        lblErrorMsg.Text = ""
        divError.Visible = False
        sNew = e.SortExpression

        If lblSort.Text.Equals(sNew) Then
            chkDesc.Checked = Not (chkDesc.Checked)
        Else
            chkDesc.Checked = False
            lblSort.Text = sNew
        End If

        Call BindGrid()
    End Sub

    ''' <summary>
    ''' Returns the checked rows' DataKeys as a comma list, e.g. keys 4 and 9 give "4,9", or an
    ''' empty string when none are checked.
    ''' </summary>
    Private Function GetIDs(Optional ByVal IsDelete As Boolean = False) As String
        Dim chkSelect As CheckBox
        Dim Row As DataGridItem
        Dim nID As Integer
        Dim nList As String
        Dim hlSoftware As HyperLink

        For Each Row In dgItems.Items
            chkSelect = Row.Cells(0).Controls(1)
            ' DataKeys is indexed by the row's position on the current page, which matches
            ' ItemIndex.
            nID = dgItems.DataKeys(Row.ItemIndex)

            If chkSelect.Checked Then
                If IsDelete Then
                    If ValidateDelete(nID) Then
                        nList &= nID & ","
                    Else
                        hlSoftware = CType(Row.Cells(2).Controls(0), HyperLink)
                        lblErrorMsg.Text &= "删除软件群组 '" & hlSoftware.Text & "' 被拒绝。 "
                        lblErrorMsg.Text &= "有软件纪录属於这群组"
                        divError.Visible = True
                        ' An empty return makes the caller do nothing, while the explanation stays
                        ' in lblErrorMsg.
                        Return ""
                    End If
                Else
                    nList &= nID & ","
                End If
            End If
        Next

        ' Only the final trailing comma is removed.
        If nList <> "" Then nList = nList.Substring(0, nList.Length - 1)
        Return nList
    End Function

    ''' <summary>
    ''' Returns one name per CRLF-terminated line for the log and the mail body; it is Nothing when
    ''' no row is checked.
    ''' </summary>
    Private Function GetNames() As String
        Dim chkSelect As CheckBox
        Dim Row As DataGridItem
        Dim sList As String
        Dim hlSoftware As HyperLink

        For Each Row In dgItems.Items
            chkSelect = Row.Cells(0).Controls(1)
            hlSoftware = CType(Row.Cells(2).Controls(0), HyperLink)

            If chkSelect.Checked Then sList &= hlSoftware.Text & vbCrLf
        Next

        Return sList
    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")

        ' On other postbacks the grid is left as restored, so the handlers that run afterwards
        ' read the user's checkboxes.
        If Page.IsPostBack Then
            If chkReload.Checked Then
                chkReload.Checked = False
                lblErrorMsg.Text = ""
                divError.Visible = False
                Call BindGrid()
            End If
        Else
            Call Secure()
            Call AddAttributes()
            Call BindGrid()
        End If
    End Sub

    ''' <summary>
    ''' Sets Approved to 1 or 0 for every key in the list in a single UPDATE; on exception it
    ''' returns False and appends the details to ErrMsg.
    ''' </summary>
    Private Function SaveAuthorization(ByVal nID As String, ByVal Authorized As Boolean, ByRef ErrMsg As String) As Boolean
        Try
            Dim sSQL As String

            sSQL = "UPDATE SoftwareGroups SET "
            If Authorized Then sSQL &= "Approved = 1 " Else sSQL &= "Approved = 0 "
            sSQL &= "WHERE GroupID IN (" & nID & ")"

            Return objHelp.Execute(sSQL)
        Catch ex As Exception
            ErrMsg &= ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Shows each action row only when the user holds the matching permission; deauthorize always
    ''' follows authorize. Column 1 is shown only with license permission. If a permission check
    ''' throws, later rows keep their markup visibility.
    ''' </summary>
    Private Sub Secure()
        Try
            Dim objSec As New Security
            trAddNew.Visible = objSec.GetPermission(Task.SoftwareGroupAdd)

            trAuthorize.Visible = objSec.GetPermission(Task.SoftwareAuthorization)
            trDeauthorize.Visible = trAuthorize.Visible

            trDelete.Visible = objSec.GetPermission(Task.SoftwareGroupDelete)

            dgItems.Columns(1).Visible = objSec.GetPermission(Task.SoftwareLicense)

            Call ToggleActionTable()
            Call ToggleColumn0()
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Mails only when the configuration value converts to True; a value that cannot be converted
    ''' throws and is shown as a page error.
    ''' </summary>
    Private Sub SendMail(ByVal sName As String, ByVal Action As String)
        Try
            If Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfSoftwareAuthorizationChanged)) Then
                Dim objMail As New EmailAgent
                With objMail
                    .AddText("<p>用戶 """ & UserName & """" & Action & "以下软件群组</p>")
                    ' The names are joined with CRLF, which is replaced so that each name sits on
                    ' its own line in the HTML body.
                    .AddText(sName.Replace(vbCrLf, "<br>"))
                    .Subject = "软件群组" & Action
                    .Send()
                End With
            End If
        Catch ex As Exception
            ' Assigns rather than appends, so a mail error replaces any earlier message.
            lblErrorMsg.Text = ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' The checkbox column is needed only when delete or authorization is allowed.
    ''' </summary>
    Private Sub ToggleColumn0()
        dgItems.Columns(0).Visible = (trDelete.Visible Or trAuthorize.Visible)
    End Sub

    ''' <summary>
    ''' The whole action table is hidden when no add, delete or authorize row is visible.
    ''' </summary>
    Private Sub ToggleActionTable()
        tblAction.Visible = (trDelete.Visible Or trAuthorize.Visible Or trAddNew.Visible)
    End Sub

    ''' <summary>
    ''' True only when no Software row still refers to the group. If the query throws, the function
    ''' returns False, so the group is treated as not deletable.
    ''' </summary>
    Private Function ValidateDelete(ByVal Key As Integer) As Boolean
        Try
            Dim sSQL As String
            sSQL = "SELECT SoftwareID FROM Software WHERE GroupID = " & Key

            Dim dsData As DataSet
            dsData = objHelp.GetDataSet(sSQL)

            Return dsData.Tables(0).Rows.Count = 0
        Catch ex As Exception
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
        End Try
    End Function

End Class
End Namespace
