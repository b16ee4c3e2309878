' Lists software records in a pageable, sortable grid and lets the user act on the rows they tick:
' delete, approve or revoke, remove from a group, and show or hide on computer records. On the
' first request Page_Load applies permissions, adds client script hooks and reads query-string
' filters before binding. Each action button re-checks permission, then hands off to a worker
' routine. That routine collects ticked IDs with GetIDs and names with GetNames, runs one SQL
' statement through Helper, rebinds on success and writes a system log entry. Filter values, sort
' column and sort direction are kept in page controls, so they persist across postbacks, and
' BindGrid rebuilds the query from them every time.
Imports System.Web.UI.WebControls

Namespace Software
Public Class Search
    Inherits System.Web.UI.Page
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents cboPageSize As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cmdDelete As System.Web.UI.WebControls.LinkButton
    Protected WithEvents cmdAuthorized As System.Web.UI.WebControls.LinkButton
    Protected WithEvents cmdDeauthorize As System.Web.UI.WebControls.LinkButton

    Protected WithEvents txtDescription As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdSearch As System.Web.UI.WebControls.Button
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents lblResult As System.Web.UI.WebControls.Label
    Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
    ''' <summary>
    ''' Holds the ORDER BY expression; BindGrid appends it after "order by", so it must always
    ''' contain a column name the query can sort by.
    ''' </summary>
    Protected WithEvents lblSort As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Filter by a single software ID; BindGridFilter compares it numerically with 0, so it must
    ''' hold numeric text, and cmdSearch_Click resets it to 0.
    ''' </summary>
    Protected WithEvents lblSoftwareID As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Filter by group ID, used only when lblSoftwareID is not positive; same numeric rule and
    ''' reset as lblSoftwareID.
    ''' </summary>
    Protected WithEvents lblGroupID As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Holds a preset filter number from 1 to 4, read by BindGridFilter; any other positive number
    ''' adds no preset condition.
    ''' </summary>
    Protected WithEvents txtOption As System.Web.UI.WebControls.TextBox

    ''' <summary>
    ''' A postback with this box ticked makes Page_Load rebind the grid and clear the box, so one
    ''' rebind happens per tick.
    ''' </summary>
    Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox

    ''' <summary>
    ''' Works like chkReload but also moves the grid back to the first page before rebinding.
    ''' </summary>
    Protected WithEvents chkFind As System.Web.UI.WebControls.CheckBox


    Protected WithEvents trDelete As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trAuthorize As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trDeauthorize As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trGroup As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trUngroup As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trShowOnComputer As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trHideOnComputer As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmdShowOnComputer As System.Web.UI.WebControls.LinkButton
    Protected WithEvents cmdHideOnComputer As System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' Sort direction flag: when ticked, BindGrid appends DESC to the ORDER BY clause.
    ''' </summary>
    Protected WithEvents chkDesc As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdUngroup As System.Web.UI.WebControls.LinkButton

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region " Declaration "

    ''' <summary>
    ''' Recreated on every request in Page_Load and used for all database access, logging and
    ''' configuration lookups.
    ''' </summary>
    Dim objHelp As Helper
    ''' <summary>
    ''' Taken from the REMOTE_USER server variable and written into every log entry and e-mail.
    ''' </summary>
    Dim UserName As String

#End Region

#Region " Page Event "

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")
        If Page.IsPostBack Then
            ' Or evaluates both flags, so either one being ticked triggers the reset and rebind.
            If chkReload.Checked Or chkFind.Checked Then
                lblErrorMsg.Text = String.Empty
                divError.Visible = False
                chkReload.Checked = False
                ' chkFind is read here before it is cleared below, so a new search starts from
                ' page 0 instead of a page that may no longer exist.
                If chkFind.Checked Then dgItems.CurrentPageIndex = 0
                BindGrid()
                chkFind.Checked = False
            End If
        Else
            Secure()
            AddAttributes()
            If Not Request.QueryString("SoftwareID") Is Nothing Then
                ' Only numeric text is copied into the label, because BindGridFilter compares it
                ' as a number and puts it into the WHERE clause.
                If IsNumeric(Request.QueryString("SoftwareID")) Then
                    lblSoftwareID.Text = Request.QueryString("SoftwareID")
                End If
            End If
            If Not Request.QueryString("GroupID") Is Nothing Then
                If IsNumeric(Request.QueryString("GroupID")) Then
                    lblGroupID.Text = Request.QueryString("GroupID")
                End If
            End If

            ' The name becomes a LIKE filter, but only when neither a SoftwareID nor a GroupID
            ' filter is positive.
            If Not Request.QueryString("name") Is Nothing Then
                txtDescription.Text = Request.QueryString("name")
            End If
            ' Page size must be set before the first BindGrid, because BindGrid compares the row
            ' count with PageSize to decide whether paging is needed.
            dgItems.PageSize = CInt(cboPageSize.SelectedValue)
            BindGrid()
        End If
    End Sub

#End Region

#Region " Class Method"

    ''' <summary>
    ''' Adds client-side script hooks; a false return from an onclick script stops the postback. The
    ''' authorize and deauthorize buttons share one check function, and so do the show and hide
    ''' buttons.
    ''' </summary>
    Private Sub AddAttributes()
        cboPageSize.Style.Add("width", "100%")
        cmdDelete.Attributes.Add("style", "width:100%")
        cmdDelete.Attributes.Add("onclick", "return checkDelete()")
        cmdAuthorized.Attributes.Add("onclick", "return checkAuthorize()")
        cmdAuthorized.Attributes.Add("style", "width:100%")
        cmdDeauthorize.Attributes.Add("onclick", "return checkAuthorize()")
        cmdDeauthorize.Attributes.Add("style", "width:100%")

        cmdShowOnComputer.Attributes.Add("onclick", "return checkShowOnComputer()")
        cmdHideOnComputer.Attributes.Add("onclick", "return checkShowOnComputer()")

        cmdSearch.Attributes.Add("style", "width: 100%")
        txtDescription.Attributes.Add("style", "width: 100%")
        txtDescription.Attributes.Add("onkeypress", "findBoxKeyDown(this,event)")


    End Sub

    ''' <summary>
    ''' Sets or clears approval for the ticked rows, builds a log message of the outcome and the
    ''' affected names, logs it, and sends mail only on success. ErrMsg is filled by SaveAuthorized
    ''' through ByRef.
    ''' </summary>
    Private Sub Authorized(ByVal IsAuthorized As Boolean)

        Dim ErrMsg As String
        Dim Msg As String
        Dim nIDs As String
        Dim nNames As String
        Dim LogCat As SysLogCategory

        lblErrorMsg.Text = String.Empty
        divError.Visible = False

        nIDs = GetIDs()
        nNames = GetNames()

        ' If nothing is ticked, the routine returns without logging or updating anything.
        If nIDs = "" Then Exit Sub

        If IsAuthorized Then
            Msg = Msg & "允许"
        Else
            Msg = Msg & "不允许 "
        End If

        Msg = Msg & "以下软件"

        ' Rebinding after success refreshes the approval columns that BindGrid derives in SQL.
        If SaveAuthorized(nIDs, IsAuthorized, ErrMsg) Then
            Msg = Msg & "成功"
            LogCat = SysLogCategory.Modification
            BindGrid()
        Else
            LogCat = SysLogCategory.Error
            Msg = Msg & "失败"
        End If

        Msg = Msg & vbCrLf & vbCrLf
        Msg = Msg & nNames
        Msg = Msg & vbCrLf & vbCrLf
        If ErrMsg <> "" Then Msg = Msg & ErrMsg

        objHelp.AddSysLog(Msg, LogCat, UserName)

        ' Mail goes out only when the update succeeded; failures are just logged.
        If LogCat <> SysLogCategory.Modification Then Exit Sub

        If IsAuthorized Then
            SendMail(nNames, "允许")
        Else
            SendMail(nNames, "不允许")
        End If
    End Sub
    ''' <summary>
    ''' Builds the full listing query from the current filter, sort column and direction, binds it
    ''' to the grid and reports the row count. Any exception is logged with its stack trace and
    ''' shown in the error area.
    ''' </summary>
    Private Sub BindGrid()
        Dim ds As DataSet
        Dim sSQL As String
        Dim objEx As Exception
        Dim Msg As String
        Dim lbl As Label
        Try

            sSQL = "select Software.SoftwareID, "
            sSQL = sSQL & "Description, "
            sSQL = sSQL & "Version, "
            sSQL = sSQL & "Software.CAL, "
            sSQL = sSQL & "Software.Approved, "
            sSQL = sSQL & "ShowOnComputer, "
            sSQL = sSQL & "Software.GroupID, "
            sSQL = sSQL & "SoftwareGroups.GroupName, "
            sSQL = sSQL & "ComputerCount, "

            ' CALValue is the licence count only for approved software, and NULL when the count is
            ' 0. For example, Approved=1 with CAL=0 gives NULL, which ItemDataBound shows as
            ' unlimited.
            sSQL = sSQL & "CASE Software.Approved WHEN 1 THEN NULLIF(Software.CAL, 0) END AS CALValue, "
            sSQL = sSQL & "CASE Software.Approved WHEN 1 THEN 'yes' END AS IsApproved, "
            sSQL = sSQL & "CASE Software.Approved "
            ' Available is CAL minus installs. For example, Approved=1, CAL=5 and 3 computers
            ' gives 2, while an approved CAL of 0 gives NULL. With no installs ComputerCount is
            ' NULL, so Available is NULL too.
            sSQL = sSQL & "WHEN 0 THEN Software.CAL - ComputerCount "
            sSQL = sSQL & "WHEN 1 THEN CASE Software.CAL WHEN 0 THEN NULL ELSE Software.CAL - ComputerCount END "
            sSQL = sSQL & "END AS Available "
            ' Left joins keep software that has no group and software that is installed nowhere.
            sSQL = sSQL & "from Software left outer join "
            sSQL = sSQL & "SoftwareGroups ON Software.GroupID = SoftwareGroups.GroupID left outer join "
            sSQL = sSQL & "("
            sSQL = sSQL & "SELECT SoftwareID, COUNT(ComputerID) AS ComputerCount "
            sSQL = sSQL & "FROM ComputerSoftware "
            sSQL = sSQL & "GROUP BY SoftwareID"
            sSQL = sSQL & ") AS Installed ON Software.SoftwareID = Installed.SoftwareID "
            ' BindGridFilter returns Nothing when there is no condition, and concatenating Nothing
            ' adds no text.
            sSQL = sSQL & BindGridFilter()
            sSQL = sSQL & "order by " & lblSort.Text
            If chkDesc.Checked = True Then sSQL = sSQL & " DESC"

            ds = objHelp.GetDataSet(sSQL)
            lblResult.Text = "发现 " & ds.Tables(0).Rows.Count & "个纪录."
            With dgItems
                ' Paging is turned on only when the rows exceed one page; for example, 25 rows
                ' with a page size of 20 shows a pager.
                .AllowPaging = ds.Tables(0).Rows.Count > .PageSize
                .DataSource = ds
                .DataBind()
            End With
        Catch objEx
            Msg = "读取软件纪录失败。"
            Msg = Msg & vbCrLf & vbCrLf
            Msg = Msg & objEx.Message & vbCrLf & vbCrLf & objEx.StackTrace
            objHelp.AddSysLog(Msg, SysLogCategory.Error, UserName)
            lbl = lblErrorMsg
            ' Appends to any message already shown, such as a refusal from GetIDs.
            lbl.Text = lbl.Text & objEx.Message
            divError.Visible = True
        End Try

    End Sub

    ''' <summary>
    ''' Picks one filter in priority order: software ID, then group ID, then the preset option
    ''' combined with the description text. It returns a complete WHERE clause, or Nothing when no
    ''' filter applies.
    ''' </summary>
    Private Function BindGridFilter() As String
        Dim sWhere As String
        If lblSoftwareID.Text > 0 Then
            sWhere = "(Software.SoftwareID = " & lblSoftwareID.Text & ") "

        ElseIf lblGroupID.Text > 0 Then
            sWhere = "(Software.GroupID = " & lblGroupID.Text & ") "

        Else

            If txtOption.Text > 0 Then

                ' 1 selects unapproved software that is installed, 2 approved software, 3 software
                ' with a non-zero licence count, and 4 installed software.
                Select Case Int32.Parse(txtOption.Text)
                    Case 1  '软件需要被授权
                        sWhere = "(Software.Approved = 0) AND (ComputerCount > 0) "
                    Case 2 '软件已被授权
                        sWhere = "(Software.Approved = 1) "
                    Case 3 '软件需要购买许可证
                        sWhere = "(Software.CAL <> 0) "
                    Case 4 '软件已安装
                        sWhere = sWhere & "(ComputerCount > 0) "
                End Select

            End If

            If txtDescription.Text <> "" Then
                ' Joins the description condition to a preset condition with AND.
                If sWhere <> "" Then sWhere = sWhere & "and "
                ' Single quotes are doubled and the pattern is wrapped in %, so "Bob's" becomes
                ' N'%Bob''s%'. The N prefix keeps Unicode text intact.
                sWhere = sWhere & "(Description like N'%" & txtDescription.Text.Replace("'", "''") & "%') "

            End If
        End If

        If sWhere <> "" Then Return "where " & sWhere
    End Function

    ''' <summary>
    ''' nID is a comma-separated list such as "3,7,9" from GetIDs. The result is whatever
    ''' Helper.Execute returns; on an exception the function returns False and adds the message and
    ''' stack trace to ErrMsg.
    ''' </summary>
    Private Function Delete(ByVal nID As String, ByRef ErrMsg As String) As Boolean
        Dim sSQL As String
        Dim objEx As Exception

        Try
            sSQL = "DELETE FROM Software WHERE SoftwareID IN (" & nID & ")"
            Delete = objHelp.Execute(sSQL)
        Catch objEx
            ErrMsg = ErrMsg & objEx.Message & vbCrLf & vbCrLf
            ErrMsg = ErrMsg & objEx.StackTrace
            lblErrorMsg.Text = lblErrorMsg.Text & objEx.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' GetIDs(True) checks each ticked row for computer records and returns "" at the first one in
    ''' use. In that case nothing is deleted and only the refusal message shows.
    ''' </summary>
    Private Sub DeleteClick()
        Dim ErrMsg As String
        Dim Msg As String
        Dim nIDs As String
        Dim nNames As String
        Dim LogCat As SysLogCategory

        lblErrorMsg.Text = String.Empty
        divError.Visible = False

        nIDs = GetIDs(True)
        nNames = GetNames()

        If nIDs = "" Then Exit Sub

        Msg = Msg & "删除以下软件"
        If Delete(nIDs, ErrMsg) Then
            Msg = Msg & "成功"
            LogCat = SysLogCategory.Modification
            ' When every row on a later page is deleted, the grid steps back one page before
            ' rebinding. For example, deleting both rows on page 3 leaves the grid on page 2.
            ' Items.Count covers only the current page.
            If dgItems.CurrentPageIndex > 0 AndAlso nIDs.Split(","c).Length = dgItems.Items.Count Then dgItems.CurrentPageIndex -= 1
            BindGrid()
        Else
            LogCat = SysLogCategory.Error
            Msg = Msg & "失败"
        End If

        Msg = Msg & vbCrLf & vbCrLf
        Msg = Msg & nNames
        Msg = Msg & vbCrLf & vbCrLf
        If ErrMsg <> "" Then Msg = Msg & ErrMsg

        objHelp.AddSysLog(Msg, LogCat, UserName)
    End Sub

    ''' <summary>
    ''' Adjusts each data row after binding: approval and licence icons, the licence link, the
    ''' show-on-computer icon, red negative values and the group icon. Cell and control indexes
    ''' follow the grid markup, so reordering columns or template content breaks these casts.
    ''' </summary>
    Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
        ' Header, footer and pager items have ItemIndex -1 and are skipped.
        If e.Item.ItemIndex >= 0 Then
            Dim cellSelect, cellGroup, cellLicense, cellApprovedImage, cellCAL, cellRowIndex, cellGroupID, cellGroupName, cellIsApproved, cellIsShowOnComputer, cellShowOnComputer As TableCell
            Dim lnk As HyperLink
            Dim lnkLicense As HyperLink
            Dim tmp As Image
            Dim chkDelete As CheckBox

            cellSelect = e.Item.Cells(0)
            cellGroup = e.Item.Cells(2)
            cellLicense = e.Item.Cells(3)
            cellApprovedImage = e.Item.Cells(6)
            cellCAL = e.Item.Cells(7)
            cellRowIndex = e.Item.Cells(9)
            cellGroupID = e.Item.Cells(10)
            cellGroupName = e.Item.Cells(11)
            cellIsApproved = e.Item.Cells(13)
            cellIsShowOnComputer = e.Item.Cells(14)
            cellShowOnComputer = e.Item.Cells(15)

            chkDelete = cellSelect.Controls(1)
            tmp = cellApprovedImage.Controls(1)
            lnk = cellCAL.Controls(0)
            lnkLicense = cellLicense.Controls(0)
            chkDelete.Attributes.Add("onclick", "setTDColor(this)")

            ' For approved rows, a numeric licence value gets the licence-editing icon, while NULL
            ' (shown as non-numeric text) is replaced by the unlimited label. Unapproved rows hide
            ' the approval image.
            If cellIsApproved.Text.ToLower = "yes" Then
                If IsNumeric(lnk.Text) Then
                    lnkLicense.ImageUrl = "../images/users.gif"
                    lnkLicense.ToolTip = "软件许可证分配数量编辑"
                Else
                    lnk.Text = "没限制"
                End If

            Else
                tmp.Visible = False
            End If

            ' The licence link keeps its target only for a non-zero number; 0 or text leaves it as
            ' plain text.
            If IsNumeric(lnk.Text) Then
                If lnk.Text = 0 Then lnk.NavigateUrl = ""
            Else
                lnk.NavigateUrl = ""
            End If


            tmp = cellShowOnComputer.Controls(1)
            ' A Boolean field renders as "True" or "False", so a lower-case comparison decides the
            ' icon.
            tmp.Visible = (cellIsShowOnComputer.Text.ToLower = "true")

            ' Empty database values render as "&nbsp;", so both forms are skipped before
            ' conversion. Negative values, such as -2, show in red.
            If cellRowIndex.Text <> "" And cellRowIndex.Text <> "&nbsp;" Then
                ' The value goes through Double into an Integer, so any fraction is rounded before
                ' the sign test.
                Dim i As Integer = CDbl(cellRowIndex.Text)
                If i < 0 Then cellRowIndex.ForeColor = System.Drawing.Color.Red
            End If

            ' A NULL group renders as non-numeric text, so only grouped rows get the group icon,
            ' with the group name as its tooltip.
            If IsNumeric(cellGroupID.Text) Then
                lnk = cellGroup.Controls(0)
                lnk.ImageUrl = "../images/group.gif"
                lnk.ToolTip = cellGroupName.Text

            End If

        End If

    End Sub

    ''' <summary>
    ''' Moves to the requested page and rebinds; the filter and sort controls keep their values.
    ''' </summary>
    Private Sub dgItems_PageIndexChanged(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgItems.PageIndexChanged
        lblErrorMsg.Text = String.Empty
        divError.Visible = False
        dgItems.CurrentPageIndex = e.NewPageIndex
        BindGrid()
    End Sub

    ''' <summary>
    ''' Clicking the current sort column flips the direction; a new column always starts ascending.
    ''' For example, Description, Description, Version gives ascending, descending, ascending.
    ''' </summary>
    Private Sub dgItems_SortCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgItems.SortCommand
        lblErrorMsg.Text = String.Empty
        divError.Visible = False
        If lblSort.Text.Equals(e.SortExpression) Then
            chkDesc.Checked = Not (chkDesc.Checked)
        Else
            chkDesc.Checked = False
            lblSort.Text = e.SortExpression
        End If

        BindGrid()
    End Sub

    ''' <summary>
    ''' Returns a comma-separated list of DataKeys for ticked rows on the current page. The function
    ''' name accumulates the text, for example "3,7," trimmed to "3,7". In delete mode the first row
    ''' in use aborts the whole list with "", so no rows are deleted.
    ''' </summary>
    Private Function GetIDs(Optional ByVal IsDelete As Boolean = False) As String
        Dim chkDelete As CheckBox
        Dim nItem As DataGridItem
        Dim nID As Integer
        Dim lnk As HyperLink
        Dim lbl As Label

        For Each nItem In dgItems.Items

            chkDelete = nItem.Cells(0).Controls(1)
            nID = dgItems.DataKeys(nItem.ItemIndex)
            If chkDelete.Checked = True Then
                If IsDelete Then
                    If ValidateDelete(nID) Then
                        GetIDs = GetIDs & nID & ","
                    Else
                        lnk = nItem.Cells(4).Controls(0)
                        lbl = lblErrorMsg
                        lbl.Text = lbl.Text & "删除软件 '" & lnk.Text & "' 被拒绝。 "
                        lbl = lblErrorMsg
                        lbl.Text = lbl.Text & "有计算机纪录包含这软件。"
                        divError.Visible = True
                        Return ""
                    End If

                Else

                    GetIDs = GetIDs & nID & ","
                End If
            End If
        Next

        ' Removes the trailing comma left by the loop; an empty result stays empty.
        If GetIDs <> "" Then GetIDs = GetIDs.Substring(0, GetIDs.Length - 1)
    End Function

    ''' <summary>
    ''' Returns the ticked rows' names from cell 4, one per line, for log messages and mail. It does
    ''' not check delete eligibility, so it can list names that GetIDs refused.
    ''' </summary>
    Private Function GetNames() As String
        Dim chkDelete As CheckBox
        Dim nItem As DataGridItem
        Dim lnk As HyperLink

        For Each nItem In dgItems.Items
            chkDelete = nItem.Cells(0).Controls(1)
            lnk = nItem.Cells(4).Controls(0)

            If chkDelete.Checked = True Then GetNames = GetNames & lnk.Text & vbCrLf

        Next
    End Function

    ''' <summary>
    ''' Shows each action row only if the user has the matching permission, and shows the licence
    ''' column (3) only with licence rights. It then updates the checkbox column; an exception is
    ''' shown in the error area.
    ''' </summary>
    Private Sub Secure()
        Dim objSecure As Security
        Dim lbl As Label

        Try
            objSecure = New Security
            trDelete.Visible = objSecure.GetPermission(Task.SoftwareDelete)
            trAuthorize.Visible = objSecure.GetPermission(Task.SoftwareAuthorization)
            ' Deauthorize follows the authorize permission, and ungroup follows the edit
            ' permission.
            trDeauthorize.Visible = trAuthorize.Visible
            trGroup.Visible = objSecure.GetPermission(Task.SoftwareEdit)
            trUngroup.Visible = trGroup.Visible
            trShowOnComputer.Visible = objSecure.GetPermission(Task.SoftwareAppearance)
            trHideOnComputer.Visible = objSecure.GetPermission(Task.SoftwareAppearance)

            dgItems.Columns(3).Visible = objSecure.GetPermission(Task.SoftwareLicense)

            ToggleColumn0()

        Catch objEx As Exception
            lbl = lblErrorMsg
            lbl.Text = lbl.Text & objEx.Message
            divError.Visible = True
        End Try

    End Sub

    ''' <summary>
    ''' Sends notification mail only when the configuration flag converts to True. Line breaks in
    ''' the name list become &lt;br&gt; for HTML, and Action is inserted into the body and the
    ''' subject.
    ''' </summary>
    Private Sub SendMail(ByVal sName As String, ByVal Action As String)
        Dim objEx As Exception
        Dim objMail As EmailAgent

        Try
            If System.Convert.ToBoolean _
             (objHelp.GetDefaultValue(Config.SendEmailAlertIfSoftwareAuthorizationChanged)) Then

                objMail = New EmailAgent

                With objMail
                    .AddText("<p>用戶""" & UserName & """" & Action & "以下软件</p>")
                    .AddText(sName.Replace(vbCrLf, "<br>"))
                    .Subject = "软件" & Action
                    .Send()
                End With
            End If
        Catch objEx
            ' Unlike the other handlers, this replaces the error text instead of appending to it.
            lblErrorMsg.Text = objEx.Message
            divError.Visible = True
        End Try
    End Sub
    ''' <summary>
    ''' Writes Approved as 1 or 0 for every ID in the list. Errors are handled the same way as in
    ''' Delete.
    ''' </summary>
    Private Function SaveAuthorized(ByVal nID As String, ByVal Authorized As Boolean, ByRef ErrMsg As String) As Boolean
        Dim sSQL As String
        Dim objEx As Exception

        Try
            sSQL = "UPDATE Software SET "
            If Authorized Then
                sSQL = sSQL & "Approved = 1 "
            Else
                sSQL = sSQL & "Approved = 0 "
            End If

            sSQL = sSQL & "WHERE SoftwareID IN (" & nID & ")"
            SaveAuthorized = objHelp.Execute(sSQL)
        Catch objEx
            ErrMsg = ErrMsg & objEx.Message & vbCrLf & vbCrLf
            ErrMsg = ErrMsg & objEx.StackTrace
            lblErrorMsg.Text = lblErrorMsg.Text & objEx.Message
            divError.Visible = True
        End Try
    End Function

    Private Function SoftwareAppearanceUpdate(ByVal nID As String, ByVal Show As Boolean, ByRef ErrMsg As String) As Boolean
        Dim sSQL As String
        Dim objEx As Exception

        Try

            sSQL = "UPDATE Software SET "
            ' IIf returns 1 or 0, which is concatenated as a digit into the SET clause.
            sSQL = sSQL & "ShowOnComputer = " & IIf(Show, 1, 0)
            sSQL = sSQL & " WHERE SoftwareID IN (" & nID & ")"
            SoftwareAppearanceUpdate = objHelp.Execute(sSQL)
        Catch objEx
            ErrMsg = ErrMsg & objEx.Message & vbCrLf & vbCrLf
            ErrMsg = ErrMsg & objEx.StackTrace
            lblErrorMsg.Text = lblErrorMsg.Text & objEx.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' The checkbox column appears whenever any action row is visible. Ungroup and show are not
    ''' tested separately because every code path sets them together with group and hide.
    ''' </summary>
    Private Sub ToggleColumn0()
        dgItems.Columns(0).Visible = (trDelete.Visible Or trAuthorize.Visible Or trGroup.Visible Or trHideOnComputer.Visible)
    End Sub

    ''' <summary>
    ''' Clears the group of the listed software by setting GroupID to NULL; errors are handled as in
    ''' Delete.
    ''' </summary>
    Private Function Ungroup(ByVal nID As String, ByRef ErrMsg As String) As Boolean
        Dim sSQL As String
        Dim objEx As Exception

        Try
            sSQL = "UPDATE Software SET GroupID = NULL WHERE SoftwareID IN (" & nID & ")"
            Ungroup = objHelp.Execute(sSQL)
        Catch objEx
            ErrMsg = ErrMsg & objEx.Message & vbCrLf & vbCrLf
            ErrMsg = ErrMsg & objEx.StackTrace
            lblErrorMsg.Text = lblErrorMsg.Text & objEx.Message
            divError.Visible = True
        End Try
    End Function

    ''' <summary>
    ''' Same flow as Authorized for ungrouping, but it sends no mail.
    ''' </summary>
    Private Sub UngroupClick()

        Dim ErrMsg As String
        Dim Msg As String
        Dim nIDs As String
        Dim nNames As String
        Dim LogCat As SysLogCategory

        lblErrorMsg.Text = String.Empty
        divError.Visible = False

        nIDs = GetIDs()
        nNames = GetNames()

        If nIDs = "" Then Exit Sub

        Msg = Msg & "分离以下软件群组"
        If Ungroup(nIDs, ErrMsg) Then
            Msg = Msg & "成功"
            LogCat = SysLogCategory.Modification
            BindGrid()
        Else
            LogCat = SysLogCategory.Error
            Msg = Msg & "失败"
        End If

        Msg = Msg & vbCrLf & vbCrLf
        Msg = Msg & nNames
        Msg = Msg & vbCrLf & vbCrLf
        If ErrMsg <> "" Then Msg = Msg & ErrMsg

        objHelp.AddSysLog(Msg, LogCat, UserName)
    End Sub

    ''' <summary>
    ''' Same flow as Authorized for the ShowOnComputer flag, but it sends no mail.
    ''' </summary>
    Private Sub UpdateSoftwareShowOnComputer(ByVal Show As Boolean)
        Dim ErrMsg As String
        Dim Msg As String
        Dim nIDs As String
        Dim nNames As String
        Dim LogCat As SysLogCategory

        lblErrorMsg.Text = String.Empty
        divError.Visible = False


        nIDs = GetIDs()
        nNames = GetNames()

        If nIDs = "" Then Exit Sub

        Msg = Msg & "修改以下软件在计算机纪录中显示"
        If SoftwareAppearanceUpdate(nIDs, Show, ErrMsg) Then
            Msg = Msg & "成功"
            LogCat = SysLogCategory.Modification
            BindGrid()
        Else
            LogCat = SysLogCategory.Error
            Msg = Msg & "失败"
        End If

        Msg = Msg & vbCrLf & vbCrLf
        Msg = Msg & nNames
        Msg = Msg & vbCrLf & vbCrLf
        If ErrMsg <> "" Then Msg = Msg & ErrMsg

        objHelp.AddSysLog(Msg, LogCat, UserName)
    End Sub

    ''' <summary>
    ''' Returns True only when no Computers row links to this software through ComputerSoftware. On
    ''' an exception it returns False, so the delete is refused.
    ''' </summary>
    Private Function ValidateDelete(ByVal Key As Integer) As Boolean
        Dim sSQL As String
        Dim ds As DataSet

        Try
            sSQL = "SELECT c.ComputerID "
            sSQL = sSQL & "FROM Computers c INNER JOIN "
            sSQL = sSQL & "ComputerSoftware cs ON c.ComputerID = cs.ComputerID "
            sSQL = sSQL & "WHERE SoftwareID = " & Key

            ds = objHelp.GetDataSet(sSQL)

            ValidateDelete = (ds.Tables(0).Rows.Count = 0)
        Catch objEx As Exception
            lblErrorMsg.Text = lblErrorMsg.Text & objEx.Message
            divError.Visible = True
        End Try

    End Function

#End Region

#Region " Button Click Event "

    Private Sub cboPageSize_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboPageSize.SelectedIndexChanged
        ' Page index goes back to 0 so the current page stays within the page count for the new
        ' size.
        dgItems.PageSize = CInt(cboPageSize.SelectedValue)
        dgItems.CurrentPageIndex = 0
        BindGrid()
    End Sub

    Private Sub cmdAuthorized_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAuthorized.Click
        Dim objSecure As Security
        Dim Msg As String

        objSecure = New Security
        ' Permission is checked again on each click, not only at first load. A refusal hides the
        ' related rows, updates the checkbox column and writes a Security log entry.
        If objSecure.GetPermission(Task.SoftwareAuthorization) Then
            Authorized(True)
        Else
            lblErrorMsg.Text = "允许软件被拒绝"
            divError.Visible = True
            trAuthorize.Visible = False
            trDeauthorize.Visible = False
            ToggleColumn0()
            Msg = "允许软件被拒绝。"
            objHelp.AddSysLog(Msg, SysLogCategory.Security, UserName)

        End If

    End Sub

    Private Sub cmdDeauthorize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeauthorize.Click
        Dim objSecure As Security
        Dim Msg As String

        objSecure = New Security
        If objSecure.GetPermission(Task.SoftwareAuthorization) Then
            Authorized(False)
        Else
            lblErrorMsg.Text = "不允许软件被拒绝"
            divError.Visible = True
            trAuthorize.Visible = False
            trDeauthorize.Visible = False
            ToggleColumn0()
            Msg = "不允许软件被拒绝。"
            objHelp.AddSysLog(Msg, SysLogCategory.Security, UserName)

        End If
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Dim objSecure As Security
        Dim Msg As String

        objSecure = New Security
        If objSecure.GetPermission(Task.SoftwareDelete) Then
            DeleteClick()
        Else
            lblErrorMsg.Text = "删除软件被拒绝"
            divError.Visible = True
            trDelete.Visible = False
            ToggleColumn0()
            Msg = "删除软件被拒绝。"
            objHelp.AddSysLog(Msg, SysLogCategory.Security, UserName)
        End If
    End Sub

    Private Sub cmdHideOnComputer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHideOnComputer.Click
        Dim objSecure As Security
        Dim Msg As String

        objSecure = New Security
        If objSecure.GetPermission(Task.SoftwareAppearance) Then
            UpdateSoftwareShowOnComputer(False)
        Else
            lblErrorMsg.Text = "修改软件在计算机纪录中隐藏被拒绝"
            divError.Visible = True
            trHideOnComputer.Visible = False
            trShowOnComputer.Visible = False
            ToggleColumn0()
            ' Unlike the authorize and delete refusals, this path rebinds the grid after hiding
            ' the rows.
            BindGrid()
            Msg = "修改软件在计算机纪录中隐藏被拒绝。"
            objHelp.AddSysLog(Msg, SysLogCategory.Security, UserName)

        End If

    End Sub

    Private Sub cmdShowOnComputer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdShowOnComputer.Click
        Dim objSecure As Security
        Dim Msg As String

        objSecure = New Security
        If objSecure.GetPermission(Task.SoftwareAppearance) Then
            UpdateSoftwareShowOnComputer(True)
        Else
            lblErrorMsg.Text = "修改软件在计算机纪录中显示被拒绝"
            divError.Visible = True
            trHideOnComputer.Visible = False
            trShowOnComputer.Visible = False
            ToggleColumn0()
            BindGrid()
            Msg = "修改软件在计算机纪录中显示被拒绝。"
            objHelp.AddSysLog(Msg, SysLogCategory.Security, UserName)

        End If
    End Sub

    ''' <summary>
    ''' Clears the ID and group filters so the description and option filters in BindGridFilter take
    ''' effect, then starts from the first page.
    ''' </summary>
    Public Sub cmdSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSearch.Click
        lblErrorMsg.Text = String.Empty
        divError.Visible = False
        lblSoftwareID.Text = 0
        lblGroupID.Text = 0
        dgItems.CurrentPageIndex = 0
        BindGrid()
    End Sub

    ''' <summary>
    ''' Checks the edit permission before ungrouping; a refusal hides the group rows, rebinds and
    ''' logs a Security entry.
    ''' </summary>
    Private Sub cmdUngroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUngroup.Click
        Dim objSecure As Security
        Dim Msg As String

        objSecure = New Security
        If objSecure.GetPermission(Task.SoftwareEdit) Then
            UngroupClick()
        Else
            lblErrorMsg.Text = "分离软件群组被拒绝"
            divError.Visible = True
            trGroup.Visible = False
            trUngroup.Visible = False
            ToggleColumn0()
            BindGrid()
            Msg = "分离软件群组被拒绝。"
            objHelp.AddSysLog(Msg, SysLogCategory.Security, UserName)
        End If

    End Sub

#End Region

End Class
End Namespace
