''' <summary>
''' The log window of the wizard: frmWizard writes each step into txtSQL. The wizard hides itself
''' while this window shows, so closing it ends the program.
''' </summary>
Public Class frmResult
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Friend WithEvents txtSQL As System.Windows.Forms.TextBox

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.txtSQL = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'txtSQL
        '
        Me.txtSQL.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSQL.Multiline = True
        Me.txtSQL.Name = "txtSQL"
        Me.txtSQL.ReadOnly = True
        Me.txtSQL.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        '
        'frmResult
        '
        Me.ClientSize = New System.Drawing.Size(458, 384)
        Me.Controls.Add(Me.txtSQL)
        Me.Name = "frmResult"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "IT Walker 数据库"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private Sub frmResult_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Application.Exit()
    End Sub

End Class
