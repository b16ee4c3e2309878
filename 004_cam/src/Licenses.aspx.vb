Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class Licenses
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label
    Protected WithEvents dgItems As System.Web.UI.WebControls.DataGrid
    Protected WithEvents chkReload As System.Web.UI.WebControls.CheckBox
    Protected WithEvents divError As System.Web.UI.HtmlControls.HtmlGenericControl

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

#End Region

    Private objHelp As Helper
    Private UserName As String

    ''' <summary>
    ''' Builds an in-memory table with two columns, Key and Qty: one row per key from LicenseKeys,
    ''' with the quantity computed by License.GetLicQty. The table is then bound to the grid. Any
    ''' failure is logged as an Error entry with its stack trace, and its message is shown on the
    ''' page.
    ''' </summary>
    Private Sub BindGrid()
        Try
            Dim objLicKeys As New LicenseKeys

            Dim Keys As New DataSet
            Dim Records As New DataTable
            Dim NewRow As DataRow
            Dim objLic As New License
            Dim objLicKey As LicenseKey

            Records.Columns.Add("Key", System.Type.GetType("System.String"))
            Records.Columns.Add("Qty", System.Type.GetType("System.Int32"))

            For Each objLicKey In objLicKeys
                NewRow = Records.NewRow
                NewRow.Item(0) = objLicKey.Key
                NewRow.Item(1) = objLic.GetLicQty(objLicKey.Key)
                Records.Rows.Add(NewRow)
            Next

            Keys.Tables.Add(Records)

            dgItems.DataSource = Keys
            dgItems.DataBind()
        Catch ex As Exception
            Dim ErrMsg As String

            ErrMsg = "读取用戶证记录失败。"
            ErrMsg += vbCrLf & vbCrLf
            ErrMsg += ex.Message & vbCrLf & vbCrLf & ex.StackTrace
            objHelp.AddSysLog(ErrMsg, SysLogCategory.Error, UserName)
            lblErrorMsg.Text += ex.Message
            divError.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Finds a key's quantity by trying counter values 0 to 100000. Each value i gives the seed
    ''' i*11+7 (i=3 gives 40), which is hashed with MD5 once with a fixed suffix and once with the
    ''' upper-cased server name. The first matching i is returned, and no match leaves the result at
    ''' its default of 0.
    ''' </summary>
    Private Function GetLicQty(ByVal License As String) As Integer
        Dim i As Integer
        Dim MachineName As String = System.Web.HttpContext.Current.Server.MachineName.ToUpper
        Dim LicKey1 As String
        Dim LicKey2 As String

        For i = 0 To 100000
            Dim s1 As String = (i * 11 + 7) & "~\[]"
            Dim s2 As String = (i * 11 + 7) & MachineName
            LicKey1 = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(s2, "MD5")
            LicKey2 = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(s1, "MD5")

            If LicKey2 = License Or LicKey1 = License Then
                Return i
            End If
        Next
    End Function

    ''' <summary>
    ''' The grid is bound on the first request and afterwards only on a postback with chkReload
    ''' checked. The box is then cleared so it does not trigger again.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here
        objHelp = New Helper

        If Not (Page.IsPostBack) Then
            BindGrid()
        Else
            If chkReload.Checked Then
                chkReload.Checked = False
                BindGrid()
            End If
        End If
    End Sub

End Class
