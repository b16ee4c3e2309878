' The page lets a user pick a task from a grouped task grid, see the roles that hold permission
' for it, and revoke that permission from checked roles. Page_Load sets up the helper and user
' name, runs Secure, and binds the task grid on the first request. Selecting a task stores its key
' in lblTaskID and binds the role grid, which BindGrid later reloads from that label. The delete
' link checks permission, DeleteClick gathers the checked role keys, Delete runs the SQL, and the
' outcome is logged and, on success, mailed.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.WebControls

Public Class Tasks
   Inherits System.Web.UI.Page

     Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
     Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
     Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
     Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
     Protected WithEvents cmdDelete As System.Web.UI.WebControls.LinkButton
     Protected WithEvents dgTasks As System.Web.UI.WebControls.DataGrid
     Protected WithEvents lblTaskID As System.Web.UI.WebControls.Label
     Protected WithEvents tblAction As System.Web.UI.HtmlControls.HtmlTable

     ''' <summary>
     ''' Set again in every Page_Load before any event handler runs, because a new page instance
     ''' serves each request; all binding, logging and configuration reads go through objHelp.
     ''' </summary>
     Private objHelp As Helper
     Private UserName As String


#Region " Web Form Designer Generated Code "

   <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

   End Sub

   Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
      'CODEGEN: This method call is required by the Web Form Designer
      'Do not modify it using the code editor.
      InitializeComponent()
   End Sub

