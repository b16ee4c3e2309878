Imports evneZo.cam.users

Public Class SetPass
    Inherits System.Web.UI.Page
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtOld As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNew As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtConfirm As System.Web.UI.WebControls.TextBox
    Protected WithEvents trOld As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents chkClose As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cmdOK As System.Web.UI.WebControls.Button
    Protected WithEvents lblUserID As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents tblData As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblUserName As System.Web.UI.WebControls.Label

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Private Members "
    Private objHelp As Helper
    Private UserName As String
#End Region

#Region " Event Handlers "
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Me.lblErrorMsg.Text = ""
        Me.divError.Visible = False
        If Request.Cookies("user") Is Nothing Then
            Me.lblErrorMsg.Text = "用戶无效"
            Me.divError.Visible = True
            Exit Sub
        End If
        If Me.txtNew.Text <> Me.txtConfirm.Text Then
            Me.lblErrorMsg.Text = "确认密码不符"
            Me.divError.Visible = True
            Exit Sub
        End If
        Dim objAppTask As CAMUser
        Dim sCaption As String
        Dim blnRet As Boolean
        Dim objLogger As New SysLogWriter

        Try
            If CDbl(Me.lblUserID.Text) = 0 Then
                objAppTask = New CAMUser(Request.Cookies("user").Value)
                blnRet = objAppTask.ChangePassword(Me.txtNew.Text, Me.txtOld.Text)
            Else
                objAppTask = New CAMUser(Integer.Parse(Me.lblUserID.Text))
                If Not Secure() Then
                    sCaption = "更改別人密码被拒绝。"
                    objLogger.Category = SysLogCategory.Security
                    objLogger.UserName = UserName
                    objLogger.Details = sCaption
                    objLogger.Append()
                    Exit Sub
                Else
                    blnRet = objAppTask.ChangePassword(Me.txtNew.Text, "")
                End If
            End If
            If blnRet Then
                sCaption = "更改用戶 '" + lblUserName.Text + "' 密码成功。"
                objLogger.Category = SysLogCategory.Security
                objLogger.UserName = UserName
                objLogger.Details = sCaption
                objLogger.Append()
                Me.chkClose.Checked = True
            End If
        Catch exp As Exception
            Me.lblErrorMsg.Text = exp.Message
            Me.divError.Visible = True
        End Try
    End Sub

    Private Sub InitAttributes()
        Me.txtConfirm.Style.Add("width", "100%")
        Me.txtNew.Style.Add("width", "100%")
        Me.txtOld.Style.Add("width", "100%")
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.objHelp = New Helper
        UserName = Me.Request.ServerVariables("REMOTE_USER")
        If Not Page.IsPostBack Then
            InitAttributes()
            Dim user As CAMUser
            If Not Request.QueryString("id") Is Nothing AndAlso _
                IsNumeric(Request.QueryString("id")) Then
                Me.lblUserID.Text = Request.QueryString("id")
                user = New CAMUser(Integer.Parse(Me.lblUserID.Text))
                Secure()
                If user.LoginName.ToLower = Request.Cookies("user").Value.ToLower Then
                    Me.lblUserID.Text = 0
                Else
                    Me.trOld.Visible = False
                End If
            Else
                user = New CAMUser(UserName)
            End If
            Me.lblUserName.Text = user.DisplayName
        End If
    End Sub
#End Region

    Private Function Secure() As Boolean
        Try
            Dim objSecurity As New Security
            If objSecurity.GetPermission(Task.UserPasswordChange) Then
                Return True
            Else
                Me.cmdOK.Visible = False
                Me.tblData.Visible = False
                Me.lblErrorMsg.Text = "更改別人密码被拒绝."
                Me.divError.Visible = True
            End If
        Catch exp As Exception
            Me.lblErrorMsg.Text += exp.Message
            Me.divError.Visible = True
        End Try
    End Function

End Class
