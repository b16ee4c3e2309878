Imports cam
Imports System.Web.UI.HtmlControls

Namespace Global.oblevex.Software

    ''' <summary>
    ''' Placeholder page: Page_Load does nothing and no code reads txtSearch. The protected fields
    ''' only need to keep the same IDs as the controls in the markup.
    ''' </summary>
    Public Class AdvanceSearch
        Inherits System.Web.UI.Page
        Protected WithEvents txtSearch As System.Web.UI.WebControls.TextBox
        Protected WithEvents divError As HtmlGenericControl
        Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label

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

        End Sub

    End Class

End Namespace
