Imports System.Web.UI.WebControls

Public Class TaskAddRoles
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

#End Region

#Region " Private Members "
    Private objHelp As Helper
    Private UserName As String
    Protected WithEvents cmdSave As System.Web.UI.WebControls.Button
    Protected WithEvents lblTaskID As System.Web.UI.WebControls.Label
    Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox

#End Region

    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblTask As System.Web.UI.WebControls.Label
    Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid

#Region " Helper Functions "
    Private Sub BindRoles()
        Try
            Dim sSQL As String
            sSQL = "SELECT Roles.RoleID, RoleName "
            sSQL += "FROM Roles LEFT OUTER JOIN "
            sSQL += "Permissions ON Roles.RoleID = Permissions.RoleID AND TaskID = " + _
                    lblTaskID.Text
            sSQL += " WHERE Permissions.RoleID Is NULL"
            dgItems.DataSource = objHelp.GetDataSet(sSQL)
            dgItems.DataBind()
        Catch exp As Exception
            Dim sMsg As String
            sMsg = "读取职务清单失败。"
            sMsg += ControlChars.CrLf & ControlChars.CrLf
            sMsg += exp.Message & ControlChars.CrLf
            sMsg += ControlChars.CrLf & exp.StackTrace
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)
            Me.lblErrorMsg.Text += exp.Message
            Me.divError.Visible = True
        End Try
    End Sub

    Private Sub BindTask()
        Try
            Dim sSQL As String
            sSQL = "SELECT TaskName FROM Tasks WHERE TaskID = " + lblTaskID.Text
            Dim dsTmp As DataSet = objHelp.GetDataSet(sSQL)
            With dsTmp.Tables(0)
                If .Rows.Count > 0 Then
                    lblTask.Text = .Rows(0).Item(0)
                End If
            End With

        Catch exp As Exception
            Dim sMsg As String
            sMsg = "读取权限清单失败。"
            sMsg += ControlChars.CrLf & ControlChars.CrLf
            sMsg += exp.Message & ControlChars.CrLf
            sMsg += ControlChars.CrLf & exp.StackTrace
            objHelp.AddSysLog(sMsg, SysLogCategory.Error, UserName)
            Me.lblErrorMsg.Text += exp.Message
            Me.divError.Visible = True
        End Try
    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        If Secure() Then
            SaveClick()
        Else
            Me.lblErrorMsg.Text = "Grant permission was denied"
            Me.divError.Visible = True
            Me.cmdSave.Visible = False
            Me.dgItems.Visible = False
            Dim sName As String
            sName = "授权 '" & Me.lblTask.Text & "' 被拒绝。"
            objHelp.AddSysLog(sName, SysLogCategory.Security, UserName)
        End If
    End Sub

    Private Sub dgItems_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgItems.ItemDataBound
        If e.Item.ItemIndex < 0 Then
            Exit Sub
        End If
        Dim chk As System.Web.UI.WebControls.CheckBox
        chk = e.Item.Cells(0).Controls(1)
        chk.Attributes.Add("onclick", "setTDColor(this)")
    End Sub

    Private Function Grant(ByVal RoleID As String, ByRef ErrMsg As String) As Boolean
        Try
            Dim sSQL As String = "INSERT INTO Permissions (TaskID, RoleID) "
            sSQL += "VALUES (" & lblTaskID.Text & ", " & RoleID & ")"
            Return objHelp.Execute(sSQL)
        Catch exp As Exception
            ErrMsg += exp.Message & ControlChars.CrLf
            ErrMsg += ControlChars.CrLf & exp.StackTrace
            Me.lblErrorMsg.Text += exp.Message
            Me.divError.Visible = True
        End Try
    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper
        UserName = Me.Request.ServerVariables("REMOTE_USER")
        If Not Page.IsPostBack Then
            Me.cmdSave.Attributes.Add("onclick", "return checkSelect()")
            If Not Request.QueryString("TaskID") Is Nothing AndAlso _
                IsNumeric(Request.QueryString("TaskID")) Then
                Me.lblTaskID.Text = Request.QueryString("TaskID")
                BindTask()
            End If
            If Not Secure() Then
                Me.lblErrorMsg.Text = "Grant permission was denied"
                Me.divError.Visible = True
                Me.cmdSave.Visible = False
                Dim sName As String
                sName = "授权 '" & Me.lblTask.Text & "' 被拒绝。"
                objHelp.AddSysLog(sName, SysLogCategory.Security, UserName)
            Else
                BindRoles()
            End If
        End If
    End Sub

    Private Sub SaveClick()
        Dim chk As CheckBox
        Dim sMsg As String = "授权 '" & Me.lblTask.Text & "' 予以下职务 " _
                            & ControlChars.CrLf & ControlChars.CrLf
        Dim sError As String = ""
        Dim sUserName As String = ""
        Dim BogType As SysLogCategory
        Dim dgItem As DataGridItem
        Dim intBudgetID As Integer
        Dim Failed As Boolean = False
        lblErrorMsg.Text = ""
        Me.divError.Visible = False

        For Each dgItem In dgItems.Items
            chk = dgItem.Cells(0).Controls(1)
            intBudgetID = CInt(dgItems.DataKeys.Item(dgItem.ItemIndex))
            sMsg += dgItem.Cells(1).Text & " --> "
            If chk.Checked Then
                If Grant(intBudgetID, sError) Then
                    sMsg += "成功。"
                    sUserName += dgItem.Cells(1).Text & "<br>"
                    If Not Failed Then BogType = SysLogCategory.Modification
                Else
                    sMsg += "失败。"
                    BogType = SysLogCategory.Error
                    Failed = True
                End If
            End If
            sMsg += ControlChars.CrLf
        Next
        If sError <> "" Then
            sMsg += sError
        End If
        objHelp.AddSysLog(sMsg, BogType, UserName)
        If sUserName <> "" Then SendMail(sUserName)
        Me.chkClose.Checked = (Me.lblErrorMsg.Text = "")
    End Sub

    Private Function Secure() As Boolean
        Try
            Dim objSecurity As New Security
            Return objSecurity.GetPermission(Task.RolePermissionChange)
        Catch exp As Exception
            Me.lblErrorMsg.Text += exp.Message
            Me.divError.Visible = True
            Exit Function
        End Try
    End Function

    Private Sub SendMail(ByVal sName As String)
        Try
            Dim blnNotify As Boolean
            blnNotify = objHelp.GetDefaultValue(Config.SendEmailAlertIfPermissionChanged)
            If blnNotify Then
                Dim objEmail As New EmailAgent
                objEmail.Subject = "授权"
                objEmail.AddText("<p>用戶""" & UserName & """ 授权以下职务予权限")
                objEmail.AddText(Me.lblTask.Text & "</p>")
                objEmail.AddText(sName)
                objEmail.Send()
                objEmail = Nothing
            End If
        Catch ex As Exception
            Me.lblErrorMsg.Text = ex.Message
            Me.divError.Visible = True
        End Try
    End Sub

#End Region


End Class
