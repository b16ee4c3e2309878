' Lists departments in a sortable grid and deletes the departments whose rows are checked. Each
' department row carries a computer count and a combined count from DeptCal and
' DeptSoftwareGroupCal. Page_Load sets the shared helper and user name, then either runs Secure,
' AddAttributes and BindGrid on the first request, or rebinds on a postback only when chkReload is
' checked. Deletion goes from cmdDelete_Click through DeleteClick, ValidateDelete and Delete, and
' writes the outcome to the system log. Secure and cmdDelete_Click both show or hide the delete
' row, the checkbox column and the action table from the user's permissions.
Option Strict On
Option Explicit On 
Imports System.Web.UI.WebControls

Namespace Departments
Public Class Search
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Created in Page_Load on every request, which runs before any postback handler, so BindGrid,
    ''' Delete, ValidateDelete and the log calls can use it.
    ''' </summary>
    Private objHelp As Helper
    ''' <summary>
    ''' Comes from the REMOTE_USER server variable and is passed to every AddSysLog call.
    ''' </summary>
    Private UserName As String

    Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents lblSort As System.Web.UI.WebControls.Label
    Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents cmdDelete As System.Web.UI.WebControls.LinkButton
    Protected WithEvents trNew As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents trDel As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents tblAction As System.Web.UI.HtmlControls.HtmlTable

    Protected WithEvents chkDesc As System.Web.UI.WebControls.CheckBox
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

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

    Private Sub AddAttributes()
        cmdDelete.Attributes.Add("style", "width:100%")
        cmdDelete.Attributes.Add("onclick", "return checkDelete();")
    End Sub

    Private Sub BindGrid()
        Try
            Dim ds As DataSet

            Dim strSQLStatement As String

            ' <null-if-zero coalesce computer count>
            strSQLStatement = "SELECT *, "
            ' NULLIF turns a count of zero into NULL, so a department with no computers gets NULL
            ' in ComputerCount rather than 0.
            strSQLStatement += "NULLIF((SELECT COUNT(*) FROM Computers WHERE DeptID = Depts.DeptID), 0) AS ComputerCount, "
            strSQLStatement += "NULLIF("
            ' Adds the two counts before NULLIF, so CAL is NULL only when both tables have no rows
            ' for the department.
            strSQLStatement += "(SELECT COUNT(*) FROM DeptCal WHERE DeptID = Depts.DeptID) + "
            strSQLStatement += "(SELECT COUNT(*) FROM DeptSoftwareGroupCal WHERE DeptID = Depts.DeptID)"
            strSQLStatement += ", 0) AS CAL "
            strSQLStatement += "FROM Depts "
            ' </null-if-zero coalesce computer count>

            strSQLStatement += "ORDER BY " + Me.lblSort.Text
            If (chkDesc.Checked = True) Then
                strSQLStatement += " DESC"
            End If

            Dim objHelper As New Helper

            ds = objHelper.GetDataSet(strSQLStatement)

            Me.dgItems.DataSource = ds
            Me.dgItems.DataBind()
        Catch ex As Exception
            Dim strError As String = "读取部门记录失败。"
            strError += ControlChars.CrLf & ControlChars.CrLf
            strError += ex.Message & ControlChars.CrLf & ControlChars.CrLf & ex.StackTrace
            objHelp.AddSysLog(strError, SysLogCategory.Error, UserName)

            Me.lblErrorMsg.Text += ex.Message
            Me.divError.Visible = True
        End Try
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Dim objSecurity As New Security
        ' Checks the permission again on the server, because the click can arrive even when the
        ' delete row is meant to be hidden.
        If (objSecurity.GetPermission(Task.DepartmentDelete) = True) Then
            DeleteClick()
        Else
            lblErrorMsg.Text = "删除部门被拒绝。"
            divError.Visible = True

            trDel.Visible = False
            ' Hides the checkbox column along with the delete row, the same way Secure does.
            Me.dgItems.Columns(0).Visible = trDel.Visible

            ToggleActionTable()

            Dim strError As String = "删除部门被拒绝。"
            objHelp.AddSysLog(strError, SysLogCategory.Security, UserName)
        End If
    End Sub

    ''' <summary>
    ''' Returns the result of objHelp.Execute. If an exception is thrown, the function ends without
    ''' a Return, so it gives the default False and ErrMsg holds the message and stack trace for the
    ''' log.
    ''' </summary>
    Private Function Delete(ByVal nID As String, ByRef ErrMsg As String) As Boolean
        Try
            ' nID is a comma-separated key list from DeleteClick, so one statement removes every
            ' selected department.
            Dim strSQLStatement As String = "DELETE FROM Depts WHERE DeptID IN (" + nID + ")"
            Return objHelp.Execute(strSQLStatement)
        Catch ex As Exception
            ErrMsg += ex.Message & ControlChars.CrLf & ControlChars.CrLf & ex.StackTrace
            Me.lblErrorMsg.Text += ex.Message
            Me.divError.Visible = True
        End Try
    End Function

    Private Sub DeleteClick()
        Dim chkSelected As CheckBox
        Dim nID As String
        Dim nKey As Integer
        Dim hrefItem As HyperLink
        Dim strMsg As String
        Dim syscat As SysLogCategory
        Dim strShortMsg As String
        Dim strDeviceName As String

        Dim i As DataGridItem
        Dim strDelete As String = ""

        lblErrorMsg.Text = ""
        divError.Visible = False

        For Each i In dgItems.Items
            ' Relies on the grid layout: column 0 holds the checkbox at control index 1, and
            ' column 2 holds the name link.
            chkSelected = CType(CType(i.Cells(0), TableCell).Controls(1), CheckBox)
            hrefItem = CType(CType(i.Cells(2), TableCell).Controls(0), HyperLink)
            nKey = CType(Me.dgItems.DataKeys(i.ItemIndex), Integer)

            If (chkSelected.Checked = True) Then

                ' Stops at the first checked department that still has computers, or whose check
                ' threw an error, and deletes none of the checked rows.
                If (ValidateDelete(nKey) = True) Then
                    ' Example: checking keys 3 and 7 builds "3,7,". The trailing comma is trimmed
                    ' below, which gives IN (3,7).
                    nID += nKey & ","
                    strDeviceName += hrefItem.Text & ControlChars.CrLf
                Else
                    Me.lblErrorMsg.Text += "删除部门 '" & hrefItem.Text & "' 被拒绝。 "
                    Me.lblErrorMsg.Text += "有计算机纪录属於这部门。"
                    Me.divError.Visible = True
                    Exit Sub
                End If
            End If
        Next i
        ' nID starts as Nothing, and in VB Nothing equals "", so deletion and logging are skipped
        ' when no row is checked.
        If (nID <> "") Then
            nID = nID.Substring(0, nID.Length - 1)
            strMsg = "删除以下部门"
            If (Delete(nID, strDelete) = True) Then
                strMsg += "成功。"
                syscat = SysLogCategory.Modification
                ' Rebinds only on success, so the grid drops the deleted rows. On failure the grid
                ' keeps its rows.
                BindGrid()
            Else
                strMsg += "失败。"
                syscat = SysLogCategory.Error
            End If
            strMsg += ControlChars.CrLf & ControlChars.CrLf
            strMsg += strDeviceName
            strMsg += ControlChars.CrLf & ControlChars.CrLf
            If (strDelete <> "") Then
                strMsg += strDelete
            End If
            objHelp.AddSysLog(strMsg, syscat, UserName)
        End If
    End Sub

    Private Sub dgItems_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
        ' Header and footer items have an ItemIndex below zero and do not hold these controls.
        If Not e.Item.ItemIndex < 0 Then

            Dim tcInstall As TableCell = e.Item.Cells(0)
            Dim tcNet As TableCell = e.Item.Cells(1)

            Dim cb As CheckBox = CType(tcInstall.Controls(1), CheckBox)
            Dim hrefNet As HyperLink = CType(tcNet.Controls(0), HyperLink)

            ' setTDColor is a client-side script function that the page itself must supply.
            cb.Attributes.Add("onclick", "setTDColor(this)")

            hrefNet.ImageUrl = "../images/users.gif"
            hrefNet.ToolTip = "软件许可证分配数量编辑"
        End If
    End Sub

    Private Sub dgItems_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgItems.SortCommand
        lblErrorMsg.Text = ""
        divError.Visible = False
        ' Clicking the current sort column flips the direction. Clicking a different column sorts
        ' by it in ascending order. For example, clicking Name twice gives Name ascending, then
        ' Name DESC.
        If (Me.lblSort.Text.Equals(e.SortExpression)) Then
            chkDesc.Checked = Not (chkDesc.Checked)
        Else
            chkDesc.Checked = False
            Me.lblSort.Text = e.SortExpression
        End If
        BindGrid()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper
        UserName = Request.ServerVariables("REMOTE_USER")
        If Me.IsPostBack Then
            ' On a postback the grid is rebound only when chkReload is checked, and the box is
            ' cleared so the next postback does not rebind again.
            If (chkReload.Checked = True) Then
                lblErrorMsg.Text = ""
                divError.Visible = False
                chkReload.Checked = False
                BindGrid()
            End If
        Else
            Secure()
            AddAttributes()
            BindGrid()
        End If
    End Sub

    Private Sub Secure()
        Try
            Dim objSecurity As New Security
            If (objSecurity.IsExpired = True) Then
                ' Response.Redirect aborts the request thread, which is why that exception is
                ' rethrown below instead of being handled as an error.
                Response.Redirect("../expired.aspx")
            Else
                trNew.Visible = objSecurity.GetPermission(Task.DepartmentAdd)
                trDel.Visible = objSecurity.GetPermission(Task.DepartmentDelete)

                Me.dgItems.Columns(0).Visible = trDel.Visible

                ' Column 1 holds the license edit link set up in dgItems_ItemDataBound, and it is
                ' shown only with the SoftwareLicense permission.
                Me.dgItems.Columns(1).Visible = objSecurity.GetPermission(Task.SoftwareLicense)

                ToggleActionTable()
            End If
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            lblErrorMsg.Text += ex.Message
            divError.Visible = True
            Response.Redirect("../default.aspx")
        End Try
    End Sub

    Private Sub ToggleActionTable()
        ' Hides the whole action table when neither the add row nor the delete row is visible.
        tblAction.Visible = trDel.Visible Or trNew.Visible
    End Sub

    Private Function ValidateDelete(ByVal Key As Integer) As Boolean
        Try
            Dim strSQLStatement As String = "SELECT ComputerID FROM Computers WHERE DeptID = " + Key.ToString()
            Dim ds As DataSet = objHelp.GetDataSet(strSQLStatement)
            ' True only when no computer row refers to the department. An exception falls through
            ' to the default False, which DeleteClick treats as a refusal.
            Return (ds.Tables(0).Rows.Count = 0)
        Catch ex As Exception
            Me.lblErrorMsg.Text += ex.Message
            Me.divError.Visible = True
        End Try
    End Function

End Class
End Namespace
