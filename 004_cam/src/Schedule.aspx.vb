Option Strict Off
Imports System.Web

Public Class schedule
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' Each field name must match a control ID in the page markup, or the field stays Nothing at
    ''' run time.
    ''' </summary>
    Protected WithEvents lblComputerName As System.Web.UI.WebControls.Label
    Protected WithEvents rdoDaily As System.Web.UI.WebControls.RadioButton
    Protected WithEvents rdoWeekly As System.Web.UI.WebControls.RadioButton
    Protected WithEvents chkMon As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkTue As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkWed As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkThur As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkFri As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkSat As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkSun As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtTime1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkTime1Enabled As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtTime2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkTime2Enabled As System.Web.UI.WebControls.CheckBox
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lblConnectMsg As System.Web.UI.WebControls.Label
    Protected WithEvents txtServer As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPort As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtApp As System.Web.UI.WebControls.TextBox
    Protected WithEvents Requiredfieldvalidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents Requiredfieldvalidator4 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents Requiredfieldvalidator5 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lblServer As System.Web.UI.WebControls.Label
    Protected WithEvents lblPort As System.Web.UI.WebControls.Label
    Protected WithEvents lblApp As System.Web.UI.WebControls.Label
    Protected WithEvents lnkRef As System.Web.UI.WebControls.HyperLink

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' get this server's name, port and application path
        
        If Not Me.Page.IsPostBack Then

            lblComputerName.Style.Add("text-align", "center")

            lblServer.Text = Request.ServerVariables("SERVER_NAME" )
            lblPort.Text = Request.ServerVariables("SERVER_PORT")
            ' Strips every slash from the application path, so "/cam" gives "cam", a root
            ' application "/" gives an empty string, and "/a/b" gives "ab".
            lblApp.Text = Request.ApplicationPath.Replace("/", "")

            ' QueryString returns Nothing only when the key is absent; "?ComputerName=" gives an
            ' empty string and leaves the label blank.
            If Request.QueryString("ComputerName") IsNot Nothing Then
                ' Label text is written to the page unencoded, so the name from the address is
                ' HTML-encoded to show any markup in it as plain text.
                lblComputerName.Text = Server.HtmlEncode(Request.QueryString("ComputerName"))
            End If

        End If
    End Sub

End Class
