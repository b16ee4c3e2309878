Imports System.Web
Public Class GetLicense
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents s As System.Web.UI.WebControls.TextBox
    Protected WithEvents e As System.Web.UI.WebControls.TextBox
    Protected WithEvents v As System.Web.UI.WebControls.TextBox
    Protected WithEvents r As System.Web.UI.WebControls.TextBox

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not Page.IsPostBack Then
            s.Style.Add("width", "100%")
            ' Me. is required because the Page_Load parameter e hides the field e, and e.Style
            ' would not compile against EventArgs.
            Me.e.Style.Add("width", "100%")
            v.Text = HttpContext.Current.Server.MachineName.ToUpper
        End If
    End Sub

End Class
