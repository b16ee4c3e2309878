''' <summary>
''' Lets a user with configuration-edit permission view and change the email alert settings: the
''' SMTP server, the sender, the recipients and a set of yes/no alert switches. Page_Load creates a
''' Helper, then calls Secure, which sends expired or unpermitted users away. On the first request
''' it also adds client-side attributes and copies the stored values into the controls. When the
''' save link is clicked, cmdSave_Click writes every control back through Helper.SaveConfig and
''' shows a completion message. Each radio list treats its first item as True and its second as
''' False, and both BindConfig and cmdSave_Click depend on that order.
''' </summary>
Public Class EmailConfig
    Inherits System.Web.UI.Page

    Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents tblAction As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtSMTPServer As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtReturnEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRcpt As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Each rbl list holds two items, with item 0 meaning True and item 1 meaning False, and each
    ''' one maps to a single alert key in BindConfig and cmdSave_Click.
    ''' </summary>
    Protected WithEvents rbl11 As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents rbl12 As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents rbl13 As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents rbl14 As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents rbl15 As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents rbl16 As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents rbl17 As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents rbl18 As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents rbl19 As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents rbl20 As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents rbl21 As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents rbl22 As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents rbl23 As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents trDel As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents cmdSave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents rbl24 As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents rbl25 As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents rbl26 As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents rbl27 As System.Web.UI.WebControls.RadioButtonList

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Created again on every request in Page_Load; BindConfig and cmdSave_Click use it, so they
    ''' only work after Page_Load has assigned it.
    ''' </summary>
    Dim objHelp As Helper
    ''' <summary>
    ''' Set from the REMOTE_USER server variable on each load.
    ''' </summary>
    Dim UserName As String