#End Region

 '****************************************************************
 '  Summary of BindGrid:
 '    Binds grid values.
 '****************************************************************
     Private Sub BindGrid()

         Try
             Dim strSQL As String
             strSQL = "SELECT Roles.RoleID, RoleName "
             strSQL += "FROM Permissions INNER JOIN Roles ON Permissions.RoleID = Roles.RoleID "
             ' The task key comes from lblTaskID, which dgTasks_ItemCommand fills; an empty or
             ' non-numeric label makes CInt throw, and the catch below logs it and shows the
             ' message.
             strSQL += "WHERE TaskID = " & CInt(lblTaskID.Text)
             strSQL += " ORDER BY RoleName"
             dgItems.DataSource = objHelp.GetDataSet(strSQL)
             dgItems.DataBind()

         Catch theException As Exception
             ' The log entry gets the message plus the stack trace, while the page shows only the
             ' message; += lets several failures in one request accumulate on the label.
             Dim Msg As String = "读取职务清单失败。"
             Msg += vbCrLf & vbCrLf
             Msg += theException.Message & vbCrLf
             Msg += vbCrLf & theException.StackTrace
             objHelp.AddSysLog(Msg, SysLogCategory.Error, UserName)
             lblErrorMsg.Text += theException.Message
             divError.Visible = True

         End Try

     End Sub

 '****************************************************************
 '  Summary of BindTasks:
 '    Binds grid values.
 '****************************************************************
     Private Sub BindTasks()

         Try
             Dim strSQL As String
             strSQL = "SELECT TaskID, TaskName, GroupName "
             strSQL += "FROM TaskGroups INNER JOIN Tasks ON TaskGroups.GroupID = Tasks.GroupID "
             ' Ordering by group keeps rows of one group adjacent, which dgTasks_ItemDataBound
             ' needs to blank repeated group names.
             strSQL += "ORDER BY TaskGroups.GroupID, TaskID"
             dgTasks.DataSource = objHelp.GetDataSet(strSQL)
             dgTasks.DataBind()

         Catch theException As Exception
             Dim Msg As String = "读取权限清单失败。"
             Msg += vbCrLf & vbCrLf
             Msg += theException.Message & vbCrLf
             Msg += vbCrLf & theException.StackTrace
             objHelp.AddSysLog(Msg, SysLogCategory.Error, UserName)
             lblErrorMsg.Text += theException.Message
             divError.Visible = True

         End Try

     End Sub

 '****************************************************************
 '  Summary of cmdDelete_Click:
 '    Checks permissions before allowing permission-revoking.
 '    Hides action table and the checkbox column
 '    if permission is denied.
 '****************************************************************
     Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click

         ' Permission is checked again at click time rather than relying on the hidden controls;
         ' on denial the action table and checkbox column are hidden and a security entry is
         ' logged.
         Dim objSecurity As New Security

         If objSecurity.GetPermission(Task.RolePermissionChange) = True Then
             DeleteClick()

         Else
             Dim Msg As String

             lblErrorMsg.Text = "Revoke permission was denied"
             divError.Visible = True
             tblAction.Visible = False
             dgItems.Columns(0).Visible = False

             Msg = "解除权限被拒绝。"
             objHelp.AddSysLog(Msg, SysLogCategory.Security, UserName)

         End If

     End Sub

 '****************************************************************
 '  Summary of Delete:
 '    Unlocks permissions.
 '****************************************************************
     Private Function Delete(ByVal ID As String, ByRef ErrMsg As String) As Boolean

         Try
             Dim strSQL As String

             Dim TaskID As Integer
             ' The task key is read from the selected task row, not from lblTaskID; a missing
             ' selection throws here and lands in the catch.
             TaskID = dgTasks.DataKeys(dgTasks.SelectedItem.ItemIndex)
             ' ID is the comma list built by DeleteClick, so "3,7" yields "... AND RoleID IN
             ' (3,7)".
             strSQL = "DELETE FROM Permissions WHERE TaskID = " & TaskID & " AND RoleID IN (" & ID & ")"
             ' On an exception the function ends without Return and yields False, so DeleteClick
             ' treats it as a failure and logs the ByRef ErrMsg text.
             Return objHelp.Execute(strSQL)

         Catch theException As Exception
             ErrMsg += theException.Message & vbCrLf
             ErrMsg += vbCrLf & theException.StackTrace
             lblErrorMsg.Text += theException.Message
             divError.Visible = True

         End Try

     End Function

 '****************************************************************
 '  Summary of DeleteClick:
 '    Deletes current row. Then, calls BindGRid to refresh
 '****************************************************************
     Private Sub DeleteClick()

         Dim chkBox As CheckBox
         If dgTasks.SelectedItem Is Nothing Then Exit Sub
         ' Cell 1 of the selected task row holds the task name link, whose text goes into the log
         ' and mail.
         Dim lnkButton As LinkButton = CType(CType(dgTasks.SelectedItem, TableRow).Cells(1).Controls(0), LinkButton)
         Dim ID As Integer
         Dim item As DataGridItem
         Dim ErrMsg As String = ""

         lblErrorMsg.Text = ""
         divError.Visible = False

         'Obtain roles with checked checkbox
         Dim RoleID As String
         Dim RoleName As String
         ' RoleID and RoleName start as Nothing, which VB concatenation treats as empty; checking
         ' roles 3 and 7 gives RoleID "3,7," and one role name per line.
         For Each item In dgItems.Items
             chkBox = CType(CType(item, TableRow).Cells(0).Controls(1), CheckBox)
             ID = dgItems.DataKeys(item.ItemIndex)
             If chkBox.Checked = True Then
                 RoleID += ID & ","
                 RoleName += CType(item, TableRow).Cells(1).Text & vbCrLf
             End If
         Next

         ' Nothing compared with "" is equal in VB, so with no box checked nothing is deleted or
         ' logged; otherwise the trailing comma is cut, "3,7," becoming "3,7".
         If RoleID <> "" Then
             RoleID = RoleID.Substring(0, RoleID.Length - 1)
             Dim ActionCategory As SysLogCategory
             Dim Msg As String = "解除权限 '" & lnkButton.Text & "' 予以下职务"
             If Delete(RoleID, ErrMsg) = True Then
                 Msg += "成功。"
                 ActionCategory = SysLogCategory.Modification
                 ' The role grid is rebound only after a successful delete, so a failure leaves
                 ' the checked rows visible.
                 BindGrid()
             Else
                 Msg += "失败。"
                 ActionCategory = SysLogCategory.Error
             End If
             Msg += vbCrLf & vbCrLf
             Msg += RoleName
             Msg += vbCrLf & vbCrLf
             If ErrMsg <> "" Then
                 Msg += ErrMsg
             End If
             objHelp.AddSysLog(Msg, ActionCategory, UserName)
             ' Mail is sent only after a success, and the same role list is used as in the log
             ' entry.
             If ActionCategory = SysLogCategory.Modification Then SendMail(RoleName)
         End If

     End Sub

     ''' <summary>
     ''' ItemIndex is -1 for header and footer rows, so only data rows get the client-side onclick
     ''' handler on their checkbox.
     ''' </summary>
     Private Sub dgItems_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound

         If e.Item.ItemIndex >= 0 Then
             Dim CheckBox1 As CheckBox = CType(CType(e.Item, TableRow).Cells(0).Controls(1), CheckBox)
             CheckBox1.Attributes.Add("onclick", "setTDColor(this)")
         End If

     End Sub


 '****************************************************************
 '  Summary of dgTasks_ItemCommand:
 '    Event handler for Task's datagrid.
 '****************************************************************
     Private Sub dgTasks_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgTasks.ItemCommand

         Dim objSecurity As New Security

         lblErrorMsg.Text = ""
         divError.Visible = False
         ' Storing the key in lblTaskID lets BindGrid reload the same task's roles on later
         ' postbacks.
         dgTasks.SelectedIndex = e.Item.ItemIndex
         lblTaskID.Text = dgTasks.DataKeys(e.Item.ItemIndex)

         'Bind Grid
         Me.BindGrid()

         'Check permissions
         tblAction.Visible = objSecurity.GetPermission(Task.RolePermissionChange)
         ' The checkbox column is shown only when the action table is, so roles can be checked
         ' only by users allowed to revoke.
         dgItems.Columns(0).Visible = tblAction.Visible

     End Sub

     ''' <summary>
     ''' Holds the group name of the last row that showed one; rows repeating it get a non-breaking
     ''' space, so groups A, A, B display as A, blank, B.
     ''' </summary>
     Dim prevGroup As String
     Private Sub dgTasks_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgTasks.ItemDataBound

         If e.Item.ItemIndex >= 0 Then
             If CType(e.Item, TableRow).Cells(0).Text = prevGroup Then
                 CType(e.Item, TableRow).Cells(0).Text = "&nbsp;"
             Else
                 prevGroup = CType(e.Item, TableRow).Cells(0).Text
             End If
         End If

     End Sub

     '****************************************************************
     '  Summary of Page_load:
     '    Creates the helper, reads the user name and binds grids.
     '****************************************************************
     Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

         objHelp = New Helper
         ' The REMOTE_USER server variable supplies the name written to every log entry and mail.
         UserName = Request.ServerVariables("REMOTE_USER")

         ' Secure runs before any binding, so a redirect stops the page before data is read.
         Secure()

         If Page.IsPostBack = True Then
             lblErrorMsg.Text = ""
             divError.Visible = False
             ' A checked chkReload on postback is cleared and triggers a rebind of the role grid
             ' from lblTaskID.
             If chkReload.Checked = True Then
                 chkReload.Checked = False
                 BindGrid()
             End If

         Else
             ' Tasks are bound only on the first request; on postbacks dgTasks keeps its rows,
             ' selection and DataKeys through view state.
             BindTasks()

         End If

     End Sub

 '****************************************************************
 '  Summary of Secure:
 '    Redirects if the system has expired or the user lacks
 '    config-edit permission; otherwise sets action visibility.
 '****************************************************************
     Private Sub Secure()

         Try
             Dim objSecure As New Security

             If objSecure.IsExpired() = True Then
                 Response.Redirect("../expired.aspx")
             Else
                 If objSecure.GetPermission(Task.ConfigEdit) = False Then
                     Response.Redirect("../default.aspx")
                 Else
                     tblAction.Visible = objSecure.GetPermission(Task.RolePermissionChange)
                     dgItems.Columns(0).Visible = tblAction.Visible
                 End If
             End If

         Catch theException As System.Threading.ThreadAbortException
             Throw
         Catch theException As Exception
             ' Any other failure, such as a security check throwing, shows the message and sends
             ' the user to the default page.
             lblErrorMsg.Text += theException.Message
             divError.Visible = True
             Response.Redirect("../default.aspx")

         End Try

     End Sub

     Private Sub SendMail(ByVal sName As String)

         Try
             ' The mail is sent only when the configuration value converts to True; a value CBool
             ' cannot convert throws and is caught below, as are failures in sending.
             Dim ctl As LinkButton = CType(CType(dgTasks.SelectedItem, TableRow).Cells(1).Controls(0), LinkButton)
             If CBool(objHelp.GetDefaultValue(Config.SendEmailAlertIfPermissionChanged)) = True Then
                 Dim Email As New EmailAgent
                 Email.Subject = "解除权限"
                 Email.AddText("<p>用戶""" & UserName & """ 解除权限 '" & ctl.Text & "' 予以下职务")
                 Email.AddText("</p>")
                 Email.AddText(sName.Replace(vbCrLf, "<br>"))
                 Email.Send()
                 Email = Nothing
             End If

         Catch theException As Exception
             ' This assignment replaces any earlier error text on the label instead of appending
             ' to it.
             lblErrorMsg.Text = theException.Message
             divError.Visible = True
         End Try

     End Sub

 End Class
