Public Class Scan
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents lblReferer As System.Web.UI.WebControls.Label
    Protected WithEvents lblCloseFlag As System.Web.UI.WebControls.Label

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Page.IsPostBack Then
            ' Filled only on the first request; on postback the label keeps the text saved in its
            ' view state.
            lblServer.Text = Request.ServerVariables("SERVER_NAME")

            If Not Request.QueryString("ComputerName") Is Nothing Then
                ' ComputerName comes from the query string, so it is HTML-encoded before display.
                ' If it is absent, the label stays as in the markup.
                lblComputer.Text = Server.HtmlEncode(Request.QueryString("ComputerName").Trim)
            End If

        End If
    End Sub

    Protected WithEvents lblComputer As System.Web.UI.WebControls.Label
    Protected WithEvents lblServer As System.Web.UI.WebControls.Label
    Protected WithEvents lblEmail As System.Web.UI.WebControls.Label
End Class