#Region "Web Form Designer Generated Code"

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
    ''' Runs only on the first request; the script functions named here are looked up in the browser
    ''' when a list is clicked.
    ''' </summary>
    Private Sub AddAttributes()
        txtRcpt.Style.Add("width", "100%")
        txtReturnEmail.Style.Add("width", "100%")
        txtSMTPServer.Style.Add("width", "100%")
        rbl11.Attributes.Add("onclick", "enableConfig()")
        rbl12.Attributes.Add("onclick", "enableConfig12()")
    End Sub


    ''' <summary>
    ''' Reads each stored setting through GetDefaultValue. For a switch, the text is converted with
    ''' Convert.ToBoolean, so "True" or "false" in any letter case works. For a string, a Nothing
    ''' value gives False, and any other text raises a FormatException, which is not caught here.
    ''' </summary>
    Private Sub BindConfig()
        '取得相关配置值
        txtSMTPServer.Text = objHelp.GetDefaultValue(Config.SMTPServer)
        txtReturnEmail.Text = objHelp.GetDefaultValue(Config.Sender)
        txtRcpt.Text = objHelp.GetDefaultValue(Config.Recipients)
        rbl11.Items(0).Selected = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlert))
        ' Selecting item 1 as the negation of item 0 leaves exactly one item selected. For
        ' example, a stored "False" gives item 0 unselected and item 1 selected, and saving that
        ' writes "False" back.
        rbl11.Items(1).Selected = Not (rbl11.Items(0).Selected)
        rbl12.Items(0).Selected = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertAfterComputerScan))
        rbl12.Items(1).Selected = Not (rbl12.Items(0).Selected)
        rbl13.Items(0).Selected = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfNonAuthorizedSoftwareDetected))
        rbl13.Items(1).Selected = Not (rbl13.Items(0).Selected)
        rbl14.Items(0).Selected = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfComputerConfigurationChanged))
        rbl14.Items(1).Selected = Not (rbl14.Items(0).Selected)
        rbl15.Items(0).Selected = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfDriveVolumePropertyChanged))
        rbl15.Items(1).Selected = Not (rbl15.Items(0).Selected)
        rbl16.Items(0).Selected = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfCpuChanged))
        rbl16.Items(1).Selected = Not (rbl16.Items(0).Selected)
        rbl17.Items(0).Selected = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfCalChanged))
        rbl17.Items(1).Selected = Not (rbl17.Items(0).Selected)
        rbl18.Items(0).Selected = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfSoftwareAuthorizationChanged))
        rbl18.Items(1).Selected = Not (rbl18.Items(0).Selected)
        rbl19.Items(0).Selected = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfIpFilterChanged))
        rbl19.Items(1).Selected = Not (rbl19.Items(0).Selected)
        rbl20.Items(0).Selected = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfRoleMemberChanged))
        rbl20.Items(1).Selected = Not (rbl20.Items(0).Selected)
        rbl21.Items(0).Selected = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfPermissionChanged))
        rbl21.Items(1).Selected = Not (rbl21.Items(0).Selected)
        rbl22.Items(0).Selected = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfComputerLogCleared))
        rbl22.Items(1).Selected = Not (rbl22.Items(0).Selected)
        rbl23.Items(0).Selected = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfSystemLogCleared))
        rbl23.Items(1).Selected = Not (rbl23.Items(0).Selected)
        rbl24.Items(0).Selected = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfNewComputerFound))
        rbl24.Items(1).Selected = Not (rbl24.Items(0).Selected)
        rbl25.Items(0).Selected = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfSerialNumberConflict))
        rbl25.Items(1).Selected = Not (rbl25.Items(0).Selected)
        rbl26.Items(0).Selected = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfDiskChanged))
        rbl26.Items(1).Selected = Not (rbl26.Items(0).Selected)
        rbl27.Items(0).Selected = Convert.ToBoolean(objHelp.GetDefaultValue(Config.SendEmailAlertIfPartitionChanged))
        rbl27.Items(1).Selected = Not (rbl27.Items(0).Selected)
    End Sub

    ''' <summary>
    ''' Checks expiry before permission, so an expired user is sent to the expired page whatever
    ''' their permissions are.
    ''' </summary>
    Private Sub Secure()
        Try
            '验证权限
            Dim objSecure As New Security()
            If objSecure.IsExpired() Then
                Response.Redirect("../expired.aspx")
            Else
                ' Task.ConfigEdit is the permission this page needs; without it the user is
                ' redirected to the default page.
                If Not objSecure.GetPermission(Task.ConfigEdit) Then Response.Redirect("../default.aspx")
            End If
        Catch ex As System.Threading.ThreadAbortException
            ' Response.Redirect ends the response by raising ThreadAbortException. It is rethrown
            ' here so the general handler below does not treat a normal redirect as an error.
            Throw
        Catch ex As Exception
            ' Any other failure is appended to the message label and the error area is made
            ' visible before the user is redirected to the default page.
            lblErrorMsg.Text &= ex.Message
            divError.Visible = True
            Response.Redirect("../default.aspx")
        End Try
    End Sub

    ''' <summary>
    ''' Runs on postback after Page_Load, so Secure has already run and objHelp is set. Because
    ''' BindConfig is skipped on postback, the controls still hold the values the user posted.
    ''' </summary>
    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        lblErrorMsg.Text = ""
        ' The keys are saved one at a time in this order. If a call throws, the keys before it
        ' stay saved and the completion message is not shown.
        objHelp.SaveConfig(Config.Recipients, txtRcpt.Text)
        objHelp.SaveConfig(Config.Sender, txtReturnEmail.Text)
        objHelp.SaveConfig(Config.SMTPServer, txtSMTPServer.Text)
        ' CStr of a Boolean gives "True" or "False", which is the text that Convert.ToBoolean in
        ' BindConfig reads back.
        objHelp.SaveConfig(Config.SendEmailAlert, CStr(rbl11.Items(0).Selected))
        objHelp.SaveConfig(Config.SendEmailAlertAfterComputerScan, CStr(rbl12.Items(0).Selected))
        objHelp.SaveConfig(Config.SendEmailAlertIfNonAuthorizedSoftwareDetected, CStr(rbl13.Items(0).Selected))
        objHelp.SaveConfig(Config.SendEmailAlertIfComputerConfigurationChanged, CStr(rbl14.Items(0).Selected))
        objHelp.SaveConfig(Config.SendEmailAlertIfDriveVolumePropertyChanged, CStr(rbl15.Items(0).Selected))
        objHelp.SaveConfig(Config.SendEmailAlertIfCpuChanged, CStr(rbl16.Items(0).Selected))
        objHelp.SaveConfig(Config.SendEmailAlertIfCalChanged, CStr(rbl17.Items(0).Selected))
        objHelp.SaveConfig(Config.SendEmailAlertIfSoftwareAuthorizationChanged, CStr(rbl18.Items(0).Selected))
        objHelp.SaveConfig(Config.SendEmailAlertIfIpFilterChanged, CStr(rbl19.Items(0).Selected))
        objHelp.SaveConfig(Config.SendEmailAlertIfRoleMemberChanged, CStr(rbl20.Items(0).Selected))
        objHelp.SaveConfig(Config.SendEmailAlertIfPermissionChanged, CStr(rbl21.Items(0).Selected))
        objHelp.SaveConfig(Config.SendEmailAlertIfComputerLogCleared, CStr(rbl22.Items(0).Selected))
        objHelp.SaveConfig(Config.SendEmailAlertIfSystemLogCleared, CStr(rbl23.Items(0).Selected))
        objHelp.SaveConfig(Config.SendEmailAlertIfNewComputerFound, CStr(rbl24.Items(0).Selected))
        objHelp.SaveConfig(Config.SendEmailAlertIfSerialNumberConflict, CStr(rbl25.Items(0).Selected))
        objHelp.SaveConfig(Config.SendEmailAlertIfDiskChanged, CStr(rbl26.Items(0).Selected))
        objHelp.SaveConfig(Config.SendEmailAlertIfPartitionChanged, CStr(rbl27.Items(0).Selected))
        ' The error label and its container also display the success message.
        lblErrorMsg.Text = "系统设定完成"
        divError.Visible = True
    End Sub

    ''' <summary>
    ''' The order matters: the Helper must exist before anything uses it, and Secure must redirect
    ''' unpermitted users before any settings are loaded or saved.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        objHelp = New Helper()
        UserName = Request.ServerVariables("REMOTE_USER")
        Secure()
        ' Loading only on the first request keeps the stored values from overwriting the user's
        ' posted choices before cmdSave_Click reads them.
        If Not Page.IsPostBack Then
            AddAttributes()
            BindConfig()
        End If
    End Sub
End Class
